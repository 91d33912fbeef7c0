using System;
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;
using Microsoft.Win32;
using System.Reflection;
using System.CodeDom.Compiler;
using System.IO;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Lifetime;
using Microsoft.JScript;
using Microsoft.VisualBasic;

namespace GalsaVio.Office2007.PluginsFW
{
	/// <summary>
	/// What PlugsLoader gives back: the plugins, the loader and the domain they live in.
	/// </summary>
	[Serializable]
	public struct DL
	{
		private List<IOfficePlugin> availablePlugins;
		private Loader loader;
		private AppDomain domain;

		public DL(List<IOfficePlugin> AvailablePlugins, Loader Loader, AppDomain Domain)
		{
			availablePlugins = AvailablePlugins;
			loader = Loader;
			domain = Domain;
		}

		public List<IOfficePlugin> AvailablePlugins { get { return availablePlugins; } }
		public AppDomain Domain { get { return domain; } }
	}

	/// <summary>
	///   Этот класс НЕ ДОЛЖЕН иметь ссылок на другие модули. Иначе нельзя будет собрать относительно
	///   чистую (без ссылок на прочий функционал) сборку, и будет невозможно заюзать её из удалённого домена.
	/// </summary>
	public class Loader : MarshalByRefObject
	{
		/// <summary>
		///   Время жизни удаленного приложения
		/// </summary>
		private static ClientSponsor loaderSponsor;

		/// <summary>
		///   Non-lazy static constructor to complete static fields initialization
		/// </summary>
		static Loader()
		{
			// The sponsor is created with whatever lease time is in effect when the class is first
			// touched, before any Loader constructor has run and changed the global lease
			// settings.
			loaderSponsor = new ClientSponsor(LifetimeServices.LeaseTime);
		}

		private Loader()
		{
			// These settings are process-wide and only apply to leases created after they are set,
			// so they take effect for objects marshalled later in this domain, including the
			// Loader instance created remotely.
			LifetimeServices.LeaseTime = TimeSpan.FromDays(36525d);
			LifetimeServices.LeaseManagerPollTime = TimeSpan.FromMinutes(3d);
			LifetimeServices.SponsorshipTimeout = TimeSpan.FromMinutes(13);
			LifetimeServices.RenewOnCallTime = TimeSpan.FromDays(11);
		}

		/// <summary>
		/// Any failure, including a bad path or a type that cannot load, is swallowed and gives an
		/// empty list rather than an exception.
		/// </summary>
		public static List<IOfficePlugin> LoadAssembly(string filename, string PluginClassName, string AppName)
		{
			List<IOfficePlugin> plugins = new List<IOfficePlugin>();
			try
			{
				Assembly assembly = Assembly.LoadFrom(filename);
				plugins = LoadAssembly(assembly, PluginClassName, AppName);
			}
			catch (Exception) { }
			return plugins;
		}

		/// <summary>
		///   Загружает сборку, и собирает в список все экземпляры IOfficePlugin, найденные в данной сборке (чтобы потом их можно было активировать).
		/// </summary>
		/// <param name="fileRef">Reference to assembly</param>
		/// <param name="ToDomain">AppDomain into working</param>
		/// <returns>Список всех найденных плагинов</returns>
		public static List<IOfficePlugin> LoadAssembly(AssemblyName fileRef, AppDomain ToDomain, string PluginClassName, string AppName)
		{
			List<IOfficePlugin> plugins = new List<IOfficePlugin>();

			Assembly assembly = null;
			try
			{
				// With a null domain the assembly goes into the current domain; otherwise it is
				// loaded through the given domain, and the Assembly object crosses back into this
				// domain.
				if (ToDomain == null)
					assembly = AppDomain.CurrentDomain.Load(fileRef);
				else
					assembly = ToDomain.Load(fileRef);
				plugins = LoadAssembly(assembly, PluginClassName, AppName);
			}
			catch (Exception e)
			{
				MessageBox.Show("Error loading assembly from file\n" + fileRef.CodeBase + ":\n" + e.Message,
							"Far.Net",
							MessageBoxButtons.OK,
							MessageBoxIcon.Error,
							MessageBoxDefaultButton.Button1,
							MessageBoxOptions.ServiceNotification);
			}
			return plugins;
		}

