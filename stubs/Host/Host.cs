/*
 * Stand-in for the console file manager and its scripting plug-in: the host program that loads
 * FarNet. It is no file manager. As the host does, it creates the Dispatcher by its ProgId
 * Far.Plugins.NET and assigns its host object to the Dispatcher's Far; then it reads lines:
 *   prefix:text    the handler registered for that prefix gets text
 *   F11 [editor]   the plugins menu, opened from the panels (From 1) or from the editor (From 5)
 *   current NAME   sets the panel's current item (the panel is the current directory)
 *   select NAMES   sets the panel's selected files (none without names)
 *   clipboard      prints the clipboard
 *   quit           or the end of input: assigns null to Far (unload) and ends
 * A menu prints its title and numbered items and reads the chosen number (an empty line is Esc);
 * a message prints its header, lines and buttons. Its objects are MarshalByRefObjects, as the
 * host's COM objects are, so that they reach the plugin domain.
 */
using System;
using System.Collections;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;

namespace Host
{
	/// <summary>
	/// The host's objects live as long as the host, as its COM objects do.
	/// </summary>
	public class HostObject : MarshalByRefObject
	{
		public override object InitializeLifetimeService()
		{
			return null;
		}
	}

	public class Far : HostObject
	{
		private TextReader input;
		private TextWriter output;
		private ArrayList pluginsMenu = new ArrayList();
		private Hashtable prefixes = new Hashtable();
		private int screens;

		public Far(TextReader input, TextWriter output)
		{
			this.input = input;
			this.output = output;
			Panel = new Panel();
		}

		public static void Main()
		{
			new Far(Console.In, Console.Out).Run();
		}

		public void Run()
		{
			Assembly.LoadFrom(Path.Combine(Path.GetDirectoryName(typeof(Far).Assembly.Location), "FarNet.dll"));
			object dispatcher = Interaction.CreateObject("Far.Plugins.NET", "");
			dispatcher.GetType().GetProperty("Far").SetValue(dispatcher, this, null);
			string line;
			while ((line = input.ReadLine()) != null && line.Trim() != "quit")
			{
				try { Command(line.Trim()); }
				catch (Exception e) { output.WriteLine("error: " + (e.InnerException ?? e).Message); }
			}
			dispatcher.GetType().GetProperty("Far").SetValue(dispatcher, null, null);
		}

		private void Command(string line)
		{
			int colon = line.IndexOf(':');
			string word = line.Split(' ')[0];
			string rest = line.Substring(word.Length).Trim();
			if (colon > 0 && prefixes.ContainsKey(line.Substring(0, colon)))
				Call(prefixes[line.Substring(0, colon)], line.Substring(colon + 1));
			else if (word == "F11")
				OpenPluginsMenu(rest == "editor" ? 5 : 1);
			else if (word == "current")
				Panel.CurrentName = rest;
			else if (word == "select")
				Panel.SelectedNames = rest.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
			else if (word == "clipboard")
				output.WriteLine(Clipboard);
			else
				output.WriteLine("unknown command: " + line);
		}

		private void OpenPluginsMenu(int from)
		{
			Menu menu = CreateMenu();
			menu.Title = "Plugins";
			foreach (PluginsMenuItem item in pluginsMenu)
				menu.Items.Add(item.Name);
			if (!menu.Show()) return;
			PluginsMenuItem chosen = (PluginsMenuItem)pluginsMenu[menu.Selected];
			foreach (object handler in chosen.OnOpen)
				Call(handler, chosen, from);
		}

		/// <summary>
		/// The host calls a handler's default member, the method with DispId 0.
		/// </summary>
		private static void Call(object handler, params object[] args)
		{
			foreach (MethodInfo method in handler.GetType().GetMethods())
				foreach (DispIdAttribute id in method.GetCustomAttributes(typeof(DispIdAttribute), true))
					if (id.Value == 0)
					{
						method.Invoke(handler, args);
						return;
					}
		}

		internal bool Show(Menu menu)
		{
			output.WriteLine("== " + menu.Title + " ==");
			for (int i = 0; i < menu.Items.Count; i++)
				output.WriteLine(menu.Items[i].IsSeparator ? "    ----" : (i + 1) + ". " + menu.Items[i].Text);
			string choice = input.ReadLine();
			if (choice == null || choice.Trim() == "") return false;
			menu.Selected = int.Parse(choice) - 1;
			return true;
		}

		internal void Show(Message message)
		{
			if (message.Header != null) output.WriteLine("== " + message.Header + " ==");
			if (message.Body.Text != "") output.WriteLine(message.Body.Text);
			if (message.Buttons.Text != "") output.WriteLine("[ " + message.Buttons.Text.Replace("\n", " ] [ ") + " ]");
		}

