/*
 * Loads plugins, preferably into a fresh application domain with shadow copying, and otherwise
 * into the current domain. GetPlugsLoader configures both domains, creates a Loader proxy in the
 * new domain and asks it to load plugins there; if that cannot be set up, LoadUserAssemblies runs
 * locally. LoadUserAssemblies walks the plugin directories, loading compiled DLLs and then
 * compiling source files, and merges the results into one PluginList. Two static sponsors keep the
 * remote loader and each plugin list alive past their lease time. Errors during domain creation
 * and plugin loading are swallowed and yield an empty list rather than an exception.
 */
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

	public partial class Loader : MarshalByRefObject
    {
        //Поведение маршалинга загрузчика
        private static ClientSponsor loaderSponsor;
        private static ClientSponsor listSponsor;


        /// <summary>
        /// Both sponsors renew by the default lease time, so a registered remote object's lease is
        /// extended when it would expire instead of the object being disconnected.
        /// </summary>
        static Loader()
        {
            loaderSponsor = new ClientSponsor(LifetimeServices.LeaseTime);
            listSponsor = new ClientSponsor(LifetimeServices.LeaseTime);
        }
        
        /// <summary>
        /// Returns a DL holding the plugins, the loader proxy (null when loading locally) and the
        /// domain they live in. Example: FarNetDirName C:\Far\FarNet with pluginPath Plugins gives
        /// plugin directory C:\Far\FarNet\Plugins and cache C:\Far\FarNet\$ShCopy$; a rooted
        /// pluginPath replaces the directory part entirely, as Path.Combine does.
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

            // Only assemblies under the plugin directory are shadow copied, so the plugin files on
            // disk are not locked while loaded.
            string ShCopyPath = CFGPlugPath;

            //Сборка с загрузчиком
            String LoaderAssemblyName = Assembly.GetExecutingAssembly().FullName;
            String FarNetAssemblyName = "";
            const string RemAppName = "FarNetPlugins";
            const string LocAppName = "FarNetPlugins";

            //Создаем домен с параметрами
            string domainName = "FarNetPluginsDomain" + Guid.NewGuid().ToString();
            AppDomainSetup appDomainSetup = new AppDomainSetup();
            // ApplicationBase is given as a file URL of the FarNet directory, and ShadowCopyFiles
            // takes the string "true" rather than a bool.
            appDomainSetup.ApplicationBase = "file://" + Directory;
            appDomainSetup.ApplicationName = RemAppName + "_rem";
            appDomainSetup.ShadowCopyFiles = "true";
            appDomainSetup.ShadowCopyDirectories = ShCopyPath;


            // With LoadLocally set, or if CreateDomain throws, appDomain stays null and everything
            // below falls through to the local path.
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
                    // Set only inside this block, so the FarNet assembly is loaded into the new
                    // domain later only when setup got this far.
                    FarNetAssemblyName = typeof(Far.Net.FarNetPlugin).Assembly.FullName;

                    appDomain.SetCachePath(ShCopyDirPath);
                    // Private paths let the new domain resolve assemblies from the FarNet
                    // directory, its parent and the plugin directory.
                    appDomain.AppendPrivatePath(@".\");
                    appDomain.AppendPrivatePath(@"..\");
                    appDomain.AppendPrivatePath(pluginPath);

                    //Загружаем в домен сборки
                    appDomain.Load(LoaderAssemblyName);

                    // NonPublic lets CreateInstance use a non-public constructor of Loader.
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

                    // Loader derives from MarshalByRefObject, so Unwrap yields a proxy whose calls
                    // run inside the new domain.
                    loader = (Loader)handle.Unwrap();

                    //возможно, не будем удаляться

                    ILease lease = (ILease)loader.GetLifetimeService();
                    // The sponsor keeps the proxy's lease renewed; without it the remote loader
                    // could be disconnected once its lease runs out.
                    lease.Register(loaderSponsor);
                    loaderSponsor.Register(loader);

                }
                catch (Exception)
                {
                    // Any failure here discards the half-built domain and forces the local
                    // fallback below.
                    Unload(appDomain);
                    loader = null;
                }
            }

            AppDomain thisDomain = AppDomain.CurrentDomain;
            // The current domain is set up the same way on every call, whether or not a remote
            // loader exists, so locally loaded plugins probe and shadow copy from the same paths
            // and cache.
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
                    // loader is null here, so the DL carries no remote loader; a failure anywhere
                    // in loading returns an empty list instead of throwing.
                    return new DL(LoadUserAssemblies(CFGPlugPath, BaseModules, null, DeepLoad), loader, thisDomain);
                }
                catch
                {
                    return new DL(new PluginList(), null, thisDomain);
                }
                finally { }
            }
            else //если вышло - загружаем в отделенный домен
            {
                //сначала руками
                if (FarNetAssemblyName != "") appDomain.Load(FarNetAssemblyName);
                // The FarNet assembly has just been loaded into the new domain; plugin loading
                // there runs through the proxy, and a failure still returns the loader and domain
                // with an empty list.
                try
                {
                    //запускаем на вышполнение
                    return new DL(loader.RemoteLoadUserAssemblies(CFGPlugPath, BaseModules, appDomain, DeepLoad), loader, appDomain);
                }
                catch
                {
                    //silent error
                    return new DL(new PluginList(), loader, appDomain);
                }
                finally { }
            }
        }
        /// <summary>
        /// Загружает плагины из папки и ее подпапок
        /// </summary>
        /// <param name="pluginAssemblyDirectory">Папка с сборками плагинов</param>
        /// <returns>Возвращает найденые плагины</returns>
        private static PluginList LoadUserAssemblies(string pluginAssemblyDirectory, String[] BaseModules, AppDomain ToDomain, bool DeepLoad)
        {
            // In the remote path this list is handed back across domains, so its lease is
            // sponsored too; a failure to register the sponsor is ignored.
            PluginList pluginList = new PluginList();
            try
            {
                ILease lease = (ILease)pluginList.GetLifetimeService();
                lease.Register(listSponsor);
                listSponsor.Register(pluginList);
            }
            catch (Exception)
            {
            }

            string[] fullDirList;
            // Without DeepLoad only the top plugin directory is scanned; otherwise GetAllDirs
            // supplies the directories to scan.
            if (!DeepLoad)
            {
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
                // Missing directories are skipped silently.
                if (!pluginPath.Exists) continue;

                //Обработка dll-ок
                foreach (FileInfo FI in pluginPath.GetFiles("*.dll"))
                {
                    //пропускаем "служебные" файлы
                    if (FI.FullName.ToLower().IndexOf(m_GenericDllPrefix) != -1) continue;

                    AssemblyName assName = new AssemblyName();
                    assName.CodeBase = FI.FullName;

                    PluginList partPlugins = LoadAssembly(assName, ToDomain);

                    // Each plugin instance is cast to FarNetPlugin to record its directory; an
                    // instance of another type throws and ends the whole scan.
                    foreach (Plugin I in partPlugins)
                        ((Far.Net.FarNetPlugin)I.Instance).LoadedFromDirectory = dir;

                    pluginList.Merge(partPlugins);
                }

                // m_PlugFileNameExtensions holds semicolon-separated search patterns, for example
                // "*.cs; *.vb" giving "*.cs" and "*.vb" after trimming; matching source files are
                // compiled after all DLLs of the same directory.
                foreach (string Ext in m_PlugFileNameExtensions.Split(@";".ToCharArray()))
                {
                    //Обработка исходников

                    foreach (FileInfo FI in pluginPath.GetFiles(Ext.Trim()))
                    {
                        PluginList sourcePlugins = CompileAndLoadAssembly(FI.FullName, BaseModules);

                        foreach (Plugin I in sourcePlugins)
                            ((Far.Net.FarNetPlugin)I.Instance).LoadedFromDirectory = dir;

                        pluginList.Merge(sourcePlugins);
                    }
                }

            }
            return pluginList;
        }

	}
}