		/// <summary>
		///   Собирает в список все экземпляры IOfficePlugin из сборки (чтобы потом их можно было активировать и показать в меню).
		/// </summary>
		/// <param name="assembly">Сборка</param>
		/// <returns>Список всех найденных плагинов</returns>
		public static List<IOfficePlugin> LoadAssembly(Assembly assembly, string PluginClassName, string AppName)
		{
			List<IOfficePlugin> plugins = new List<IOfficePlugin>();
			// GetTypes throws if any type in the assembly cannot be resolved, and this overload
			// does not catch it; callers that wrap it turn that into an empty list.
			Type[] types = assembly.GetTypes();
			foreach (Type t in types)
				AddAllFromType(plugins, t, PluginClassName, AppName);
			return plugins;
		}

		/// <summary>
		/// Same as LoadUserAssemblies; a public instance method, so calling it through the remote
		/// Loader's proxy runs the scan inside the loader's domain.
		/// </summary>
		public List<IOfficePlugin> LoadUserAssembliesRemotely(string[] pluginAssemblyDirectory,
																	  string[] BaseModules,
																	  AppDomain ToDomain,
																	  bool DeepLoad,
																	  string PluginClassName,
																	  string AppName,
																	  string pluginFileNameExtensions,
																	  string genericDllPrefix)
		{
			return LoadUserAssemblies(pluginAssemblyDirectory, BaseModules,
									  ToDomain, DeepLoad, PluginClassName,
									  AppName,
									  pluginFileNameExtensions,
									  genericDllPrefix);
		}

		private static List<IOfficePlugin> LoadUserAssemblies(string[] pluginAssemblyDirectory,
															  string[] BaseModules,
															  AppDomain ToDomain,
															  bool DeepLoad,
															  string PluginClassName,
															  string AppName,
															  string pluginFileNameExtensions,
															  string genericDllPrefix)
		{
			string[] allDirs;
			// Without DeepLoad only the listed folders are scanned; with it, every nested
			// subfolder is scanned too, skipping those whose names start with a dot.
			if (!DeepLoad)
				allDirs = pluginAssemblyDirectory;
			else
				allDirs = GetAllDirs(pluginAssemblyDirectory);

			const string dllMask = "*.dll";

			List<IOfficePlugin> availablePlugins = new List<IOfficePlugin>();

			foreach (string dir in allDirs)
			{
				DirectoryInfo aDir = new DirectoryInfo(dir);
				if (!aDir.Exists)
					continue;
				foreach (FileInfo assemblyFile in aDir.GetFiles(dllMask))
				{
					// Compiled outputs carry the prefix in their file name, so this skips them as
					// plugin libraries. The comparison lowercases only the path, so a prefix with
					// capitals never matches. An empty prefix matches every file and skips all
					// DLLs.
					if (assemblyFile.FullName.ToLower().IndexOf(genericDllPrefix) != -1) continue;
					AssemblyName assemblyRef = new AssemblyName();
					assemblyRef.CodeBase = assemblyFile.FullName;
					List<IOfficePlugin> plugins = LoadAssembly(assemblyRef, ToDomain, PluginClassName, AppName);
					plugins.ForEach(delegate(IOfficePlugin p) { p.LoadedFromDirectory = dir; });
					plugins.ForEach(delegate(IOfficePlugin pl) { availablePlugins.Add(pl); });
				}

				// The extensions string is semicolon-separated file masks, for example "*.vb;
				// *.js". Each mask is trimmed and passed to GetFiles as is.
				string[] plgExts = pluginFileNameExtensions.Split(";".ToCharArray());

				foreach (string plgExt in plgExts)
				{
					FileInfo[] srcs2Compile = aDir.GetFiles(plgExt.Trim());
					foreach (FileInfo plgSrcFI in srcs2Compile)
					{
						string plgSrc = plgSrcFI.FullName;
						List<IOfficePlugin> plugins = CompileAndLoadAssembly(plgSrc,
																BaseModules,
																PluginClassName,
																AppName,
																genericDllPrefix);
						plugins.ForEach(delegate(IOfficePlugin pl) { pl.LoadedFromDirectory = dir; availablePlugins.Add(pl); });
					}
				}
			}

			return availablePlugins;
		}

