namespace Far.Net
{
	using System;
	using System.Collections;
	using Far = SHPCE.Net;
	using System.Windows.Forms;
	using System.Runtime.Remoting.Lifetime;

	/// <summary>
	/// Collection of plugins
	/// </summary>
	public class PluginList : MarshalByRefObject, IEnumerable
	{
		#region PluginListEnumerator

		/// <summary>
		/// Enumerator for PluginList
		/// </summary>
		public class PluginListEnumerator : MarshalByRefObject, IEnumerator
		{
			private PluginList pluginList;
			private int currentItem = -1;

			public PluginListEnumerator(PluginList pluginList)
			{
				this.pluginList = pluginList;
			}

			public void Reset()
			{
				currentItem = -1;
			}

			public bool MoveNext()
			{
				currentItem++;
				// The count is read on every call, so items added during enumeration are visited.
				if (currentItem == pluginList._plugins.Count)
				{
					return false;
				}
				else
				{
					return true;
				}
			}

			public object Current
			{
				get
				{
					return pluginList._plugins[currentItem];
				}
			}
		}

		#endregion

		public ArrayList _plugins = new ArrayList();
		/// <summary>
		/// Only the direct base class is matched by full name. A subclass of a subclass of
		/// FarNetPlugin is not picked up.
		/// </summary>
		private string PluginClassName = @"Far.Net.FarNetPlugin";

		private Exception err = null;
		private ArrayList errors = new ArrayList();

		public PluginList() { }

		public ArrayList Plugins
		{
			get { return _plugins; }
		}

		public System.Collections.IEnumerator GetEnumerator()
		{
			return new PluginListEnumerator(this);
		}

		public void Add(Plugin plugin)
		{
			_plugins.Add(plugin);
		}

		/// <summary>
		/// Merging appends the same Plugin references with no duplicate check.
		/// </summary>
		public void Merge(PluginList pluginList)
		{
			foreach (Plugin pl in pluginList.Plugins)
				_plugins.Add(pl);
		}

		public void AddAllFromType(Type type)
		{
			if ((type.BaseType != null) && (type.BaseType.FullName == this.PluginClassName))
			{
				object instance = null;
				// The type needs a public parameterless constructor. On failure the error is shown
				// and the type is skipped.
				try { instance = Activator.CreateInstance(type); }
				catch (Exception e) { MessageBox.Show(e.Message, "Loading FarNetPlugins error", MessageBoxButtons.OK, MessageBoxIcon.Error); return; }
				// The short type name is used, so types from different namespaces or assemblies
				// can share a name.
				string name = type.Name;

				_plugins.Add(new Plugin(name, instance));
			}
		}

		public int Count
		{
			get { return Plugins.Count; }
		}

		public Exception LastError
		{
			get { return err; }
		}

		public ArrayList Errors
		{
			get { return this.errors; }
		}
	}
}
