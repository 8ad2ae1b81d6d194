/*
 * Walks a PluginList by index over its _plugins collection, as a remotable enumerator so iteration
 * also works through a cross-domain proxy.
 */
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
	public partial class PluginList : MarshalByRefObject, IEnumerable
	{
		#region PluginListEnumerator

		/// <summary>
		/// Enumerator for PluginList
		/// </summary>
		public class PluginListEnumerator : MarshalByRefObject, IEnumerator
		{
			private PluginList pluginList;
			/// <summary>
			/// -1 places the enumerator before the first item; Reset returns it there.
			/// </summary>
			private int currentItem = -1;

			public PluginListEnumerator(PluginList pluginList)
			{
				this.pluginList = pluginList;
			}

			public void Reset()
			{
				currentItem = -1;
			}

			/// <summary>
			/// Advancing from the last index to Count returns false; Current then reads _plugins at
			/// the current index.
			/// </summary>
			public bool MoveNext()
			{
				currentItem++;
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
	}
}