		/// <summary>
		///   Компилирует и загружает сборку, и собирает в список все экземпляры IOfficePlugin, найденные в
		///   данной сборке (чтобы потом их можно было активировать).
		/// </summary>
		/// <param name="filename">Файл с исходниками</param>
		/// <param name="ReferencedAssemblies">Ссылки на сборки, которые нужны для компиляции</param>
		/// <returns>Список всех найденных плагинов</returns>
		public static List<IOfficePlugin> CompileAndLoadAssembly(string filename,
																 string[] ReferencedAssemblies,
																 string PluginClassName,
																 string AppName,
																 string genericDllPrefix)
		{
			List<IOfficePlugin> plugins = new List<IOfficePlugin>();
			try
			{
				Assembly assembly = CompileAndGetAssembly(filename, ReferencedAssemblies, genericDllPrefix);
				if (assembly != null) plugins = LoadAssembly(assembly, PluginClassName, AppName);
			}
			catch (Exception e)
			{
				MessageBox.Show(e.Message);
			}
			return plugins;
		}

		private static Assembly CompileAndGetAssembly(string filename, string[] ReferencedAssemblies, string genericDllPrefix)
		{
			// A null prefix becomes empty, so the output name is the source name plus ".dll".
			string prefix = string.IsNullOrEmpty(genericDllPrefix) ? string.Empty : genericDllPrefix;

			FileInfo fi = new FileInfo(filename);
			string Ext = fi.Extension;
			// The match is case-sensitive: ".VB" or ".JS" fall through and give null, so no
			// plugins are loaded from that file.
			switch (Ext)
			{
				case ".vb":
					return CompileVBNET(filename, ReferencedAssemblies, prefix);
				case ".js":
					return CompileJSNET(filename, ReferencedAssemblies, prefix);
			}
			return null;
		}

		private static Assembly CompileJSNET(string filename, string[] ReferencedAssemblies, string genericDllPrefix)
		{
			JScriptCodeProvider compiler = new JScriptCodeProvider();
			CompilerParameters options = new CompilerParameters();

		  options.GenerateExecutable = false;
	    	options.GenerateInMemory = false;
		   // For example, "a.js" with prefix "_g" gives the output "a.js_g.dll". Any older copy is
		   // deleted first so a stale build is never picked up.
		   options.OutputAssembly = filename + genericDllPrefix;
	       options.OutputAssembly += ".dll";
		   FileInfo fi = new FileInfo(options.OutputAssembly);
		   if (fi.Exists) fi.Delete();
		  options.ReferencedAssemblies.AddRange(ReferencedAssemblies);

			CompilerResults results = null;
			bool gotErrors = false;
			try {
				results = compiler.CompileAssemblyFromFile(options, filename);
				gotErrors = results.Errors.HasErrors;
				// Touching CompiledAssembly forces the load inside the try, so a broken output is
				// reported as a compile failure instead of being thrown later.
				results.CompiledAssembly.GetTypes();
			}
			catch (Exception e)
			{
				 gotErrors = true;
				MessageBox.Show(e.Message, "JS compiling-" + e.GetType().Name);
			}
			
			Assembly assemblyReferenced = null;
			
			if (gotErrors)
			{
				// The log is appended to the same file on each failed build, and each entry ends
				// with a dashed separator line.
				string log = filename + ".log";
				System.IO.StreamWriter sw = new System.IO.StreamWriter(log, true, Encoding.Unicode);
				sw.WriteLine("Compiled at {0}", DateTime.Now);
				if (results!=null)
					for (int out_i = 0; out_i < results.Output.Count; out_i++)
						sw.WriteLine(results.Output[out_i]);
				sw.WriteLine("Errors:");
				if (results != null)
					for (int err_i = 0; err_i < results.Errors.Count; err_i++)
						sw.WriteLine(results.Errors[err_i]);
				sw.WriteLine(new string('-',33));
				sw.WriteLine();
				sw.Flush();
				sw.Close();
				MessageBox.Show("Compilation error(s) in file\n" + filename + "\nLook to logfile\n" + log,
							"Office Plugins",
							MessageBoxButtons.OK,
							MessageBoxIcon.Error,
							MessageBoxDefaultButton.Button1,
							MessageBoxOptions.ServiceNotification);
				return null;
			}
			else
			{
				//компилированно и так all ok
				results.TempFiles.KeepFiles = false;
				assemblyReferenced = results.CompiledAssembly;
				// fi still points to the output DLL, so the file is removed after the assembly has
				// been loaded from it; a file the load keeps locked stays.
				FileInfo fi1 = new FileInfo(fi.FullName);
				if (fi1.Exists)
					try { fi1.Delete(); }
					catch (IOException) { }
				return assemblyReferenced;
			}
		}