		public Panel Panel { get; private set; }
		public string Clipboard { get; set; }

		public bool Msg(string body, string header)
		{
			output.WriteLine("== " + header + " ==");
			output.WriteLine(body);
			return true;
		}

		public PluginsMenuItem CreatePluginsMenuItem()
		{
			return new PluginsMenuItem();
		}

		public void RegisterPluginsMenuItem(PluginsMenuItem item)
		{
			pluginsMenu.Add(item);
		}

		public void UnregisterPluginsMenuItem(PluginsMenuItem item)
		{
			pluginsMenu.Remove(item);
		}

		public void RegisterPrefix(string prefix, object handler)
		{
			prefixes[prefix] = handler;
		}

		public void UnregisterPrefix(object handler)
		{
			foreach (string prefix in new ArrayList(prefixes.Keys))
				if (prefixes[prefix].Equals(handler)) prefixes.Remove(prefix);
		}

		public Menu CreateMenu()
		{
			return new Menu(this);
		}

		public Message CreateMessage()
		{
			return new Message(this);
		}

		public object CreateObject(string name)
		{
			if (name == "Message") return CreateMessage();
			throw new ArgumentException("The host makes no object named " + name);
		}

		/// <summary>
		/// A console keeps no screens: the number only pairs a save with its restore.
		/// </summary>
		public int SaveScreen()
		{
			return ++screens;
		}

		public void RestoreScreen(int screen)
		{
		}
	}

	public class Handlers : HostObject, IEnumerable
	{
		private ArrayList handlers = new ArrayList();

		public void Add(object handler)
		{
			handlers.Add(handler);
		}

		public IEnumerator GetEnumerator()
		{
			return handlers.GetEnumerator();
		}
	}

	public class PluginsMenuItem : HostObject
	{
		public PluginsMenuItem()
		{
			OnOpen = new Handlers();
		}

		public string Name { get; set; }
		public Handlers OnOpen { get; private set; }
	}

	public class Menu : HostObject
	{
		private Far far;

		public Menu(Far far)
		{
			this.far = far;
			Items = new MenuItems();
		}

		public string Title { get; set; }
		public MenuItems Items { get; private set; }
		public bool AutoAssignHotkeys { get; set; }
		public bool WrapCursor { get; set; }
		public int Selected { get; set; }

		public bool Show()
		{
			return far.Show(this);
		}
	}

	public class MenuItems : HostObject
	{
		private ArrayList items = new ArrayList();

		public MenuItem Add(string text)
		{
			MenuItem item = new MenuItem();
			item.Text = text;
			items.Add(item);
			return item;
		}

		public int Count { get { return items.Count; } }
		public MenuItem this[int index] { get { return (MenuItem)items[index]; } }
	}

	public class MenuItem : HostObject
	{
		public string Text { get; set; }
		public bool IsSeparator { get; set; }
	}

	public class Message : HostObject
	{
		private Far far;

		public Message(Far far)
		{
			this.far = far;
			Body = new Strings();
			Buttons = new Strings();
		}

		public string Header { get; set; }
		public bool LeftAligned { get; set; }
		public Strings Body { get; private set; }
		public Strings Buttons { get; private set; }

		public bool Show()
		{
			far.Show(this);
			return true;
		}
	}

	public class Strings : HostObject
	{
		private ArrayList lines = new ArrayList();

		public string Text
		{
			get { return string.Join("\n", (string[])lines.ToArray(typeof(string))); }
			set { lines = new ArrayList(value.Split('\n')); }
		}

		public void Add(string line)
		{
			lines.Add(line);
		}
	}

	/// <summary>
	/// The panel shows the process's current directory.
	/// </summary>
	public class Panel : HostObject
	{
		internal string CurrentName = "..";
		internal string[] SelectedNames = new string[0];

		public File Current { get { return new File(CurrentName); } }
		public Files Selected { get { return new Files(SelectedNames); } }
	}

	public class Files : HostObject
	{
		private string[] names;

		public Files(string[] names)
		{
			this.names = names;
		}

		public int Size { get { return names.Length; } }

		public File Item(int index)
		{
			return new File(names[index]);
		}
	}

	public class File : HostObject
	{
		public File(string name)
		{
			Name = name;
		}

		public string Name { get; private set; }
		/// <summary>
		/// Linux has no short names.
		/// </summary>
		public string AlternateName { get { return ""; } }
		public bool IsFolder { get { return Directory.Exists(Name); } }
	}
}
