/*
 * Finds and loads plugins. GetPlugsLoader prepares a shadow-copying application domain, creates a
 * Loader inside it through the private constructor, and has that instance scan the plugin folder
 * there. It scans in the current domain instead when no separate domain is wanted or none can be
 * made. The scan loads each folder's DLLs and compiles its .vb and .js files with CodeDOM, then
 * passes every assembly's types to PluginList.AddAllFromType. Compiled output goes to files whose
 * names carry m_GenericDllPrefix, and the scan skips those files so they are never loaded as
 * libraries. Most failures are shown in a message box or swallowed, and yield an empty list.
 */
using System;
using System.CodeDom.Compiler;
using System.CodeDom;
using System.Collections;
using System.IO;
using System.Reflection;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Lifetime;
using System.Security.Policy;
using System.Text;
using System.Windows.Forms;
using Microsoft.CSharp;
using Microsoft.VisualBasic;
using Microsoft.JScript;


namespace Far.Net
{
	/// <summary>
	/// Summary description for Loader.
	/// </summary>
	public class Loader : MarshalByRefObject
	{
		/// <summary>
		/// Split on ';' into "*.vb" and "*.js", and each part is used as a file-search pattern for
		/// every scanned folder.
		/// </summary>
		const string m_PlugFileNameExtensions = "*.vb;*.js";
		const string m_GenericDllPrefix = "®!you can remove this file!™";

		/// <summary>
		/// Reachable only by reflection with BindingFlags.NonPublic, as GetPlugsLoader does. The
		/// LifetimeServices defaults it sets apply to the domain in which it is constructed.
		/// </summary>
		private Loader()
		{
			LifetimeServices.LeaseTime=TimeSpan.FromDays(36525);
			LifetimeServices.LeaseManagerPollTime=TimeSpan.FromMinutes(3);
			LifetimeServices.SponsorshipTimeout=TimeSpan.FromMinutes(13);
			LifetimeServices.RenewOnCallTime=TimeSpan.FromDays(11);
		}