		private static Assembly CompileVBNET(string filename, string[] ReferencedAssemblies, string genericDllPrefix)
		{
			VBCodeProvider compiler = new VBCodeProvider();
			CompilerParameters options = new CompilerParameters();

			options.GenerateExecutable = false;
			// GenerateInMemory is set, yet the success branch below loads from OutputAssembly by
			// code base and then deletes the file.
			options.GenerateInMemory = true;
			options.OutputAssembly = filename + genericDllPrefix;
			options.OutputAssembly = options.OutputAssembly + ".dll";
			FileInfo fi = new FileInfo(options.OutputAssembly);
			if (fi.Exists)
				fi.Delete();
			options.ReferencedAssemblies.AddRange(ReferencedAssemblies);
			options.CompilerOptions = "/optimize+";

			CompilerResults results = null;
			bool gotErrors = false;
			try
			{
				results = compiler.CompileAssemblyFromFile(options, filename);
				gotErrors = results.Errors.HasErrors;
			}
			catch
			{
				gotErrors = true;
			}
			if (gotErrors)
			{
				if (results != null) results.TempFiles.KeepFiles = false;
				// A compiler that threw before producing results is logged as a failure too.
				if (results == null || results.Errors.Count > 0 || results.Errors.HasErrors)
				{
					string log = filename + ".log";
					StreamWriter sw = new StreamWriter(log, true, Encoding.Unicode);
					sw.WriteLine("Compiled at {0}", DateTime.Now);
					for (int out_i = 0; results != null && out_i < results.Output.Count; out_i++)
						sw.WriteLine(results.Output[out_i]);
					sw.WriteLine("Errors:");
					for (int err_i = 0; results != null && err_i < results.Errors.Count; err_i++)
						sw.WriteLine(results.Errors[err_i]);
					sw.WriteLine(new string('-', 33));
					sw.WriteLine();
					sw.Flush();
					sw.Close();
					MessageBox.Show(string.Format("Compilation error(s) in file\n{0}\nLook to logfile\n{1}", filename, log),
								"Office Plugins",
								MessageBoxButtons.OK,
								MessageBoxIcon.Error,
								MessageBoxDefaultButton.Button1,
								MessageBoxOptions.ServiceNotification);
					return null;
				}
				else
					return results.CompiledAssembly;
			}
			else
			{
				Assembly assemblyReferenced = null;
				AssemblyName assemblyRef = new AssemblyName();

				assemblyRef.CodeBase = options.OutputAssembly;
				fi = new FileInfo(assemblyRef.CodeBase);
				if (fi.Exists)
				{
					try
					{
						// Loading by code base reads the file before it is deleted. If the load
						// fails, null is returned and the file stays.
						assemblyReferenced = AppDomain.CurrentDomain.Load(assemblyRef);
						fi.Delete();
					}
					catch
					{
					}
				}
				return assemblyReferenced;
			}
		}

		/// <summary>
		///   Добавляет в массив все директории всех уровней вложенности в директории из массива
		/// </summary>
		/// <param name = "StartDir">Массив с исходными путями надо по которым строим массив всех путей</param>
		/// <returns>Массив ссылок на подкаталоги</returns>
		private static List<string> GetAllDirs(string StartDir)
		{
			List<string> dirs = new List<string>();
			dirs.Add(StartDir);
			DirectoryInfo dir = new DirectoryInfo(StartDir);
			foreach (DirectoryInfo di in dir.GetDirectories())
			{
				// Folders whose names start with a dot are skipped together with everything below
				// them.
				if (di.Name.IndexOf(".")==0) continue;
				dirs.AddRange(GetAllDirs(di.FullName));
			}
			return dirs;
		}

		/// <summary>
		///   Добавляет в массив все директории всех уровней вложенности
		/// </summary>
		/// <param name = "StartDir">Массив с исходными путями надо по которым строим массив всех путей</param>
		/// <returns>Массив ссылок на подкаталоги</returns>
		private static string[] GetAllDirs(string[] StartDirs)
		{
			List<string> AllDirsList = new List<string>();

			foreach (string startDir in StartDirs)
			{
				AllDirsList.AddRange(GetAllDirs(startDir));
			}
			return AllDirsList.ToArray();
		}

