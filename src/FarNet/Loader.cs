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
	public partial class Loader : MarshalByRefObject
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
				// Errors.Count also counts warnings, so only HasErrors decides the failure
				// branch.
				hasErrors=comp_results.Errors.HasErrors;
				comp_Types=comp_results.CompiledAssembly.GetTypes().Length;
			}
			catch(Exception E)
			{
				hasErrors=true;
				MessageBox.Show(E.Message,"JS compiling-"+E.GetType().Name);
				if (comp_results==null) comp_results=new CompilerResults(compilerParams.TempFiles);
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
				hasErrors=comp_results.Errors.HasErrors;
			}
			catch(Exception E)
			{
				hasErrors=true;
				comp_results=new CompilerResults(compilerParams.TempFiles);
				comp_results.Errors.Add(new CompilerError(filename,0,0,"",E.Message));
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
		
		private static void appDomain_DomainUnload(object sender, EventArgs e)
		{
			MessageBox.Show("Unload!!!!");
		}
	}
}
