/*
 * Checks the ways a plugin reaches the Dispatcher. A .vb source is compiled and joins the dll
 * plugins, and a source that fails to compile gets a log and a message box without stopping the
 * rest. With LoadLocally false, plugins run in a separate domain whose dll can be replaced and
 * reloaded.
 */
using System;
using System.IO;
using System.Linq;
using TestKit;
using Xunit;

namespace CsTests
{
	/// <summary>
	/// Plugin sources, and the separate plugin domain.
	/// </summary>
	public class LoaderTests
	{
		/// <summary>
		/// Three folders up from the test assembly, to the Hello.vb source in the repository.
		/// </summary>
		private static readonly string HelloVb = Path.Combine(Path.GetDirectoryName(typeof(LoaderTests).Assembly.Location), "../../../src/Hello/Hello.vb");

		public LoaderTests()
		{
			Session.Reset();
		}

		[Fact]
		public void AVbSourceIsCompiledAndItsPluginsJoinTheRest()
		{
			File.Copy(HelloVb, Path.Combine(Session.PluginsDir, "Copy.vb"));
			Session s = Session.Run("F11", "");
			// Three parts means the Hello entry is listed twice, once from the original and once
			// from the copy.
			Assert.Equal(3, s.Output.Split(new[] { ". Hello from VB.NET, " + DispatcherTests.User + "!\n" }, StringSplitOptions.None).Length);
			Assert.Empty(s.MessageBoxes);
			// Only the source itself matches, so compiling it leaves no log or other file beside
			// it.
			Assert.Equal(new[] { "Copy.vb" }, Directory.GetFiles(Session.PluginsDir, "Copy.vb*").Select(Path.GetFileName));
		}

		[Fact]
		public void AVbSourceWithErrorsGetsALogAndAMessageBoxAndTheOtherPluginsStillLoad()
		{
			string source = Path.Combine(Session.PluginsDir, "Broken.vb");
			// The base class does not exist, so the VB compiler reports BC30002, type not defined.
			File.WriteAllText(source, "Public Class Broken\n    Inherits Far.Net.NoSuchPlugin\nEnd Class\n");
			Session s = Session.Run("F11", "");
			Assert.Contains("BC30002", File.ReadAllText(source + ".log"));
			Assert.Equal(new[] { "Far.Net: Compilation error(s) in file\n" + source + "\nLook to logfile\n" + source + ".log" }, s.MessageBoxes);
			Assert.Contains(". Md5.net-checksum!+\n", s.Output);
		}

		[Fact]
		public void AJsSourceGoesToTheJScriptCompilerWhoseErrorIsLoggedAndTheOtherPluginsStillLoad()
		{
			string source = Path.Combine(Session.PluginsDir, "Script.js");
			File.WriteAllText(source, "class Script extends Far.Net.FarNetPlugin {}");
			Session s = Session.Run("F11", "");
			// The JScript provider refuses every file, so the log holds its message naming the
			// source.
			Assert.Contains("No JScript .NET compiler can be had here: " + source, File.ReadAllText(source + ".log"));
			Assert.Contains("Far.Net: Compilation error(s) in file\n" + source + "\nLook to logfile\n" + source + ".log", s.MessageBoxes);
			Assert.Contains(". Md5.net-checksum!+\n", s.Output);
		}

		[Fact]
		public void WithLoadLocallyFalseThePluginsRunInAShadowCopyDomainThatReloadRenews()
		{
			DispatcherTests.Configure("LoadLocally=\"false\" LoadDeep=\"true\"", "Plugins");
			string dll = Path.Combine(Session.PluginsDir, "Swap.dll");
			DispatcherTests.AddPlugin(dll, "Swap", "Swap", "oFar.Msg(System.AppDomain.CurrentDomain.FriendlyName, \"first\");");
			File.WriteAllText(Path.Combine(Session.Panel, "a.txt"), "abc");
			Action replace = () => DispatcherTests.AddPlugin(dll, "Swap", "Swap", "oFar.Msg(\"replaced\", \"second\");");
			// md5n writes a checksum for a.txt. sm splits its three bytes, with three parts
			// listed. The Swap dll is replaced and reloaded between the two choices.
			Session s = Session.Run("md5n:a.txt", "sm:a.txt 1", "F11", DispatcherTests.DotNetPlugins, Session.Choose("Swap"),
				replace, "F11", DispatcherTests.DotNetPlugins, Session.Choose("== &Reload =="),
				"F11", DispatcherTests.DotNetPlugins, Session.Choose("Swap"));
			// The plugin reports the name of the domain it runs in.
			Assert.Contains("== first ==\nFarNetPluginsDomain", s.Output);
			// The replaced dll's code runs after Reload, with no error for overwriting a loaded
			// file.
			Assert.Contains("== second ==\nreplaced\n", s.Output);
			Assert.Contains("File [a.txt.md5dig] created", s.Output);
			Assert.Contains("== Your files: ==\n_part_.001\n_part_.002\n_part_.003\n", s.Output);
			Assert.Equal(0, s.HostHolds("pluginsMenu"));
			Assert.Empty(s.MessageBoxes);
		}
	}
}