		/// <summary>
		///   Приводит пути к каталогам плагинов к полным, оставляя только существующие
		/// </summary>
		/// <param name = "BaseDir">Базовый каталог</param>
		/// <param name = "pluginPath">Дополнительные каталоги (морда и прочие)</param>
		/// <returns>Массив полных путей к каталогам</returns>
		private static string[] PathCombine(string BaseDir, string[] pluginPath)
		{
			List<string> recheckedResult = new List<string>();
			for (int i = 0; i < pluginPath.Length; i++)
			{
				// A path is first tried as given, then relative to BaseDir. Entries that exist in
				// neither form are dropped, so the result can be shorter than the input.
				DirectoryInfo di = new DirectoryInfo(pluginPath[i]);
				if (!di.Exists)
				{
					di = new DirectoryInfo(Path.Combine(BaseDir, pluginPath[i]));
				}
				if (di.Exists) recheckedResult.Add(di.FullName);
			}
			return recheckedResult.ToArray();
		}

		private static void AddAllFromType(List<IOfficePlugin> plugins, Type type, string PluginClassName, string ApplicationName)
		{
			// Both checks must pass: the type must derive from the named base class, and any
			// LoadIn attribute must match the host.
			if (DeepInherit(type, PluginClassName) //Test baseType;
				&& TestAttribs(type, "LoadIn", ApplicationName))
			{
				object newInst = null;
				try
				{
					newInst = Activator.CreateInstance(type);
				}
				catch (Exception e)
				{
					MessageBox.Show(e.Message, "Loading OfficePlugins error (" + type.FullName + ")", MessageBoxButtons.OK, MessageBoxIcon.Error);
					return;
				}
				IOfficePlugin instance = newInst as IOfficePlugin;
				if (instance != null)
					plugins.Add(instance);
			}
		}

		public static bool DeepInherit(Type T, string ParentName)
		{
			bool result = false;
			Type _T = T;
			try
			{
				// The loop stops before reaching object, so object itself is never compared. A
				// type whose own full name equals ParentName also matches.
				while (_T.BaseType != null && !result)
				{
					result = _T.FullName == ParentName;
					_T = _T.BaseType;
				}
			}
			catch {}
			return result;
		}

		public static bool TestAttribs(Type type, string AttrName, string AppName)
		{
			LoadInAttribute[] loadInAttrs =	(LoadInAttribute[])Attribute.GetCustomAttributes(type, typeof(LoadInAttribute));
			if (loadInAttrs.Length == 0)
				return true;

			foreach (LoadInAttribute attr in loadInAttrs)
			{
				// This is a substring test on the host name, so "Excel" matches any AppName that
				// contains it. HostName is case-sensitive.
				if (AppName.IndexOf(attr.HostName) != -1)
					return true;
			}
			return false;
		}

		/// <summary>
		///   Выгружает домен
		/// </summary>
		/// <param name = "appDomain">AppDomain для выгрузки</param>
		public static void Unload(AppDomain appDomain)
		{
			try
			{
				AppDomain.Unload(appDomain);
			}
			catch {}
		}

		private static void appDomain_DomainUnload(object sender, EventArgs e)
		{
			MessageBox.Show("Unload!!!!");
		}