		/// <summary>
		/// Loads all plugins in a specified folder.
		/// </summary>
		/// <param name="pluginPath">The path to the folder containing plugin DLLs</param>
		/// <returns>A PluginList that represents all plugins</returns>
		/// 
		public static DL GetPlugsLoader(string pluginPath,string[] BaseModules, string FarNetDirName,bool LoadLocally,bool DeepLoad)
		{
			// A separate domain with a working remote loader gives a DL holding that loader and
			// domain. Otherwise the scan runs in the current domain with a null loader. Any
			// exception during the scan yields an empty list with a null loader and domain.
			AppDomain appDomain=null;
			Loader loader=null;
			string CurPath = FarNetDirName;

			// pluginPath is resolved against FarNetDirName. For C:\Host and Plugins, the scanned
			// and shadow-copied folder is C:\Host\Plugins and the shadow-copy cache is
			// C:\Host\$ShCopy$.
			string tmPath = Path.Combine(CurPath,pluginPath);
			string tmpCache = Path.Combine(CurPath, "$ShCopy$");
			string shadowedDirs = tmPath;

			string curAssembly=Assembly.GetExecutingAssembly().FullName;
			string AssemblyExportsPlugins="";

			string AppName="FarNetPlugins";
			string NameDomain="FarNetPluginsDomain"+System.Guid.NewGuid().ToString();
			
			AppDomainSetup appDomainSetup=new AppDomainSetup();
			appDomainSetup.ApplicationBase="file://" + CurPath;
			appDomainSetup.ApplicationName=AppName+"_rem";
			
			// Shadow copying loads the plugin DLLs from copies, so the files in the plugin folder
			// stay unlocked.
			appDomainSetup.ShadowCopyFiles="true";
			appDomainSetup.ShadowCopyDirectories = shadowedDirs;
			

			if (!LoadLocally)
			{
				// Creation failures are swallowed; appDomain stays null and the local path below
				// is taken.
				try{
					appDomain=AppDomain.CreateDomain(NameDomain, null, appDomainSetup);
				}
				catch(Exception)
				{
				}
			}
			
			if(appDomain!=null)
			{
				try
				{
					AssemblyExportsPlugins=typeof(FarNetPlugin).Assembly.FullName;

					appDomain.SetCachePath(tmpCache);

					// acquire a lease
					LifetimeServices lifeService = (LifetimeServices) appDomain.GetLifetimeService();
					appDomain.InitializeLifetimeService();

					// Probing paths are relative to the application base, so dependencies resolve
					// from the base folder, its parent and the plugin folder.
					appDomain.AppendPrivatePath(".\\"); 
					appDomain.AppendPrivatePath("..\\");
					appDomain.AppendPrivatePath(pluginPath);
					
					string tstr1="BaseDir: "+appDomain.BaseDirectory;
					string tstr2="SearchPath: "+appDomain.RelativeSearchPath;
					string tstr3="ShadowedDir: "+appDomain.SetupInformation.ShadowCopyDirectories;
					string tstr4="CachePath: "+appDomain.SetupInformation.CachePath;

					// Loads this assembly into the new domain before CreateInstance looks up the
					// Loader type in it.
					appDomain.Load(curAssembly);

					BindingFlags flags = BindingFlags.NonPublic |
												BindingFlags.Instance |
												BindingFlags.CreateInstance;

					ObjectHandle handle = appDomain.CreateInstance(curAssembly,
														typeof(Loader).ToString(),
														false,
														flags,
														null,
														null,
														null,
														null,
														null);



					// Loader derives from MarshalByRefObject, so Unwrap yields a proxy and every
					// later call on loader executes inside appDomain.
					loader = (Loader) handle.Unwrap();
				}
				catch(Exception)
				{
				}
			}
			
				// The current domain is reconfigured on every path, remote or not, with the same
				// base, probing paths, cache and shadow-copy folder.
				AppDomain curDomain=AppDomain.CurrentDomain;
				curDomain.SetData("APPBASE","file://" + CurPath);
				curDomain.AppendPrivatePath(".\\");
				curDomain.AppendPrivatePath("..\\");
				curDomain.AppendPrivatePath(pluginPath);
				curDomain.SetData("APP_NAME",AppName+"_local");
				curDomain.SetData("DYNAMIC_BASE",tmpCache);
				curDomain.SetData("CACHE_BASE",tmpCache);
				curDomain.SetData("SHADOW_COPY_DIRS",shadowedDirs);
				curDomain.SetData("BINPATH_PROBE_ONLY",pluginPath);
				curDomain.SetShadowCopyFiles();
				
				if (loader==null)
				{
					try
					{
						return new DL(LoadUserAssemblies(shadowedDirs,BaseModules,null,DeepLoad),loader,curDomain);
					}
					catch
					{
						return new DL(new PluginList(),null,null);
					}
					finally{}
				}
				else
				{
					// Loads the assembly that defines FarNetPlugin into the plugin domain as well.
					if(AssemblyExportsPlugins!="")
						appDomain.Load(AssemblyExportsPlugins);
					try
					{
						// The scan runs inside appDomain through the proxy. Its entries are copied
						// into a list created here, and the DL keeps appDomain so it can later be
						// passed to Unload.
						PluginList PlList=loader.RemoteLoadUserAssemblies(shadowedDirs,BaseModules,appDomain,DeepLoad);
						PluginList pl=new PluginList();
						pl.Merge(PlList);
						DL DLstru_NoDomen=new DL(pl,loader,appDomain);

						return DLstru_NoDomen;
					}
					catch
					{
						return new DL(new PluginList(),null,null);
					}
					finally{}
				}
		}
		
		/// <summary>
		/// Loads all assemblies in an assembly file.
		/// </summary>
		/// <param name="filename">The path to the assembly</param>
		/// <returns>A PluginList that represents all plugins in the specified assembly</returns>
		public static PluginList LoadAssembly(string filename)
		{
			// Errors from LoadFrom or from enumerating types are swallowed and give an empty list.
			PluginList pluginList = new PluginList();
            try
            {
                Assembly assembly = Assembly.LoadFrom(filename);
                pluginList = LoadAssembly(assembly);
            }
            catch (Exception)
			{
			}
			return pluginList;
		}

		/// <summary>
		/// Loads all assemblies from AssemblyName.
		/// </summary>
		/// <param name="fileRef">AssemblyName Ref to assembly</param>
		/// <returns>A PluginList that represents all plugins in the specified assembly</returns>
		public static PluginList LoadAssembly(AssemblyName fileRef, AppDomain ToDomain)
		{
			PluginList pluginList = new PluginList();
			Assembly assembly=null;
            try
            {
				if (ToDomain==null)
					assembly = AppDomain.CurrentDomain.Load(fileRef);
				else
					assembly=ToDomain.Load(fileRef);
				pluginList = LoadAssembly(assembly);
				
            }
            catch (Exception E)
			{
				MessageBox.Show("Error loading assembly from file\n" + fileRef.CodeBase + ":\n" + E.Message, "Far.Net" ,MessageBoxButtons.OK , MessageBoxIcon.Error , MessageBoxDefaultButton.Button1 ,  MessageBoxOptions.ServiceNotification );
			}
			return pluginList;
		}
		
