namespace Far.Net
{
	using System;
	using System.Text;
	using System.IO;
	using System.Reflection;
	using System.Windows.Forms;
	using System.Security.Permissions;
	using System.CodeDom.Compiler;
	using Microsoft.JScript;
	using Microsoft.VisualBasic;
	using System.Collections;
	using System.Runtime.Remoting;
	using System.Runtime.Remoting.Lifetime;

    /// <summary>
    /// The result of GetPlugsLoader. loader is null when plugins were loaded in the current domain.
    /// A failed load gives an empty list with loader and domain both null.
    /// </summary>
    [Serializable]
    public struct DL
    {
        public PluginList availablePlugins;
        public Far.Net.Loader loader;
        public AppDomain domain;

        public DL(PluginList _availablePlugins, Loader _loader, AppDomain _domain)
        {
            availablePlugins = _availablePlugins;
            loader = _loader;
            domain = _domain;
        }
    }
    
    
    
	/// <summary>
	/// Derives from MarshalByRefObject, so an instance created in the separate domain is reached
	/// through a proxy and its methods run in that domain.
	/// </summary>
	public class Loader : MarshalByRefObject
    {
        /// <summary>
        /// Расширения файлов для поиска
        /// </summary>
        private const string m_PlugFileNameExtensions = "*.vb;*.js";


        /// <summary>
        /// Префикс для "безопасных" сборок
        /// </summary>
        private const string m_GenericDllPrefix = "®!you can remove this file!™";

        //Поведение маршалинга загрузчика
        private static ClientSponsor loaderSponsor;
        /// <summary>
        /// These static sponsors renew the leases of the loader and of each returned plugin list.
        /// </summary>
        private static ClientSponsor listSponsor;


		/// <summary>
		/// Конструктор
		/// </summary>
		private Loader()
		{
			//Настраиваем уничтожение лоадера
			LifetimeServices.LeaseTime = TimeSpan.FromDays(36525);
			// These are domain-wide defaults for the domain the constructor runs in. 36525 days is
			// 100 years of 365.25 days.
			LifetimeServices.LeaseManagerPollTime = TimeSpan.FromMinutes(3);
			LifetimeServices.SponsorshipTimeout = TimeSpan.FromMinutes(13);
			LifetimeServices.RenewOnCallTime = TimeSpan.FromDays(11);
		}
        /// <summary>
        /// The static constructor runs before the private constructor changes LeaseTime, so the
        /// sponsors renew by the lease time in effect before that.
        /// </summary>
        static Loader()
        {
            loaderSponsor = new ClientSponsor(LifetimeServices.LeaseTime);
            listSponsor = new ClientSponsor(LifetimeServices.LeaseTime);
        }
        