		// Creates an AppDomain.
		public static DL PlugsLoader(string[] pluginPath,
			string[] BaseModules,
			string AssemblyDirName,
			bool LoadLocally,
			bool DeepLoad,
			string PluginClassName,
			string AppName,
			string pluginFileNameExtensions,
			string genericDllPrefix)
		{
			AppDomain appDomain = null;
			Loader loader = null;

			string BasePath = AssemblyDirName;
			string[] pluginPathCombined = PathCombine(BasePath, pluginPath);
			// The shadow-copy cache is kept under the base folder, and both domains use it.
			string ShadowCopyPathName = Path.Combine(BasePath, "$ShCopy$");

			string shadowDirs = string.Join(";", pluginPathCombined);

			string RemoteLoaderName = Assembly.GetExecutingAssembly().FullName;

			string RemoteModuleName = "";
			const string AppNameStr = "OfficePlugins";
			string RemoteDomainName = "OfficePluginsDomain" + Guid.NewGuid();
			// Create new AppDomain and load an plugin assembly.

			AppDomainSetup domainSetup = new AppDomainSetup();
			domainSetup.ApplicationBase = "file://" + BasePath;

			domainSetup.ApplicationName = AppNameStr + "_rem";
			domainSetup.ShadowCopyFiles = "true";
			domainSetup.ShadowCopyDirectories = shadowDirs;
			domainSetup.PrivateBinPath = BasePath;
			// Parent throws if BasePath is a drive root; that exception is not caught here.
			domainSetup.PrivateBinPath = domainSetup.PrivateBinPath + ";" + new DirectoryInfo(BasePath).Parent.FullName;
			for (int i = 0; i < pluginPathCombined.Length; i++)
			{
				try
				{
					domainSetup.PrivateBinPath +=
						(domainSetup.PrivateBinPath != string.Empty ? ";" : "") + pluginPathCombined[i];
				}
				catch {}
			}
			if (!LoadLocally)
			{
				// Create domain remote domain.
				try
				{
					appDomain = AppDomain.CreateDomain(RemoteDomainName, null, domainSetup);
				}
				catch (Exception) {}
			}
			if (appDomain != null)
			{
				// Create instance of loader in appDomain if created
				try
				{
					// The name of the plugin-contract assembly is set only after the domain
					// exists. It is loaded into that domain just before the remote scan.
					RemoteModuleName = typeof(OfficePlugin).Assembly.FullName;
					appDomain.SetCachePath(ShadowCopyPathName);
					appDomain.Load(RemoteLoaderName);
					BindingFlags ctorFlags = BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.CreateInstance;
					// The Loader constructor is private, so NonPublic binding is needed for
					// CreateInstance to reach it.
					ObjectHandle oh = appDomain.CreateInstance(RemoteLoaderName, typeof (Loader).ToString(), false, ctorFlags, null, null, null, null, null);
					loader = (Loader)oh.Unwrap();
					ILease RemObjLease = (ILease)loader.GetLifetimeService();
					// The sponsor keeps the remote Loader's lease alive. Without it the proxy
					// could be disconnected once the lease expires.
					RemObjLease.Register(loaderSponsor);
					loaderSponsor.Register(loader);
				}
				catch (Exception)
				{
					// Loading falls back to this domain, so the new one is not needed.
					Unload(appDomain);
				}
			}
			// load in current domain
			AppDomain curAppDomain = AppDomain.CurrentDomain;
			// These SetData keys change how the current domain probes and shadow-copies. This
			// block runs even when a remote domain is used.
			curAppDomain.SetData("APPBASE", "file://" + BasePath);
			curAppDomain.AppendPrivatePath(".\\");
			curAppDomain.AppendPrivatePath("..\\");
			for (int i = 0; i < pluginPath.Length; i++)
			{
				curAppDomain.AppendPrivatePath(pluginPath[i]);
			}
            curAppDomain.SetData("APP_NAME", AppNameStr + "_local");
			curAppDomain.SetData("DYNAMIC_BASE", ShadowCopyPathName);
			curAppDomain.SetData("CACHE_BASE", ShadowCopyPathName);
			curAppDomain.SetData("SHADOW_COPY_DIRS", shadowDirs);
			// pluginPath must hold at least one entry, or indexing [0] throws here.
			curAppDomain.SetData("BINPATH_PROBE_ONLY", pluginPath[0]);
			curAppDomain.SetShadowCopyFiles();
			if (loader == null)
			{
				try
				{
					// If no remote Loader exists, everything loads into the current domain and the
					// DL carries that domain.
					return new DL(LoadUserAssemblies( pluginPathCombined,
													  BaseModules, null,
													  DeepLoad, PluginClassName,
													  AppName,
													  pluginFileNameExtensions,
													  genericDllPrefix), loader, curAppDomain);
				}
				catch
				{
					return new DL(new List<IOfficePlugin>(), null, null);
				}
			}
			else
			{
				// Load the plugin using the locally created instance of the loader.
				if (RemoteModuleName != "")
					appDomain.Load(RemoteModuleName);

				try
				{
					return new DL(loader.LoadUserAssembliesRemotely( pluginPathCombined,
															  BaseModules, appDomain,
															  DeepLoad, PluginClassName,
															  AppName,
															  pluginFileNameExtensions,
															  genericDllPrefix), loader, appDomain);
				}
				catch
				{
					// On failure the remote domain created above is still handed back for unloading.
					return new DL(new List<IOfficePlugin>(), null, appDomain);
				}
			}
		}
	}
}