		/// <summary>
		/// Loads some assemblies from an assembly file.
		/// </summary>
		/// <param name="filename">The path to the assembly</param>
		/// <returns>A PluginList that represents some plugins in the specified assembly</returns>
		public static PluginList LoadAssembly(Assembly assembly)
		{
			// GetTypes throws if some type cannot be loaded, and the calling method's catch
			// handles that.
			PluginList pluginList = new PluginList();
			// Enumerate types in dll, looking for those having required baseclass
			foreach(Type type in assembly.GetTypes())
				pluginList.AddAllFromType(type);
			return pluginList;
		}

		
		/// <summary>
		/// Compiles and then loads all assemblies in a single VB.NET source file.
		/// </summary>
		/// <param name="filename">The path to the .vb file</param>
		/// <returns>A PluginList that represents all plugins in the specified code</returns>
		public static PluginList CompileAndLoadAssembly(string filename,string[] ReferencedAssemblies)
		{
			// An unsupported extension gives a null assembly and so an empty list. Compile or load
			// exceptions are shown and also yield an empty list.
			PluginList pluginList = new PluginList();
			try
			{
				Assembly assembly = GetAssembly(filename,ReferencedAssemblies);
					
				if(assembly!=null)
					pluginList = LoadAssembly(assembly);
				
					
			}
			catch(Exception E)
			{
				MessageBox.Show(E.Message);
			}
			return pluginList;
		}
		
		/// <summary>
		/// Compiles and then register all plugins in a single source code file.
		/// </summary>
		/// <param name="filename">The path to the source code file</param>
		/// <returns>The Assembly with plugins</returns>
		private static Assembly GetAssembly(string filename,string[] ReferencedAssemblies)
		{
			// Extension includes the dot and is compared case-sensitively, so a.vb compiles but
			// a.VB returns null.
			FileInfo f=new FileInfo(filename);
			switch(f.Extension)
			{
				case ".vb":
					return CompileVBNET(filename,ReferencedAssemblies);
				case ".js":
					return CompileJSNET(filename,ReferencedAssemblies);
				default:
					return null;
			}
		}
		
		/// <summary>
		/// Compiles and then register plugins in a single JS source code file.
		/// </summary>
		/// <param name="filename">The path to the source code file</param>
		/// <returns>The Assembly with registered plugins</returns>
		private static Assembly CompileJSNET(string filename, string[] ReferencedAssemblies)
		{
			JScriptCodeProvider comp = new JScriptCodeProvider();
			ICodeCompiler compiler=comp.CreateCompiler();
			// Setup comiler parameters
			CompilerParameters compilerParams = new CompilerParameters();
			compilerParams.GenerateExecutable = false;
			// Builds to a file, not in memory. For x.js the output is x.js followed by
			// m_GenericDllPrefix and .dll, and any file already at that path is deleted first.
			compilerParams.GenerateInMemory = false;
			// Prevent caching of plugin users program
			compilerParams.OutputAssembly = filename + m_GenericDllPrefix;
			compilerParams.OutputAssembly+=".dll";// For JavaScript - attaching extention
			FileInfo fileInfo=new FileInfo(compilerParams.OutputAssembly);
			if(fileInfo.Exists)
				fileInfo.Delete();
			compilerParams.ReferencedAssemblies.AddRange(ReferencedAssemblies);
			// Invoke compiler
			CompilerResults comp_results=null;
			bool hasErrors;
			int comp_Types=0;
			try{
				comp_results = compiler.CompileAssemblyFromFile(compilerParams,filename );
				// Errors.Count also counts warnings, so a warning alone already takes the failure
				// branch.
				hasErrors=comp_results.Errors.Count != 0 || comp_results.Errors.HasErrors;
				comp_Types=comp_results.CompiledAssembly.GetTypes().Length;
			}
			catch(Exception E)
			{
				hasErrors=true;
				MessageBox.Show(E.Message,"JS compiling-"+E.GetType().Name);
			}
			Assembly assem=null;
			if (hasErrors)
			{
				// Write errors to log file
				string logFilename = filename + ".log";
				// Appends UTF-16 text to filename plus .log: the compiler output, then the errors,
				// then a 33-dash line. The method then returns null.
				StreamWriter log = new StreamWriter(logFilename, true, System.Text.Encoding.Unicode);
				log.WriteLine("Compiled at {0}", DateTime.Now);
				for(int i=0;i<comp_results.Output.Count; i++)
					log.WriteLine(comp_results.Output[i]);
				log.WriteLine("Errors:");
				for(int ind=0;ind<comp_results.Errors.Count; ind++)
					log.WriteLine(comp_results.Errors[ind].ToString());
				log.WriteLine(new String('-', 33));
				log.WriteLine();
				log.Flush();
				log.Close();
				MessageBox.Show("Compilation error(s) in file\n" + filename + "\nLook to logfile\n" + logFilename, "Far.Net" ,MessageBoxButtons.OK , MessageBoxIcon.Error , MessageBoxDefaultButton.Button1 ,  MessageBoxOptions.ServiceNotification );
				return null;
			}
			if(!hasErrors)
			{
				// On success the assembly is taken from the results before the output file is
				// deleted.
				comp_results.TempFiles.KeepFiles=false;
				assem=comp_results.CompiledAssembly;
			}
			FileInfo fileDel=new FileInfo(fileInfo.FullName);
			if(fileDel.Exists)
				fileDel.Delete();
			return assem;
		}
		