        /// <summary>
        /// Tries a separate domain unless LoadLocally is set, and falls back to the current domain.
        /// Load failures give an empty list rather than an exception.
        /// </summary>
        public static DL GetPlugsLoader(string pluginPath, String[] BaseModules, string FarNetDirName, bool LoadLocally, bool DeepLoad)
        {
            
            AppDomain appDomain = null;
            Loader loader = null;
            
            string Directory =FarNetDirName;

            //Каталог с файлами дополнительных плагинов
            string CFGPlugPath = System.IO.Path.Combine(Directory,pluginPath);

            //Каталог для временных файлов
            string ShCopyDirPath = System.IO.Path.Combine(Directory, "$ShCopy$");

            // Shadow copying covers the plugin folder, so assemblies loaded from it are copied
            // into the $ShCopy$ cache and the originals are not locked.
            string ShCopyPath = CFGPlugPath;

            //Сборка с загрузчиком
            String LoaderAssemblyName = Assembly.GetExecutingAssembly().FullName;
            String FarNetAssemblyName = "";
            const string RemAppName = "FarNetPlugins";
            const string LocAppName = "FarNetPlugins";

            //Создаем домен с параметрами
            string domainName = "FarNetPluginsDomain" + Guid.NewGuid().ToString();
            AppDomainSetup appDomainSetup = new AppDomainSetup();
            appDomainSetup.ApplicationBase = "file://" + Directory;
            appDomainSetup.ApplicationName = RemAppName + "_rem";
            appDomainSetup.ShadowCopyFiles = "true";
            appDomainSetup.ShadowCopyDirectories = ShCopyPath;


            // A failure to create the domain is swallowed. appDomain then stays null and the
            // current domain is used.
            if (!LoadLocally)
            {

                try
                {
                    //Создаем домен с параметрами
                    appDomain = AppDomain.CreateDomain(domainName, null, appDomainSetup);
                }
                catch (Exception)
                {
                }
            }

            if (appDomain != null)
            {
                try
                {
                    // FarNetAssemblyName is set only when this point is reached, which later
                    // decides whether it is loaded by hand.
                    FarNetAssemblyName = typeof(Far.Net.FarNetPlugin).Assembly.FullName;

                    appDomain.SetCachePath(ShCopyDirPath);
                    appDomain.AppendPrivatePath(@".\");
                    appDomain.AppendPrivatePath(@"..\");
                    appDomain.AppendPrivatePath(pluginPath);

                    string A = "BaseDir: " + appDomain.BaseDirectory;
                    string B = "SearchPath: " + appDomain.RelativeSearchPath;
                    string C = "ShadowedDir: " + appDomain.SetupInformation.ShadowCopyDirectories;
                    string D = "CachePath: " + appDomain.SetupInformation.CachePath;

                    //Загружаем в домен сборки
                    appDomain.Load(LoaderAssemblyName);

                    // NonPublic is required because the Loader constructor is private.
                    BindingFlags BF = BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.CreateInstance;
                    
                    
                    ObjectHandle handle = appDomain.CreateInstance(
                            LoaderAssemblyName,
                            typeof(Far.Net.Loader).ToString(),
                            false,
                            BF,
                            null, // binder (null default)
                            null, // constructor arguments
                            null, // CultureInfo
                            null, // activation attributes
                            null  // Evidence
                        );

                    // The unwrapped object is a proxy, so calls on loader execute inside
                    // appDomain.
                    loader = (Loader)handle.Unwrap();

                    //возможно, не будем удаляться

                    ILease lease = (ILease)loader.GetLifetimeService();
                    // The sponsor is registered with the lease and the loader with the sponsor, so
                    // the lease is renewed and the loader is not collected while it is in use.
                    lease.Register(loaderSponsor);
                    loaderSponsor.Register(loader);

                }
                catch (Exception)
                {
                }
            }

            // This runs on both paths. The current domain gets the same base, probe paths and
            // shadow-copy settings as the separate one.
            AppDomain thisDomain = AppDomain.CurrentDomain;
            thisDomain.SetData("APPBASE", "file://" + Directory);
            thisDomain.AppendPrivatePath(@".\");//Не знаю зачам, пусть остается
            thisDomain.AppendPrivatePath(@"..\");//Не знаю зачам, пусть остается
            thisDomain.AppendPrivatePath(pluginPath);
            thisDomain.SetData("APP_NAME", LocAppName + "_local");
            thisDomain.SetData("DYNAMIC_BASE", ShCopyDirPath);
            thisDomain.SetData("CACHE_BASE", ShCopyDirPath);
            thisDomain.SetData("SHADOW_COPY_DIRS", ShCopyPath);
            thisDomain.SetData("BINPATH_PROBE_ONLY", pluginPath);
            thisDomain.SetShadowCopyFiles();

            //Если не вышло - загружаем в текущий домен
            if (loader == null)
            {
                try
                {
                    // A null target domain makes assemblies load into the current domain.
                    return new DL(LoadUserAssemblies(CFGPlugPath, BaseModules, null, DeepLoad), loader, thisDomain);
                }
                catch
                {
                    return new DL(new PluginList(), null, null);
                }
                finally { }
            }
            else //если вышло - загружаем в отделенный домен
            {
                //сначала руками
                if (FarNetAssemblyName != "") appDomain.Load(FarNetAssemblyName);
                try
                {
                    //запускаем на вышполнение
                    return new DL(loader.RemoteLoadUserAssemblies(CFGPlugPath, BaseModules, appDomain, DeepLoad), loader, appDomain);
                }
                catch
                {
                    //silent error
                    return new DL(new PluginList(), null, null);
                }
                finally { }
            }
        }
        #region статическое API
        /// <summary>
        /// Возвращает плагины из сборки
        /// </summary>
        /// <param name="filename">Путь к файлу сборки</param>
        /// <returns></returns>
        public static PluginList LoadAssembly(string filename)
        {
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
        /// Возвращает плагины из сборки
        /// </summary>
        /// <param name="fileRef">Ссылка на файл сборки</param>
        /// <param name="ToDomain">Домен для загрузки</param>
        /// <returns></returns>
        public static PluginList LoadAssembly(AssemblyName fileRef, AppDomain ToDomain)
        {
            PluginList pluginList = new PluginList();

            Assembly assembly = null;
            try {
                // A null domain means the current domain.
                if (ToDomain == null)
                	assembly = ((AppDomain)AppDomain.CurrentDomain).Load(fileRef);
                else
                	assembly = ToDomain.Load(fileRef);
                pluginList = LoadAssembly(assembly);
            }
            catch (Exception e)
            {
                // Errors are shown and an empty list is returned, so one bad DLL does not stop the
                // scan.
                MessageBox.Show("Error loading assembly from file\n" + fileRef.CodeBase + ":\n" + e.Message, "Far.Net", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification);
            }

            return pluginList;
        }        
        /// <summary>
        /// Возвращает плагины из сборки
        /// </summary>
        /// <param name="assembly">Сборка</param>
        /// <returns></returns>
        public static PluginList LoadAssembly(Assembly assembly)
        {
            PluginList pluginList = new PluginList();
            // GetTypes throws if any type cannot be loaded. Every caller catches this, so the
            // whole assembly then yields no plugins.
            foreach (Type type in assembly.GetTypes())
            {
                pluginList.AddAllFromType(type);
            }
            return pluginList;
        }

        /// <summary>
        /// Возвращает плагины из сборки
        /// </summary>
        /// <param name="filename">Исходный файл</param>
        /// <returns></returns>
        public static PluginList CompileAndLoadAssembly(string filename, string[] ReferencedAssemblies)
        {
            PluginList pluginList = new PluginList();

            try
            {
                Assembly assembly = GetAssembly(filename, ReferencedAssemblies);

                // An unknown extension gives a null assembly and therefore an empty list.
                if (assembly != null)
                    pluginList = LoadAssembly(assembly);
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message);
            }

            return pluginList;
        }

        /// <summary>
        /// Компилирует сборку
        /// </summary>
        /// <param name="filename">Путь к файлу сборки-источника</param>
        /// <returns></returns>
        private static Assembly GetAssembly(string filename, string[] ReferencedAssemblies)
        {
            FileInfo file = new FileInfo(filename);
            // The extension comparison is case-sensitive. A file named X.VB matches the *.vb
            // search but compiles to nothing.
            switch (file.Extension)
            {
                case ".vb": return CompileVBNET(filename, ReferencedAssemblies);
                case ".js": return CompileJSNET(filename, ReferencedAssemblies);
                default: return null;
            }
        }

        /// <summary>
        /// Компилирует сборку из файла JavaScript.NET
        /// </summary>
        /// <param name="filename">Путь к файлу сборки-источника</param>
        /// <returns></returns>
        private static Assembly CompileJSNET(string filename, string[] ReferencedAssemblies)
        {
            JScriptCodeProvider provider = new JScriptCodeProvider();
            ICodeCompiler comp = provider.CreateCompiler();

            CompilerParameters cp = new CompilerParameters();

            // Generate a class library.
            cp.GenerateExecutable = false;
            // The output is written to disk at OutputAssembly.
            cp.GenerateInMemory = false;

            // For example, a.js becomes a.js®!you can remove this file!™.dll, which the scan later
            // skips.
            cp.OutputAssembly = filename + m_GenericDllPrefix;
            cp.OutputAssembly += ".dll";

            //try to remove if exists file with the same name
            FileInfo assemblyFile = new FileInfo(cp.OutputAssembly);
            // Any output left from an earlier run is deleted before compiling.
            if (assemblyFile.Exists) assemblyFile.Delete();

            cp.ReferencedAssemblies.AddRange(ReferencedAssemblies);

            CompilerResults results = null;
            bool hasErrors = false;


            try
            {
                results = comp.CompileAssemblyFromFile(cp, filename);

                // The Errors collection also holds warnings, so a warning alone counts as failure.
                hasErrors = (results.Errors.Count != 0) || results.Errors.HasErrors;

                // Touching CompiledAssembly and its types inside the try makes load failures land
                // in the catch.
                int tlen = results.CompiledAssembly.GetTypes().Length;
            }
            catch (System.Exception e)
            {
                hasErrors = true;
                MessageBox.Show(e.Message, "JS compiling-" + e.GetType().Name);
            }

            Assembly assembly = null;

            if (hasErrors)
            {
                string logFileName = filename + ".log";
                // The log is appended in Unicode next to the source file as <source>.log, so it
                // keeps earlier runs.
                StreamWriter writer = new StreamWriter(logFileName, true, Encoding.Unicode);
                writer.WriteLine("Compiled at {0}", DateTime.Now);
                for (int i = 0; i < results.Output.Count; i++)
                {
                    writer.WriteLine(results.Output[i]);
                }

                writer.WriteLine("Errors:");
                for (int i = 0; i < results.Errors.Count; i++)
                {
                    writer.WriteLine(results.Errors[i].ToString());
                }

                // Runs in the log are separated by a line of 33 dashes.
                writer.WriteLine(new string('-',33));
                writer.WriteLine();
                writer.Flush();
                writer.Close();

                MessageBox.Show("Compilation error(s) in file\n" + filename + "\nLook to logfile\n" + logFileName
                    , "Far.Net"
                    , MessageBoxButtons.OK
                    , MessageBoxIcon.Error
                    , MessageBoxDefaultButton.Button1
                    , MessageBoxOptions.ServiceNotification
                    );

                return null;

            }
            else
            {
                AssemblyName AN;
                if (!hasErrors)
                {
                    // Temporary compiler files are not kept.
                    results.TempFiles.KeepFiles = false;
                    assembly = results.CompiledAssembly;
                }
                else
                {
                    AN = new AssemblyName();
                    AN.CodeBase = cp.OutputAssembly;


                    assemblyFile = new FileInfo(AN.CodeBase);
                    if (assemblyFile.Exists)
                        try
                        {
                            assembly = ((AppDomain)AppDomain.CurrentDomain).Load(AN);
                        }
                        catch (System.Exception e)
                        {
                            MessageBox.Show(e.Message + "\n" + e.StackTrace, "JS compiling+");
                        }
                    else
                        MessageBox.Show(AN.CodeBase + " not found :(", "JS compiling");
                }


                //try to remove file
                FileInfo fi = new FileInfo(assemblyFile.FullName);

                // The marker-named output is removed after loading. An exception here reaches the
                // handler in CompileAndLoadAssembly.
                if (fi.Exists) fi.Delete();
                
                return assembly;
            }
        }

        /// <summary>
        /// Компилирует сборку из файла VB.NET
        /// </summary>
        /// <param name="filename">Путь к файлу сборки-источника</param>
        /// <returns></returns>
        private static Assembly CompileVBNET(string filename, string[] ReferencedAssemblies)
        {
            VBCodeProvider provider = new VBCodeProvider();
            ICodeCompiler comp = provider.CreateCompiler();

            CompilerParameters cp = new CompilerParameters();

            // Generate a class library.
            cp.GenerateExecutable = false;

            // Specify the assembly file name to generate.
            cp.GenerateInMemory = true;
            cp.OutputAssembly = filename + m_GenericDllPrefix;
            cp.OutputAssembly += ".dll";

            //try to remove if exists file with the same name
            FileInfo assemblyFile = new FileInfo(cp.OutputAssembly);
            if (assemblyFile.Exists) assemblyFile.Delete();

            cp.ReferencedAssemblies.AddRange(ReferencedAssemblies);

            // Unlike the JScript path, VB builds are optimized.
            cp.CompilerOptions = "/optimize+";

            CompilerResults results = null;

            bool hasErrors = false;

            try
            {

                // Invoke compilation.
                results = comp.CompileAssemblyFromFile(cp, filename);

                // As with JScript, a warning alone counts as failure.
                hasErrors = (results.Errors.Count != 0) || results.Errors.HasErrors;

            }
            catch
            {
                hasErrors = true;
            }

            
            if (hasErrors)
            {
                results.TempFiles.KeepFiles = false;

                if (results.Errors.Count > 0 || results.Errors.HasErrors)
                {
                    string logFileName = @filename + ".log";
                    StreamWriter writer = new StreamWriter(logFileName, true, Encoding.Unicode);
                    writer.WriteLine("Compiled at {0}", DateTime.Now);
                    for (int i = 0; i < results.Output.Count; i++)
                    {
                        writer.WriteLine(results.Output[i]);
                    }

                    writer.WriteLine("Errors:");
                    for (int i = 0; i < results.Errors.Count; i++)
                    {
                        writer.WriteLine(results.Errors[i].ToString());
                    }

                    writer.WriteLine(new string('-', 33));
                    writer.WriteLine();
                    writer.Flush();
                    writer.Close();

                    MessageBox.Show("Compilation error(s) in file\n" + filename + "\nLook to logfile\n" + logFileName
                        , "Far.Net"
                        , MessageBoxButtons.OK
                        , MessageBoxIcon.Error
                        , MessageBoxDefaultButton.Button1
                        , MessageBoxOptions.ServiceNotification
                        );

                    return null;
                }
                else
                {
                    return results.CompiledAssembly;
                }
            }
            else
            {
                Assembly assembly = null;

                AssemblyName AN = new AssemblyName();
                AN.CodeBase = cp.OutputAssembly;


                assemblyFile = new FileInfo(AN.CodeBase);
                // A missing output file or a failed load returns null without a message.
                if (assemblyFile.Exists)
                {
                    try
                    {
                        // The assembly loads into whichever domain runs this code, which is the
                        // separate domain when one was created.
                        assembly = ((AppDomain)AppDomain.CurrentDomain).Load(AN);
                        assemblyFile.Delete();
                    }
                    catch
                    {
                    }
                }
                return assembly;
            }

        }
        #endregion

        /// <summary>
        /// Выгружает AppDomain
        /// </summary>
        /// <param name="appDomain">Домен</param>
        public static void Unload(AppDomain appDomain)
        {
            // Unload errors are swallowed. This includes passing the current default domain, which
            // cannot be unloaded.
            try {AppDomain.Unload(appDomain);} catch { }
        }

        



        ////////дальше пойдут методы, выполняемые в другом AppDomain
        
        
        private PluginList RemoteLoadUserAssemblies(string pluginAssemblyDirectory, String[] BaseModules, AppDomain ToDomain, bool DeepLoad)
        {
            return LoadUserAssemblies(pluginAssemblyDirectory, BaseModules, ToDomain, DeepLoad);
        }

        /// <summary>
        /// Lists folders depth-first with StartDir first. A missing StartDir throws from
        /// GetDirectories.
        /// </summary>
        private static string[] GetAllDirs(string StartDir)
        {
            ArrayList DirList = new ArrayList();
            DirList.Add(StartDir);
            DirectoryInfo Root = new DirectoryInfo(StartDir);
            foreach (DirectoryInfo d in Root.GetDirectories())
            {
                // Subfolders whose names start with a dot are skipped along with everything below
                // them.
                if (d.Name.IndexOf(".") == 0) continue;
                string[] MoreDirs = GetAllDirs(d.FullName);
                DirList.AddRange(MoreDirs);
            }
            return (string[])DirList.ToArray(typeof(string));
        }

        /// <summary>
        /// Загружает плагины из папки и ее подпапок
        /// </summary>
        /// <param name="pluginAssemblyDirectory">Папка с сборками плагинов</param>
        /// <returns>Возвращает найденые плагины</returns>
        private static PluginList LoadUserAssemblies(string pluginAssemblyDirectory, String[] BaseModules, AppDomain ToDomain, bool DeepLoad)
        {
            PluginList pluginList = new PluginList();
            try
            {
                // Keeps the returned list alive for callers in another domain. A failure here is
                // ignored and loading continues.
                ILease lease = (ILease)pluginList.GetLifetimeService();
                lease.Register(listSponsor);
                listSponsor.Register(pluginList);
            }
            catch (Exception e) 
            {
                string s = e.Message + "\n" + e.StackTrace;
            }

            string[] fullDirList;
            if (!DeepLoad)
            {
                // Without DeepLoad only the top folder is scanned.
                fullDirList = new string[] { pluginAssemblyDirectory };
            }
            else
            {
                fullDirList = GetAllDirs(pluginAssemblyDirectory);
            }

            DirectoryInfo pluginPath = new DirectoryInfo(pluginAssemblyDirectory);

            foreach (string dir in fullDirList)
            {
                pluginPath = new DirectoryInfo(dir);
                // Folders that do not exist are skipped.
                if (!pluginPath.Exists) continue;

                //Обработка dll-ок
                foreach (FileInfo FI in pluginPath.GetFiles("*.dll"))
                {
                    //пропускаем "служебные" файлы
                    if (FI.FullName.ToLower().IndexOf(m_GenericDllPrefix) != -1) continue;

                    AssemblyName assName = new AssemblyName();
                    assName.CodeBase = FI.FullName;

                    PluginList partPlugins = LoadAssembly(assName, ToDomain);

                    foreach (Plugin I in partPlugins)
                        ((Far.Net.FarNetPlugin)I.Instance).LoadedFromDirectory = dir;

                    pluginList.Merge(partPlugins);
                }

                // Within each folder, DLLs come first, then .vb, then .js. The order of the plugin
                // list follows this.
                foreach (string Ext in m_PlugFileNameExtensions.Split(@";".ToCharArray()))
                {
                    //Обработка исходников

                    foreach (FileInfo FI in pluginPath.GetFiles(Ext.Trim()))
                    {
                        string fiFullName = FI.FullName;
                        // BaseModules serve as the compiler's referenced assemblies.
                        PluginList temppl = CompileAndLoadAssembly(fiFullName, BaseModules);

                        foreach (Plugin I in temppl)
                            ((Far.Net.FarNetPlugin)I.Instance).LoadedFromDirectory = dir;

                        pluginList.Merge(temppl);
                    }
                }

            }
            return pluginList;
        }

        /// <summary>
        /// Хэндлер события выгрузки родительского домена
        /// </summary>
        private static void appDomain_DomainUnload(object sender, System.EventArgs e)
        {
            MessageBox.Show("Unload!!!!");
        }
	}
}
