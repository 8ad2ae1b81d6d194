/*
 * Test helper: one run of the stand-in host (stubs/Host) in this process on a script of console
 * lines, as a person at its console gives them. The host folder is the test project's output
 * folder, whose Plugins/ Reset lays anew from the build's bin/Plugins/; the panel is a new folder.
 * Each MessageBox shown is read and closed.
 */
using System;
using System.CodeDom.Compiler;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.CSharp;

namespace TestKit
{
	public class Session
	{
		public static readonly string HostDir = Path.GetDirectoryName(typeof(Host.Far).Assembly.Location);
		public static readonly string PluginsDir = Path.Combine(HostDir, "Plugins");
		public static string Panel;

		public string Output;
		public List<string> MessageBoxes = new List<string>();
		private Host.Far host;

		static Session()
		{
			Environment.SetEnvironmentVariable("PATH", Metadata("Vbnc") + ":" + Environment.GetEnvironmentVariable("PATH"));
		}

		private static string Metadata(string key)
		{
			return typeof(Session).Assembly.GetCustomAttributes<AssemblyMetadataAttribute>().First(a => a.Key == key).Value;
		}

		/// <summary>
		/// A fresh start: Plugins/ with the built plugin DLLs only, no FarNet.config, a new panel.
		/// </summary>
		public static void Reset()
		{
			if (Directory.Exists(PluginsDir)) Directory.Delete(PluginsDir, true);
			Directory.CreateDirectory(PluginsDir);
			foreach (string dll in Directory.GetFiles(Metadata("BuiltPlugins"), "*.dll"))
				File.Copy(dll, Path.Combine(PluginsDir, Path.GetFileName(dll)));
			File.Delete(Path.Combine(HostDir, "FarNet.config"));
			if (Panel != null) Directory.Delete(Panel, true);
			Panel = Path.Combine(Path.GetTempPath(), "panel-" + Guid.NewGuid());
			Directory.CreateDirectory(Panel);
			Environment.CurrentDirectory = Panel;
		}

		/// <summary>
		/// Runs the host on these lines. A line may also be an Action, done when the host reads
		/// that far, or a Func that makes the line from the output so far, as Choose does.
		/// </summary>
		public static Session Run(params object[] lines)
		{
			Session session = new Session();
			StringWriter output = new StringWriter();
			session.host = new Host.Far(new Script(lines, output), output);
			Timer timer = new Timer();
			timer.Interval = 50;
			timer.Tick += session.CloseMessageBox;
			timer.Start();
			try { session.host.Run(); }
			finally { timer.Dispose(); }
			session.Output = output.ToString();
			return session;
		}

		/// <summary>
		/// The number of this item in the menu printed last.
		/// </summary>
		public static Func<string, string> Choose(string item)
		{
			return output =>
			{
				int at = output.LastIndexOf(". " + item + "\n");
				int line = output.LastIndexOf('\n', at) + 1;
				return output.Substring(line, at - line);
			};
		}

		private class Script : TextReader
		{
			private Queue<object> lines;
			private StringWriter output;

			public Script(object[] lines, StringWriter output)
			{
				this.lines = new Queue<object>(lines);
				this.output = output;
			}

			public override string ReadLine()
			{
				while (lines.Count > 0)
				{
					object line = lines.Dequeue();
					if (line is Action) ((Action)line)();
					else if (line is Func<string, string>) return ((Func<string, string>)line)(output.ToString());
					else return (string)line;
				}
				return null;
			}
		}

		private void CloseMessageBox(object sender, EventArgs e)
		{
			foreach (Form form in Application.OpenForms)
			{
				FieldInfo text = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
				if (text == null) continue;
				MessageBoxes.Add(form.Text + ": " + text.GetValue(form));
				form.Close();
				return;
			}
		}

		/// <summary>
		/// How many of its plugins-menu entries ("pluginsMenu") or prefixes ("prefixes") the host
		/// still holds.
		/// </summary>
		public int HostHolds(string registry)
		{
			return ((ICollection)typeof(Host.Far).GetField(registry, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(host)).Count;
		}

		/// <summary>
		/// Compiles a C# plugin into the file, against FarNet and SHPCE.Net.
		/// </summary>
		public static void CompilePlugin(string file, string source)
		{
			CompilerParameters parameters = new CompilerParameters(new string[] { "System.dll",
				Path.Combine(HostDir, "FarNet.dll"), Path.Combine(HostDir, "SHPCE.Net.dll") }, file);
			CompilerResults results = new CSharpCodeProvider().CompileAssemblyFromSource(parameters, source);
			if (results.Errors.HasErrors) throw new InvalidOperationException(results.Errors[0].ToString());
		}
	}
}