		/// <summary>
		/// Compiles and then register plugins in a single VB.NET source code file.
		/// </summary>
		/// <param name="filename">The path to the source code file</param>
		/// <returns>The Assembly with registered plugins</returns>
		private static Assembly CompileVBNET(string filename,string[] ReferencedAssemblies)
		{
			// Setup compiler instance
			VBCodeProvider comp = new VBCodeProvider();
			ICodeCompiler compiler=comp.CreateCompiler();
			// Setup comiler parameters
			CompilerParameters compilerParams = new CompilerParameters();
			compilerParams.GenerateExecutable = false;
			compilerParams.GenerateInMemory = true;
			// Prevent caching of plugin users program
			compilerParams.OutputAssembly = filename + m_GenericDllPrefix;
			compilerParams.OutputAssembly+=".dll";
			FileInfo fileInfo=new FileInfo(compilerParams.OutputAssembly);
			if(fileInfo.Exists)
				fileInfo.Delete();
			compilerParams.CompilerOptions = "/optimize+";
			compilerParams.ReferencedAssemblies.AddRange(ReferencedAssemblies);
			// Invoke compiler
			CompilerResults comp_results=null;
			bool hasErrors;
			try{
				comp_results = compiler.CompileAssemblyFromFile(compilerParams,filename );
				hasErrors=comp_results.Errors.Count != 0 || comp_results.Errors.HasErrors;
			}
			catch(Exception)
			{
				hasErrors=true;
			}
			if (hasErrors)
			{
				// The log, in the same format as the JScript path, is written only when the
				// results list diagnostics, and null is then returned.
				comp_results.TempFiles.KeepFiles=false;
				// Write errors to log file
				if (comp_results.Errors.Count > 0 || comp_results.Errors.HasErrors)
				{
					string logFilename = filename + ".log";
					StreamWriter log = new StreamWriter(logFilename, true, System.Text.Encoding.Unicode);
					log.WriteLine("Compiled at {0}", DateTime.Now);
					for(int i=0;i<comp_results.Output.Count; i++)
						log.WriteLine(comp_results.Output[i]);
					log.WriteLine("Errors:");
					for(int ind=0;ind<comp_results.Errors.Count; ind++)
						log.WriteLine(comp_results.Errors[ind].ToString());
					log.WriteLine(new String('-', 33));
					log.WriteLine();
					log.Flush();
					log.Close();
					MessageBox.Show("Compilation error(s) in file\n" + filename + "\nLook to logfile\n" + logFilename, "Far.Net" ,MessageBoxButtons.OK , MessageBoxIcon.Error , MessageBoxDefaultButton.Button1 ,  MessageBoxOptions.ServiceNotification );
					return null;
				}
				else
					return comp_results.CompiledAssembly;
			}
			else
			{
		           // On success the assembly is not taken from CompiledAssembly. It is loaded from
		           // the output file by CodeBase into the current domain, and the file is then
		           // deleted.
		           Assembly assem=null;
        		    AssemblyName assemblyName=new AssemblyName();
		            assemblyName.CodeBase=compilerParams.OutputAssembly;
		            fileInfo=new FileInfo(assemblyName.CodeBase);
		            // If the file is missing or the load fails, null is returned and the file
		            // stays.
		            if(fileInfo.Exists)
			    {
				    try
				    {
					    assem = AppDomain.CurrentDomain.Load(assemblyName);
					    fileInfo.Delete();
				    }
				    catch
				    {
                		    }
		            }
		           return assem;
			}
		}

