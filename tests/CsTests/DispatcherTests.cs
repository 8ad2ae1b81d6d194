/*
 * Drives the FarNet Dispatcher through the console host, one test at a time. Each constructor
 * resets the Session folders. A test may then compile plugins or write a config, run a script of
 * host commands, menu choices and Actions, and check the printed output and the recorded message
 * boxes. Parallel runs are disabled because every test works on the same static Session folders.
 */
using System;
using System.IO;
using TestKit;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace CsTests
{
	/// <summary>
	/// The Dispatcher as the host creates and drives it.
	/// </summary>
	public class DispatcherTests
	{
		internal static readonly string User = Environment.UserName;
		internal static readonly Func<string, string> DotNetPlugins = Session.Choose(".NET Plugins");

		public DispatcherTests()
		{
			Session.Reset();
		}

		/// <summary>
		/// Write this before Session.Run, because the Dispatcher reads it when created; the
		/// attributes go on the cfg element and path names the plugin folder.
		/// </summary>
		internal static void Configure(string attributes, string path)
		{
			File.WriteAllText(Path.Combine(Session.HostDir, "FarNet.config"), "<?xml version=\"1.0\"?><cfg " + attributes
				+ "><path>" + path + "</path><type>FarNetPlugin</type><type>IFar</type><srcmask>*.vb</srcmask><srcmask>*.js</srcmask>"
				+ "<GenericDllPrefix>®!you can remove this file!™</GenericDllPrefix></cfg>");
		}

		/// <summary>
		/// Compiles a plugin shown in the .NET Plugins menu from panels.
		/// </summary>
		internal static void AddPlugin(string file, string className, string name, string onOpen)
		{
			// The class derives directly from Far.Net.FarNetPlugin, which is what
			// PluginList.AddAllFromType keeps. sName becomes the menu text, bForPanel shows it
			// from panels, and onOpen is pasted in as the body of OnOpenItem.
			Session.CompilePlugin(file, "public class " + className + " : Far.Net.FarNetPlugin { public " + className + "() { sName = \""
				+ name + "\"; bForPanel = true; } public override void OnOpenItem(object item, int from) { " + onOpen + " } }");
		}

		[Fact]
		public void LoadConnectsEveryPluginWithItsMenuEntryAndPrefixesAndScansSubfoldersButDotFolders()
		{
			// "sub" gives class Insub with menu text "In sub", and ".hidden" gives Inhidden with
			// "In .hidden", which must stay unlisted.
			foreach (string folder in new[] { "sub", ".hidden" })
			{
				string name = "In" + folder.Trim('.');
				Directory.CreateDirectory(Path.Combine(Session.PluginsDir, folder));
				AddPlugin(Path.Combine(Session.PluginsDir, folder, name + ".dll"), name, "In " + folder, "");
			}
			// "" is Esc on the .NET Plugins submenu, and "sm:" calls that prefix's handler with
			// empty text, which prints the usage message checked below.
			Session s = Session.Run("F11", DotNetPlugins, "", "sm:");
			// Host.Show prints items as "N. text", so matching from ". " accepts any position.
			foreach (string entry in new[] { ".NET Plugins", "Hello from C#, " + User + "!", "Md5.net-checksum!+", "Hello from VB.NET, " + User + "!" })
				Assert.Contains(". " + entry + "\n", s.Output);
			Assert.Contains(". In sub\n", s.Output);
			Assert.DoesNotContain("In .hidden", s.Output);
			Assert.Contains("== Splitter.Net usage ==", s.Output);
			Assert.Empty(s.MessageBoxes);
		}

		[Fact]
		public void MenuListsPanelPluginsFromPanelsAndEditorPluginsFromTheEditorThenReloadAndSaveSetup()
		{
			Session s = Session.Run("F11", DotNetPlugins, "", "F11 editor", DotNetPlugins, "");
			Assert.Contains(". Split File\n", s.Output);
			// From panels, Reload is item 4 and Save Setup item 6, each set off by separators.
			Assert.Contains(". Hello from VB.NET, " + User + "!!\n    ----\n4. == &Reload ==\n    ----\n6. == &Save Setup ==\n", s.Output);
			// From the editor, only editor plugins and Reload are listed, with no Save Setup.
			Assert.Contains("== .Net Plugin(s) ==\n1. Hello from VB.NET, " + User + "!!\n    ----\n3. == &Reload ==\n", s.Output);
		}

		[Fact]
		public void APluginThatThrowsGetsAMessageBoxAndAReload()
		{
			AddPlugin(Path.Combine(Session.PluginsDir, "Thrower.dll"), "Thrower", "Thrower", "throw new System.Exception(\"thrown\");");
			Session s = Session.Run("F11", DotNetPlugins, Session.Choose("Thrower"));
			Assert.Equal(new[] { "Far.Net.Plugin executing: thrown" }, s.MessageBoxes);
			// Three parts means "Loading .NET plugins" is printed twice: once at start and once
			// more after the throw.
			Assert.Equal(3, s.Output.Split(new[] { "Loading .NET plugins" }, StringSplitOptions.None).Length);
		}

		[Fact]
		public void ReloadPicksUpANewPluginDll()
		{
			// Run as a step of the script, so the dll appears only after the first load.
			Action add = () => AddPlugin(Path.Combine(Session.PluginsDir, "Added.dll"), "Added", "Added later", "oFar.Msg(\"added\", \"Added\");");
			Session s = Session.Run("F11", DotNetPlugins, "", add, "F11", DotNetPlugins, Session.Choose("== &Reload =="),
				"F11", DotNetPlugins, Session.Choose("Added later"));
			Assert.Contains("== Added ==\nadded\n", s.Output);
			// Two parts means one listing: the menu opened before Reload lacks the entry, and the
			// menu after it has it.
			Assert.Equal(2, s.Output.Split(new[] { ". Added later\n" }, StringSplitOptions.None).Length);
		}

		[Fact]
		public void SaveSetupWritesTheSettingsAndTheDispatcherReadsThemWhenCreated()
		{
			string saved = null;
			Session.Run("F11", DotNetPlugins, Session.Choose("== &Save Setup =="),
				(Action)(() => saved = File.ReadAllText(Path.Combine(Session.HostDir, "FarNet.config"))));
			Assert.Contains("<path>Plugins</path>", saved);

			Directory.CreateDirectory(Path.Combine(Session.HostDir, "Other", "deep"));
			AddPlugin(Path.Combine(Session.HostDir, "Other", "Top.dll"), "Top", "Top plugin", "");
			AddPlugin(Path.Combine(Session.HostDir, "Other", "deep", "Deep.dll"), "Deep", "Deep plugin", "");
			// With LoadDeep false, Deep.dll in Other/deep is not scanned, and neither is the
			// default Plugins folder.
			Configure("LoadLocally=\"true\" LoadDeep=\"false\"", "Other");
			Session s = Session.Run("F11", DotNetPlugins, "");
			Assert.Contains("== Plugins ==\n1. .NET Plugins\n== .Net Plugin(s) ==\n1. Top plugin\n    ----\n", s.Output);
		}

		[Fact]
		public void UnloadUnregistersAndDisconnectsEveryPluginAndSavesTheSettings()
		{
			Session s = Session.Run("quit");
			// After quit, the host's plugin menu and prefix tables must both be emptied by the
			// unload.
			Assert.Equal(0, s.HostHolds("pluginsMenu"));
			Assert.Equal(0, s.HostHolds("prefixes"));
			Assert.True(File.Exists(Path.Combine(Session.HostDir, "FarNet.config")));
		}

		[Fact]
		public void DebugFlagReportsHowManyPluginsLoaded()
		{
			File.WriteAllText(Path.Combine(Session.PluginsDir, "debug.flg"), "");
			// With no commands, the run only loads and unloads, and the flag makes the load report
			// its plugin count.
			Assert.Contains("== Far.Net ==\nLoaded 6 .net-plugin(s) [", Session.Run().Output);
		}
	}
}
