/*
 * Serializable triple returned by GetPlugsLoader: the found plugins, the remote loader or null,
 * and their domain.
 */
using System;

namespace Far.Net
{
	[Serializable] public struct DL
	{
		public PluginList availablePlugins;
		public Loader loader;
		public AppDomain domain;

		public DL(PluginList _availablePlugins, Loader _loader, AppDomain _domain)
		{
			availablePlugins=_availablePlugins;
			loader = _loader;
			domain = _domain;
		}
	}
}