		/// <summary>
		/// Unload exceptions are swallowed, so a null or already unloaded domain is ignored.
		/// </summary>
		public static void Unload(AppDomain appDomain)
		{
			try{AppDomain.Unload(appDomain);}
			catch{}
		}


		/// <summary>
		/// Instance wrapper, so the static scan can be invoked through a proxy and run in the
		/// domain that holds this Loader.
		/// </summary>
		private PluginList RemoteLoadUserAssemblies(string pluginAssemblyDirectory, string[] BaseModules,AppDomain ToDomain,bool DeepLoad)
		{
			return Loader.LoadUserAssemblies(pluginAssemblyDirectory,BaseModules,ToDomain,DeepLoad);
		}
		
		/// <summary>
		/// Depth-first list: StartDir first, then each subfolder's own list. Folders whose names
		/// begin with a dot are skipped with their whole subtree, so for root with subfolders a and
		/// .cache the result is root, root\a, then a's subfolders.
		/// </summary>
		private static string[] GetAllDirs(string StartDir)
		{
			ArrayList dirsAll=new ArrayList();
			dirsAll.Add(StartDir);//Добавление корневой директории

			DirectoryInfo dir=new DirectoryInfo(StartDir);
			
			//Добавление вложенных
			foreach (DirectoryInfo d in dir.GetDirectories()) 
			{
				if(d.Name.IndexOf(".")==0)
					continue;
				string[] dirsInner=GetAllDirs(d.FullName);
				dirsAll.AddRange(dirsInner);
			}
			return (string[])dirsAll.ToArray(typeof(string));
		}
		
		/// <summary>
		/// Loads all assemblies in a specified folder.
		/// </summary>
		/// <param name="pluginAssemblyDirectory">The path to the folder containing plugin DLLs</param>
		/// <returns>A PluginList that represents all plugins</returns>
		private static PluginList LoadUserAssemblies(string pluginAssemblyDirectory,string[] BaseModules,AppDomain ToDomain,bool DeepLoad)
		{
			PluginList pluginList = new PluginList();
			//
			// Load assembly(s)
			string[] CheckDirs;
			// Without DeepLoad only the top folder is scanned; folders that do not exist are
			// skipped.
			if(DeepLoad)
				CheckDirs=Loader.GetAllDirs(pluginAssemblyDirectory);
			else
				CheckDirs=new string[]{pluginAssemblyDirectory};
				
			DirectoryInfo directory = new DirectoryInfo(pluginAssemblyDirectory);
			foreach(string path in CheckDirs)
			{
				directory=new DirectoryInfo(path);
				if(!directory.Exists) continue;
				
				//
				// Look for and maybe load .NET plug-in assembly files
				foreach(FileInfo file in directory.GetFiles("*.dll"))
				{

					// Skips compiled script outputs, whose names contain m_GenericDllPrefix, so
					// they are not loaded as plugin libraries.
					if(file.FullName.ToLower().IndexOf(Loader.m_GenericDllPrefix)!=-1) continue;
					
					AssemblyName assemblyName=new AssemblyName();
					assemblyName.CodeBase=file.FullName;
					PluginList pl=LoadAssembly(assemblyName,ToDomain);

					pluginList.Merge(pl);
				}	

				//
				// Look for and compile/load plug-in source files
				string[] filters=Loader.m_PlugFileNameExtensions.Split(";".ToCharArray());
				foreach(string filter in filters)
				{
					foreach(FileInfo file in directory.GetFiles(filter.Trim()))
					{
						string filename=file.FullName;
						// Each source file becomes its own assembly that references BaseModules.
						PluginList pl= CompileAndLoadAssembly(filename,BaseModules);
						pluginList.Merge(pl);
					}
				}
			}
			return pluginList;
		}

		private static void appDomain_DomainUnload(object sender, EventArgs e)
		{
			MessageBox.Show("Unload!!!!");
		}
	}
}
