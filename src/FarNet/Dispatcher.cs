/*
 * Hosts .NET plugins inside Far through a single COM-visible object. Setting the Far property to a
 * live object registers a plugins menu item, loads plugin assemblies through Loader, and hands the
 * Far object to each plugin. Setting it to null or DBNull unregisters the item, clears each
 * plugin's Far, unloads a separate plugin domain and saves the setup. Opening the menu item lists
 * the matching plugins plus Reload and Save Setup entries. Settings are read from an XML file
 * beside the module in the constructor and written back on save.
 */
using System;
using System.Runtime.InteropServices;
using System.IO;
using System.Reflection;
using System.Collections;
using System.Xml;
using System.Xml.Serialization;
using System.Diagnostics;
using System.Windows.Forms;

using System.Security.Policy;

using System.Runtime.Remoting;
using System.Runtime.Remoting.Lifetime;

using System.Xml.XPath;

using SHPCE.Net;

namespace Far.Net{
	/// <summary>
	/// Exchandler interaction with far
	/// </summary>
	[
	ProgId("Far.Plugins.NET"),
	ClassInterface(ClassInterfaceType.AutoDual),
	Guid("10156EEF-E59C-4922-91D5-E8B6A302C05F")
	]
	public class Dispatcher: MarshalByRefObject{
		#region trans Members
		/// <summary>
		/// Codes for where Far opened the item, compared with the From argument; OnOpenItem tests
		/// only OPEN_PLUGINSMENU and OPEN_EDITOR.
		/// </summary>
		private const int OPEN_DISKMENU		= 0;
		private const int OPEN_PLUGINSMENU	= 1;
		private const int OPEN_FINDLIST		= 2;
		private const int OPEN_SHORTCUT		= 3;
		private const int OPEN_COMMANDLINE	= 4;
		private const int OPEN_EDITOR		= 5;
		private const	int			OPEN_VIEWER			= 6;
		/// <summary>
		/// Copied to the registered menu item only when Far is set, so later changes do not rename
		/// an item already registered.
		/// </summary>
		private string m_Name = ".NET Plugins";
		public string Name{get{return m_Name;}set{m_Name=value;}}
		#endregion
		#region shared structures
		const string LocalMenuTitle = ".Net Plugin(s)";
		/// <summary>
		/// Set to false when loadPlugs starts and to true once the loader has returned.
		/// </summary>
		bool			LoadedYet = false;
		/// <summary>
		/// Replaced on every loadPlugs call; its LastError is reported after plugins are
		/// initialised.
		/// </summary>
		PluginList availablePlugins;
		string AssemblyDirectory;
		string pluginAssemblyDirectory;
		Loader oLoader;
		#endregion
		#region FAR's API
		IFar miFAR = null;
		IPluginMenuItem m_Item = null;
		public object Far{
			get{return miFAR.Far;}
			set{
				// Unload path. All three steps share one try, so a failure in one skips the ones
				// after it and is shown in a message box.
				if (value==null || value == System.DBNull.Value){
					try{
						miFAR.UnregisterPluginsMenuItem (m_Item);
						InitAllPlugins(null);
						SaveSetupFarNet();
					}catch (Exception excp) {
						MessageBox.Show (excp.Message, "FarNet Unloading", MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
				}else{
					// Load path. loadPlugs and InitAllPlugins run even if menu registration
					// failed, because they sit outside this try.
					try	{
						miFAR = new IFar();
						miFAR.Far = value;
						m_Item = miFAR.CreatePluginsMenuItem();
						m_Item.Name = Name;
						m_Item.OnOpen = new HandlerWithTwoArg(new PluginsMenuItemOnOpenDelegate(OnOpenItem));
						miFAR.RegisterPluginsMenuItem (m_Item);
					}catch (Exception excp) {
						MessageBox.Show (excp.Message, "FarNet Loading", MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
					loadPlugs();
					InitAllPlugins(value);
					if (null != availablePlugins.LastError ) miFAR.Msg(string.Format("{0}",availablePlugins.LastError.Message),"Init plugins");
				}
			}                                                                                                                          
		}
		#endregion FAR's API
		/// <summary>
		/// Menu layout is plugin entries at 0..Count-1, a separator at Count, Reload at Count+1,
		/// another separator at Count+2 and Save Setup at Count+3. With 2 listed plugins, Reload is
		/// 3 and Save is 5. shownPlugins keeps the plugins in the same order, so a selected index
		/// below Count maps straight to shownPlugins.
		/// </summary>
		protected void OnOpenItem(object anItem, int From){
			ArrayList shownPlugins = new ArrayList();
			IMenu menu = miFAR.CreateMenu();
			menu.Title = LocalMenuTitle;
			for (IEnumerator myEnumerator = availablePlugins.GetEnumerator(); myEnumerator.MoveNext(); ){
				// A plugin whose cast or property read throws is silently left out of the menu.
				try{
					Plugin item = (Plugin) myEnumerator.Current;
					object pluginInstance = item.Instance;
					FarNetPlugin DotNetHandler = (FarNetPlugin) pluginInstance;
					// A plugin is listed only when ShowInPlaginsMenu is false and it opts in for
					// the current source: ShowInPanels for the plugins menu, ShowInEditor for the
					// editor.
					bool Show  = (!DotNetHandler.ShowInPlaginsMenu) && 
						(
							(
								OPEN_PLUGINSMENU == From && 
								DotNetHandler.ShowInPanels
							) 
							||
							(
								OPEN_EDITOR ==  From &&
								DotNetHandler.ShowInEditor
							)
						);
					if (Show) {
						menu.Items.Add(DotNetHandler.Name);
						shownPlugins.Add(DotNetHandler);
					}
				}catch (Exception) {
				}
			}
			IMenuItem separator = menu.Items.Add("");
			separator.IsSeparator = true;
			menu.Items.Add("== &Reload ==");
			int ReloadX = shownPlugins.Count + 1;
			separator = menu.Items.Add("");
			separator.IsSeparator = true;
			menu.Items.Add("== &Save Setup ==");
			int SaveX = shownPlugins.Count + 3;
			menu.AutoAssignHotkeys = true;
			menu.WrapCursor = true;
			// Show Far's menu
			if (menu.Show()){
				if (ReloadX == menu.Selected){
					ReloadAssemblies();
				} else if (SaveX == menu.Selected){
					SaveSetupFarNet();
				}else {
					// A plugin that throws is reported, and then every assembly is reloaded.
					try{
						((FarNetPlugin) shownPlugins[menu.Selected]).OnOpenItem(anItem, From);
					}catch (Exception excp) {
						MessageBox.Show(excp.Message, "Far.Net.Plugin executing", MessageBoxButtons.OK, MessageBoxIcon.Information);
						ReloadAssemblies();
					}
				}
			}
		}
		/// <summary>
		/// Passes p_Far to every plugin and registers the shared sponsor on the list and each
		/// plugin lease. With null or DBNull it also unloads the plugin domain afterwards.
		/// </summary>
		public void InitAllPlugins(object p_Far){
			// Failures to register the sponsor are ignored, and initialisation goes on without it.
			try{ // Register our custom sponsor as a lease sponsor on the client.
				ILease lease = (ILease)availablePlugins.GetLifetimeService();
				lease.Register(plugSponsor);
				PluginsDomain.InitializeLifetimeService();
			}catch{}
			for (IEnumerator myEnumerator = availablePlugins.GetEnumerator(); myEnumerator.MoveNext();){
				Plugin item = null;
				try{
					item = (Plugin) myEnumerator.Current;
					object pluginInstance = item.Instance;
					FarNetPlugin DotNetHandler = (FarNetPlugin) pluginInstance;
					ILease lease = (ILease)DotNetHandler.GetLifetimeService();
					try{// Register our custom sponsor as a lease sponsor on the client.
						lease.Register(plugSponsor);
					}catch{}
					DotNetHandler.Far = p_Far;
					if (DBNull.Value == p_Far || p_Far == null) DotNetHandler = null;
				}catch (Exception excp) {
					// Errors are reported only while loading; during unload they are swallowed.
					if (p_Far != System.DBNull.Value && p_Far != null){
						miFAR.Msg ("Reload far!", "Init plugin "+item.Name);
						MessageBox.Show (excp.Message+"\n"+excp.StackTrace+"\n"+item.Name, "Init plugins");
					}
				}
			}                                                                                    
			if (DBNull.Value == p_Far || p_Far == null) {
				// Only a separate plugin domain is unloaded, never the domain this dispatcher runs
				// in.
				if (PluginsDomain != AppDomain.CurrentDomain){
					try {
						AppDomain.Unload (PluginsDomain);
					}catch (Exception excp) {
						MessageBox.Show (excp.Message);
					}
					PluginsDomain = null;
				}
			}
		}
		/// <summary>
		/// Semicolon-separated source masks, split into an array on save and joined back on
		/// restore.
		/// </summary>
		string m_PlugFileNameExtensions ="*.vb;*.js";
		string m_GenericDllPrefix = "®!you can remove this file!™";
		/// <summary>
		/// Type names whose defining DLLs in the dispatcher's directory are passed to the loader as
		/// references.
		/// </summary>
		string[] m_BaseTypes = new string[]{"FarNetPlugin","IFar"};
		/// <summary>
		/// Writes the current fields as indented UTF-16 XML to the path from CfgName, replacing any
		/// previous file.
		/// </summary>
		public void SaveSetupFarNet() {
			string file = CfgName (GetType());
			FarNetConfig cfg = new FarNetConfig();
			// Only one plugin path is saved, matching restore, which reads just the first element.
			cfg.PluginPath = new string[]{m_PluginSubdir};
			cfg.SrcExtensions = m_PlugFileNameExtensions.Split(";".ToCharArray());
			cfg.LoadLocally = m_LoadLocally;
			cfg.LoadDeep	= m_DeepLoad;
			cfg.GenericDllPrefix = m_GenericDllPrefix;
			cfg.BaseTypes = m_BaseTypes;
			Type t = cfg.GetType();
			XmlSerializer s = new XmlSerializer(t);
			XmlTextWriter w = new XmlTextWriter(file, System.Text.Encoding.Unicode);
			w.Formatting = Formatting.Indented;
			s.Serialize(w, cfg);
			w.Close();
		}
		/// <summary>
		/// Called from the constructor. Any error while deserializing or applying values is
		/// swallowed: fields assigned before the failure keep their new values and the rest keep
		/// their defaults.
		/// </summary>
		private void RestoreSetupFarNet(){
			string file = CfgName (GetType());
			FarNetConfig cfg = new FarNetConfig();
			Type t = cfg.GetType();
			XmlSerializer s = new XmlSerializer(t);
			// Both handlers are empty, so unknown elements and attributes in the file are ignored.
			s.UnknownNode += new XmlNodeEventHandler(serializer_UnknownNode);
			s.UnknownAttribute += new XmlAttributeEventHandler(serializer_UnknownAttribute);
			XmlTextReader r = new XmlTextReader(file);
			// A null resolver stops the reader from fetching external DTDs or entities.
			r.XmlResolver = null;
			try{
				cfg = (FarNetConfig) s.Deserialize(r);
				m_PluginSubdir = cfg.PluginPath[0];
				if (null != cfg.BaseTypes) m_BaseTypes = cfg.BaseTypes;
				if (null !=cfg.SrcExtensions)	m_PlugFileNameExtensions = Join(cfg.SrcExtensions,";");
				m_GenericDllPrefix = cfg.GenericDllPrefix;
				m_DeepLoad = cfg.LoadDeep;
				m_LoadLocally = cfg.LoadLocally;
			}catch{
			}
			r.Close();
		}
		string m_PluginSubdir = "Plugins";
		bool	m_DeepLoad = true;
		bool 	m_LoadLocally = true;
		public Dispatcher ()	{
			RestoreSetupFarNet();
		}
		/// <summary>
		/// Swaps the module's extension for .config, so Plugins\FarNet.dll becomes
		/// Plugins\FarNet.config.
		/// </summary>
		private string CfgName(Type type){
			string FileName = type.Module.FullyQualifiedName;
			return FileName.Replace (new FileInfo(FileName).Extension, ".config");    
		}
		/// <summary>
		/// Needs at least one element. For example, {"*.vb","*.js"} gives "*.vb;*.js"; an empty
		/// array throws, and restore's catch absorbs that.
		/// </summary>
		private string Join(string[] arr, string delim){
			string res = arr[0];
			for (int i = 1; i < arr.Length; i++)
				res += delim+arr[i];
			return res;
		}


		public void PluginsDomain_UnhandledException( object sender, UnhandledExceptionEventArgs e ){
			MessageBox.Show ("Heh!!!!\n"+e.ToString(), "Domain");
		}
		
	/// <summary>
	/// Loads every DLL in path into the current domain and returns the full path of the first one
	/// defining a type with that simple name. DLLs that fail to load or list their types are
	/// skipped. A missing directory or no match gives "".
	/// </summary>
	string GetModuleName (string TypeName, string path){
		string res = "";
		DirectoryInfo FindPath = new DirectoryInfo(path);
		if (!FindPath.Exists) return res;
		foreach (FileInfo dll in FindPath.GetFiles("*.dll")){
			AssemblyName assemblyName = new AssemblyName();
			assemblyName.CodeBase = dll.FullName;
			Assembly assembly = null;
			try{
				assembly = AppDomain.CurrentDomain.Load(assemblyName);
			}catch{}
			if (  null != assembly){
				try{
				foreach (Type type in assembly.GetTypes())
					if (type.Name == TypeName){
						assembly = null;
						return dll.FullName;
					}
				}catch{}
			}
		}
		return res;
	}
	
	void loadPlugs(){
		LoadedYet = false;
		AssemblyDirectory = new FileInfo(GetType().Module.FullyQualifiedName).DirectoryName;
		// Lets the current domain resolve assemblies from the dispatcher's own directory.
		AppDomain.CurrentDomain.AppendPrivatePath(AssemblyDirectory);
		pluginAssemblyDirectory = Path.Combine(new FileInfo(GetType().Module.FullyQualifiedName).DirectoryName, m_PluginSubdir);
		ArrayList BaseTypeList = new ArrayList();
		// System.dll is always the first reference. An unmatched base type still adds an empty
		// entry.
		BaseTypeList.Add("System.dll");
		for (int i = 0; i< m_BaseTypes.Length; i++){
			string BaseTypeFileName;
			try{
				BaseTypeFileName = GetModuleName(m_BaseTypes[i], AssemblyDirectory);
			}catch(Exception exc) {
				miFAR.Msg (exc.Message, "Type '"+m_BaseTypes[i]+"'");
				continue;
			}
			BaseTypeList.Add (BaseTypeFileName);
		}
		SHPCE.Net.IMessage message = null;
		// The screen is saved and a notice is shown while loading. The screen is restored only if
		// the notice was created.
		int screen = -1;
		try{
			screen = miFAR.SaveScreen ();
			message = miFAR.CreateMessage ();
			message.Body.Text = "Loading .NET plugins";
			message.Show();
		}catch{}
		// The loader returns the plugin list, itself and the domain holding the plugins, and all
		// three are kept for reload and unload.
		DL DynamicLoader = Loader.GetPlugsLoader(m_PluginSubdir, (string[]) BaseTypeList.ToArray( typeof( string )), AssemblyDirectory, m_LoadLocally, m_DeepLoad);
		availablePlugins  = DynamicLoader.availablePlugins;
		oLoader = DynamicLoader.loader;
		PluginsDomain = DynamicLoader.domain;
		LoadedYet = true;
		if (message != null) miFAR.RestoreScreen (screen);
		// A debug.flg file in the plugin directory turns on a count message. The assembly count
		// stays -1 if the domain cannot be queried.
		if (new FileInfo(Path.Combine(pluginAssemblyDirectory,"debug.flg")).Exists){
			int cnt = -1;
			try{
				cnt = PluginsDomain.GetAssemblies().Length;
			}catch (Exception) {
			}
			miFAR.Msg (
				string.Format("Loaded {0} .net-plugin(s) [{1}]",
				availablePlugins.Count, cnt  ), "Far.Net"
			);
		}
		GC.Collect();
	}
	void serializer_UnknownNode (object sender, XmlNodeEventArgs e) {
	}
	void serializer_UnknownAttribute (object sender, XmlAttributeEventArgs e) {
	}
	#region private classes
	/// <summary>
	/// Set by loadPlugs and reset to null after a separate domain is unloaded.
	/// </summary>
	AppDomain PluginsDomain = null;

	MySponsor plugSponsor = new MySponsor();

#endregion private classes	
		#region Technology of dreaming
	/// <summary>
	/// Order matters: plugins first get null and the old domain is unloaded, then a fresh load runs
	/// and the current Far object is handed to the new plugins.
	/// </summary>
	public void ReloadAssemblies () {
		InitAllPlugins(null);
		availablePlugins  = null;
		GC.Collect();
		oLoader = null;
		loadPlugs();
		InitAllPlugins(miFAR.Far);
		if (null != availablePlugins.LastError ) miFAR.Msg(string.Format("{0}",availablePlugins.LastError.Message),"Init plugins");
	}
	#endregion
	}
	#region FarNet config
	/// <summary>
	/// Maps to a root element named cfg with LoadLocally and LoadDeep attributes, repeated path,
	/// type and srcmask elements, and a GenericDllPrefix element.
	/// </summary>
	[Serializable]
	[System.Xml.Serialization.XmlRootAttribute("cfg")]
	public class FarNetConfig {
		[XmlElementAttribute ("path")]
		public string[]		PluginPath;
		[XmlElementAttribute ("type")]
		public string[] BaseTypes;
		[XmlAttributeAttribute  ()]
		public bool LoadLocally;
		[XmlAttributeAttribute  ()]
		public bool LoadDeep;
		[XmlElementAttribute ("srcmask")]
		public string[]		SrcExtensions;
		[XmlElementAttribute ()]
		public string	GenericDllPrefix;
	}
#endregion
	#region lease control
	/// <summary>
	/// Shared by every registered lease. Each renewal request extends the lease by five minutes, so
	/// sponsored remote objects stay alive while their domain exists.
	/// </summary>
	class MySponsor: MarshalByRefObject, ISponsor{
		// When the lease for an object on the server expires Renewal method gets called.
		public TimeSpan Renewal(ILease lease){
			// The sponsor added 5 more minutes to the lease.
			return TimeSpan.FromMinutes(5);
		}
	}
	#endregion lease control
}
