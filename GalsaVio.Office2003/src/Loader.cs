/*
 * Finds plugins in a directory tree and loads them, either inside a separate shadow-copying
 * AppDomain or in the calling domain when that domain cannot be made or LoadLocally is set.
 * GetPlugsLoader creates a Loader in the new domain and calls RemoteLoadUserAssemblies on it. Both
 * paths end in LoadUserAssemblies, which loads each *.dll and compiles each *.vb and *.js file per
 * directory, then stamps every plugin with its directory. Two static ClientSponsor objects keep
 * the remote loader and the returned lists alive.
 */
using System;
using System.IO;
using System.Collections;
using System.Reflection;
using System.CodeDom.Compiler;
using System.Windows.Forms;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Lifetime;
using System.Text;

using System.Runtime.InteropServices;


namespace GalsaVio.Office2003
{
	/// <summary>
	/// Result of GetPlugsLoader: the plugins found, the remote loader (null when loading ran
	/// locally) and the domain used, which is null when local loading failed. Serializable, so it
	/// is copied by value across domains.
	/// </summary>
	[Serializable]
	public struct DL
	{
		public PluginList availablePlugins;
		public Loader loader;
		public System.AppDomain domain;
		public DL(PluginList _availablePlugins,Loader _loader, System.AppDomain _domain)
		{
			availablePlugins=_availablePlugins;
			loader=_loader;
			domain=_domain;
		}
	}


	public class Loader : MarshalByRefObject 
	{
#region Public методы


		/// <summary>
		/// Runs in the new domain and sets that domain's lifetime defaults. 36525 days is about a
		/// century at 365.25 days a year, and each call keeps a lease alive at least 11 more days.
		/// </summary>
		private Loader()
		{
			LifetimeServices.LeaseTime = TimeSpan.FromDays(36525);//please never die
			LifetimeServices.LeaseManagerPollTime = TimeSpan.FromMinutes(3);//please live near
			LifetimeServices.SponsorshipTimeout = TimeSpan.FromMinutes(13);//please alive after i die
			LifetimeServices.RenewOnCallTime = TimeSpan.FromDays(11);// 11 days after last all - delete it
		}

		/// <summary>
		/// Runs before any instance constructor in a domain, so the sponsors renew with the
		/// LeaseTime in force then, not the value the instance constructor sets.
		/// </summary>
		static Loader()
		{

			loaderSponsor = 
				new ClientSponsor(LifetimeServices.LeaseTime);
			listSponsor = 
				new ClientSponsor(LifetimeServices.LeaseTime);
		}
		
		/// <summary>
		/// pluginPath is combined with AssemblyDirName unless it is rooted. For example, "C:\Addin"
		/// and "Plugins" give "C:\Addin\Plugins" to scan and "C:\Addin\$ShCopy$" as the cache. An
		/// exception from the scan gives a DL with an empty list.
		/// </summary>
		public static DL GetPlugsLoader(string pluginPath,string[] BaseModules,string AssemblyDirName,bool LoadLocally, bool DeepLoad, string PluginClassName,string AppName)
		{


			AppDomain appDomain = null;
			Loader loader = null;


			string currentDir = @".\";
			string parentDir = @"..\";
			string pluginLastPath=System.IO.Path.Combine(AssemblyDirName,pluginPath);
			
			string CachePath=System.IO.Path.Combine(AssemblyDirName,"$ShCopy$");

			string ShadowCopyDirs=pluginLastPath;

			string asmFileName;
			string fullTypeName;
			string HostAsmFileName="";

			string appDomainName = "OfficePlugins";
			string uniqueAppDomainName =
				"OfficePluginsDomain" + System.Guid.NewGuid().ToString();


			AppDomainSetup appDomainSetup=new AppDomainSetup();
			appDomainSetup.ApplicationBase="file://" + AssemblyDirName;
			appDomainSetup.ApplicationName = appDomainName+"_rem";// just for remote access

			
			// Shadow copying loads copies from the cache, so the files in the plugin directory are
			// not held open. Only the plugin directory is shadow-copied.
			appDomainSetup.ShadowCopyFiles = "true";
			appDomainSetup.ShadowCopyDirectories=ShadowCopyDirs;
			// Creation errors are swallowed, so appDomain stays null and loading falls back to the
			// calling domain.
			if (!LoadLocally)
				try 
				{

#region A new AppDomain is being constructed
					// * Create a new AppDomain (Application Domain)
					appDomain = 
						AppDomain.CreateDomain(
						uniqueAppDomainName,
						null, 
						appDomainSetup); 
#endregion
			
				}
				catch ( System.Exception )
				{
				}

			if (appDomain !=null)
				try
				{
					
					fullTypeName = typeof(Loader).ToString();
					asmFileName = 
						typeof(Loader).Assembly.FullName;
					HostAsmFileName= typeof(OfficePlugin).Assembly.FullName;

					appDomain.SetCachePath( CachePath );

					appDomain.AppendPrivatePath( currentDir );
			
					appDomain.AppendPrivatePath( parentDir );
			
					appDomain.AppendPrivatePath( pluginPath );

					
					appDomain.Load(asmFileName);

					// NonPublic binding is required because the Loader constructor is private.
					BindingFlags Flags = BindingFlags.CreateInstance | BindingFlags.Instance | BindingFlags.NonPublic;
					ObjectHandle Handle = 
						appDomain.CreateInstance( 
						asmFileName, 
						fullTypeName, 
						false, 
						Flags, 
						null,
						null, 
						null, 
						null, 
						null );
					// Loader is a MarshalByRefObject, so this is a proxy and calls on it run in
					// the new domain.
					loader = (Loader)Handle.Unwrap();
					ILease lease = 
						(ILease)loader.GetLifetimeService();
					// The remote loader's lease is sponsored from this domain so the loader is not
					// dropped between calls.
					lease.Register(
						loaderSponsor); 
					loaderSponsor.Register(loader);
				}
				catch ( Exception )
				{
					// Loading falls back to this domain, so the new one is not needed.
					Unload(appDomain);
				}


			AppDomain currentAppDomain = AppDomain.CurrentDomain;

			// Gives the calling domain the base, probing paths, cache and shadow-copy directory
			// given to the new domain, whichever path then loads the plugins.
			currentAppDomain.SetData("APPBASE", "file://" + AssemblyDirName);
			currentAppDomain.AppendPrivatePath( currentDir );
			currentAppDomain.AppendPrivatePath( parentDir );		
			currentAppDomain.AppendPrivatePath( pluginPath );		
			
			currentAppDomain.SetData("APP_NAME", appDomainName+"_local");
			currentAppDomain.SetData("DYNAMIC_BASE", CachePath);
			currentAppDomain.SetData("CACHE_BASE", CachePath);
			currentAppDomain.SetData("SHADOW_COPY_DIRS", ShadowCopyDirs);
			currentAppDomain.SetData("BINPATH_PROBE_ONLY", pluginPath);
			currentAppDomain.SetShadowCopyFiles();

				if (loader==null)
				{
					try
					{
						return 
							new DL(LoadUserAssemblies(pluginLastPath,BaseModules,null,DeepLoad,PluginClassName,AppName),loader,currentAppDomain);
					}
					catch
					{
						return new DL(new PluginList(),null,null);
					}
					finally{}
				}
			else
			{
				// Loads OfficePlugin's assembly into the new domain before the scan, which casts
				// every plugin instance to OfficePlugin there.
				if (HostAsmFileName!="")
					appDomain.Load(HostAsmFileName);


				try
				{
					return 
						new DL(loader.RemoteLoadUserAssemblies(pluginLastPath,BaseModules,appDomain,DeepLoad,PluginClassName,AppName),loader,appDomain);
				}
				catch
				{
					// The remote domain is handed back, so the caller can unload it.
					return new DL(new PluginList(),null,appDomain);
				}
				finally{}
			}
		}
		/// <summary>
		/// Loads by path; any failure, including a type that cannot load, is swallowed and gives an
		/// empty list.
		/// </summary>
		public static PluginList LoadAssembly(string filename, string PluginClassName, string AppName)
		{
			PluginList available = new PluginList();
			try
			{
				Assembly asm = Assembly.LoadFrom(filename);
				available  = LoadAssembly(asm, PluginClassName,  AppName);
			}
			catch( Exception )
			{
			}
			return available;
										 	
		}
		public static PluginList LoadAssembly(AssemblyName fileRef,AppDomain ToDomain, string PluginClassName, string AppName)
		{
			PluginList available = new PluginList();
			Assembly assembly=null;
			try
			{				
				if (ToDomain==null)
					assembly = AppDomain.CurrentDomain.Load( fileRef );
				else
					assembly = ToDomain.Load( fileRef );					
				available  = LoadAssembly(assembly, PluginClassName, AppName);
			}
			catch( Exception exc )
			{
				MessageBox.Show("Error loading assembly from file\n" + fileRef.CodeBase + ":\n" + exc.Message,"Far.Net",
					MessageBoxButtons.OK,
					MessageBoxIcon.Error,
					MessageBoxDefaultButton.Button1,
					MessageBoxOptions.ServiceNotification );
			}
			return available;
										 	
		}
		/// <summary>
		/// Each type is handed to AddAllFromType with the plugin class and host names. GetTypes
		/// throws if any type fails to load, and the callers catch that.
		/// </summary>
		public static PluginList LoadAssembly(Assembly assembly, string PluginClassName, string AppName)
		{
			PluginList available = new PluginList();
			Type[] types = assembly.GetTypes();
			foreach( Type type in types )
				available.AddAllFromType(type,PluginClassName,AppName);
			return available;
		}

		/// <summary>
		/// A null assembly or any exception gives an empty list; exceptions are also shown in a
		/// message box.
		/// </summary>
		public static PluginList CompileAndLoadAssembly(
			string filename,string[] ReferencedAssemblies, string PluginClassName, string AppName)
		{
			PluginList available = new PluginList();
			try
			{
				Assembly tempAssembly=GetAssembly(filename,ReferencedAssemblies);
				if(tempAssembly!=null)
					available = LoadAssembly(tempAssembly,PluginClassName, AppName);
			}
			catch (Exception ee)
			{
				MessageBox.Show(ee.Message);
			}
			return available;
		}


#endregion

#region Private методы
		private const string m_PlugFileNameExtensions = "*.vb;*.js";
		/// <summary>
		/// Inserted into the name of each DLL compiled from a script. LoadUserAssemblies skips
		/// paths that contain it, so compiled output is not taken again as a plugin DLL.
		/// </summary>
		private const string m_GenericDllPrefix = "®!you can remove this file!™";
		/// <summary>
		/// One pair per domain: loaderSponsor serves remote Loader leases, and listSponsor serves
		/// each PluginList built by LoadUserAssemblies.
		/// </summary>
		static private System.Runtime.Remoting.Lifetime.ClientSponsor loaderSponsor;
		static private System.Runtime.Remoting.Lifetime.ClientSponsor listSponsor;



		/// <summary>
		/// FileInfo.Extension includes the dot, and the switch is case-sensitive: "tool.vb"
		/// compiles as VB.NET, while "tool.VB" or any other extension gives null.
		/// </summary>
		private static Assembly GetAssembly(string filename,string[] ReferencedAssemblies)
		{
			FileInfo info = new FileInfo(filename);
			switch(info.Extension)
			{
				case ".vb":
				{
					return CompileVBNET(filename, ReferencedAssemblies);
				}
				case ".js":
				{
					return CompileJSNET(filename, ReferencedAssemblies);
				}
				default: return null;
			}
		}





		/// <summary>
		/// Compiles to a DLL beside the script, named from the script path plus the marker and
		/// ".dll". On failure it appends a report to the script path plus ".log", shows a message
		/// box and returns null.
		/// </summary>
		private static Assembly CompileJSNET(string filename, string[] ReferencedAssemblies)
		{
			Microsoft.JScript.JScriptCodeProvider jp = new Microsoft.JScript.JScriptCodeProvider();
			ICodeCompiler compiler = jp.CreateCompiler();


			// Configure parameters
			CompilerParameters cp = new CompilerParameters();
			cp.GenerateExecutable = false;
			cp.GenerateInMemory = false;


			cp.OutputAssembly = filename + m_GenericDllPrefix;
			cp.OutputAssembly += ".dll";

			FileInfo fi=new FileInfo(cp.OutputAssembly);
			if (fi.Exists)
				fi.Delete();


			cp.ReferencedAssemblies.AddRange(ReferencedAssemblies);


			// Invoke compilation
			CompilerResults cr=null;
			bool compileError = false;
			try
			{
				cr = compiler.CompileAssemblyFromFile(cp,filename);

				compileError  = cr.Errors.HasErrors;
				// GetTypes forces every type to load, so a broken assembly is caught here as a
				// compile failure.
				cr.CompiledAssembly.GetTypes();
			}
			catch (Exception e)
			{
				compileError = true;
				MessageBox.Show(e.Message,"JS compiling-"+e.GetType().Name);
			}

 			// * If any compilation error occurs, the method will return a null.
			Assembly createdAssembly = null;
			if (compileError)
			{
				// * Create a log file with the compilation error.
				string LogFileName=filename+".log";
				// Opened for appending, so each failed compile adds a dated block of output,
				// errors and a 33-dash rule to the same log.
				StreamWriter log = new StreamWriter(LogFileName,true,Encoding.Unicode);
				log.WriteLine("Compiled at {0}",DateTime.Now);
				// cr is null when the compiler itself threw.
				for (int i = 0; cr != null && i < cr.Output.Count; i++)
					log.WriteLine(cr.Output[i]);
				log.WriteLine("Errors:");
				for (int i = 0; cr != null && i < cr.Errors.Count; i++)
					log.WriteLine(cr.Errors[i].ToString());
				log.WriteLine(new string('-',33));
				log.WriteLine();
				log.Flush();
				log.Close();

				// * Show to the user the compilation error message.
				System.Windows.Forms.MessageBox.Show(
					"Compilation error(s) in file\n" + filename + "\nLook to logfile\n"+LogFileName,
					"Office Plugins",
					System.Windows.Forms.MessageBoxButtons.OK,
					System.Windows.Forms.MessageBoxIcon.Error,
					System.Windows.Forms.MessageBoxDefaultButton.Button1,
					System.Windows.Forms.MessageBoxOptions.ServiceNotification );
				return null;
			}
			else
			{
				if (!compileError)
				{
					// * Compilation succeed. use the compiled assembly.
					
					cr.TempFiles.KeepFiles=false;
					createdAssembly = cr.CompiledAssembly;
				}
				else
				{
					// * Compilation failed. use the cached assembly.
					AssemblyName createdAsmName = new AssemblyName();
					createdAsmName.CodeBase =  cp.OutputAssembly;
					fi=new FileInfo(createdAsmName.CodeBase);
					if (fi.Exists)
					{
						try
						{
							createdAssembly = AppDomain.CurrentDomain.Load( createdAsmName );
						}
						catch ( Exception  e)
						{
							MessageBox.Show(e.Message+"\n"+e.StackTrace,"JS compiling+");
						}
					}
					else
					{
						MessageBox.Show(createdAsmName.CodeBase+" not found :(","JS compiling");
					}
				}
				// The generated DLL is deleted once the assembly has been loaded; a file the load
				// keeps locked stays.
				FileInfo fi2 = new FileInfo(fi.FullName);
				if (fi2.Exists)
					try { fi2.Delete(); }
					catch (IOException) { }
				return createdAssembly;
			}
		}

		/// <summary>
		/// Follows the same flow as CompileJSNET, with optimization on and the same log and message
		/// box on failure.
		/// </summary>
		private static Assembly CompileVBNET(string filename, string[] ReferencedAssemblies)
		{
			Microsoft.VisualBasic.VBCodeProvider vp = new Microsoft.VisualBasic.VBCodeProvider();
			ICodeCompiler compiler = vp.CreateCompiler();
		

			// Configure parameters
			CompilerParameters cp = new CompilerParameters();
			cp.GenerateExecutable = false;
			// The assembly is built in memory: a successful compile that leaves no output file on
			// disk gives the compiled assembly itself.
			cp.GenerateInMemory = true;


			 
			cp.OutputAssembly = filename + m_GenericDllPrefix;
			cp.OutputAssembly += ".dll";

			FileInfo fi=new FileInfo(cp.OutputAssembly);
			if (fi.Exists)
				fi.Delete(); 
			cp.ReferencedAssemblies.AddRange(ReferencedAssemblies);

			cp.CompilerOptions = "/optimize+";


			// Invoke compilation
			CompilerResults cr=null;
			bool compileError = false;
			try
			{
				cr = compiler.CompileAssemblyFromFile(cp,filename);
				compileError  = cr.Errors.HasErrors;
			}
			catch 
			{
				compileError = true;
			}

			 
			if (compileError)
			{
				// Entered both on reported errors and on an exception; in the exception case cr
				// is null, and that is logged as a failure too.
				if (cr != null) cr.TempFiles.KeepFiles=false;
				if (cr == null || cr.Errors.Count > 0 || cr.Errors.HasErrors)// compilation error
				{
					// * Create a log file with the compilation error.
					string LogFileName=filename+".log";
					StreamWriter log = new StreamWriter(LogFileName,true,Encoding.Unicode);
					log.WriteLine("Compiled at {0}",DateTime.Now);
					for (int i = 0; cr != null && i < cr.Output.Count; i++)
						log.WriteLine(cr.Output[i]);
					log.WriteLine("Errors:");
					for (int i = 0; cr != null && i < cr.Errors.Count; i++)
						log.WriteLine(cr.Errors[i].ToString());
					log.WriteLine(new string('-',33));
					log.WriteLine();
					log.Flush();
					log.Close();

					// * Show to the user the compilation error message.
					System.Windows.Forms.MessageBox.Show(
						"Compilation error(s) in file\n" + filename + "\nLook to logfile\n"+LogFileName,
						"Office Plugins",
						System.Windows.Forms.MessageBoxButtons.OK,
						System.Windows.Forms.MessageBoxIcon.Error,
						System.Windows.Forms.MessageBoxDefaultButton.Button1,
						System.Windows.Forms.MessageBoxOptions.ServiceNotification );

					return null;
				}
				else
					return cr.CompiledAssembly;
				// * If any compilation error occurs, the method will return a null.

			}
			else
			{
				Assembly createdAssembly = null;
				// * Compilation succeed. use the compiled assembly.
					AssemblyName createdAsmName = new AssemblyName();
					createdAsmName.CodeBase =  cp.OutputAssembly;
					fi=new FileInfo(createdAsmName.CodeBase);
					// A DLL found at the output path is loaded by CodeBase and then deleted; if
					// the load fails, createdAssembly stays null.
					if (fi.Exists)
					{
						try
						{
							createdAssembly = AppDomain.CurrentDomain.Load( createdAsmName );
							fi.Delete();
						}
						catch
						{
						}
					}
					else
						createdAssembly = cr.CompiledAssembly;
					return createdAssembly;
			}
		}

		/// <summary>
		/// Use to release the appDomain (calls to Unload() in the loader)
		/// </summary>
		///<param name="appDomain"></param>
		public static void Unload(AppDomain appDomain)
		{
			// Any exception from unloading is swallowed, so callers get no sign of failure.
			try
			{
				AppDomain.Unload( appDomain );
			}
			catch
			{
			}
		}

#endregion

#region Run methods in the second AppDomain
		/// <summary>
		/// A public instance method, so calling it through the remote proxy runs the scan inside
		/// the loader's domain.
		/// </summary>
		public PluginList RemoteLoadUserAssemblies(string pluginAssemblyDirectory,string[] BaseModules,
			AppDomain ToDomain, bool DeepLoad, string PluginClassName, string AppName)
		{
			return LoadUserAssemblies(pluginAssemblyDirectory,BaseModules,ToDomain,DeepLoad,PluginClassName,AppName);
		}
#endregion

#region Run methods in the current AppDomain

		/// <summary>
		/// Returns StartDir first, with each folder followed by its subtree; a folder whose name
		/// starts with '.' is skipped with everything below it. For a\b, a\.git and a\c this gives
		/// a, a\b, a\c.
		/// </summary>
		static String[] GetAllDirs(string StartDir)
		{
			ArrayList dirs = new ArrayList();
			dirs.Add(StartDir);
			DirectoryInfo dirInfo=new DirectoryInfo(StartDir);
			foreach (DirectoryInfo subDir in dirInfo.GetDirectories())
			{
				if(subDir.Name.IndexOf(".")==0)//начинаются с точки
				{
					continue;
				}
				
				dirs.AddRange(GetAllDirs(subDir.FullName));
			}

			return (string[])dirs.ToArray(typeof(System.String));

		}

		/// <summary>
		/// Each plugin instance is cast to OfficePlugin to record its directory. A plugin whose
		/// instance is not an OfficePlugin therefore ends the scan with an exception, which
		/// GetPlugsLoader turns into an empty list.
		/// </summary>
		private static PluginList LoadUserAssemblies(string pluginAssemblyDirectory,string[] BaseModules,
			AppDomain ToDomain, bool DeepLoad, string PluginClassName, string AppName)
		{
			PluginList available = new PluginList();
			try
			{
				// Any failure to get or register the list's lease is ignored.
				ILease lease = (ILease)available.GetLifetimeService();
				lease.Register(listSponsor); 
				listSponsor.Register(available);

			} 
			catch
			{
			}
			
			string[] dirs;
			if (!DeepLoad)
				dirs=new string[1]{
									pluginAssemblyDirectory};
			else
				dirs=GetAllDirs(pluginAssemblyDirectory);



			DirectoryInfo dirInfo=new DirectoryInfo(pluginAssemblyDirectory);
			foreach (string dir in dirs)
			{
				dirInfo=new DirectoryInfo(dir);

				if(!dirInfo.Exists)
				{
					continue;
				}

				foreach(FileInfo fileInfo in dirInfo.GetFiles("*.dll"))
				{
					// Здесь проверяется не является ли ф-л сгенерированной *.dll??

					if( fileInfo.FullName.ToLower().IndexOf(m_GenericDllPrefix)!=-1)
					{
						continue;
					}

					AssemblyName asmFileRef = new AssemblyName();
					asmFileRef.CodeBase = fileInfo.FullName;


					// Each plugin is stamped with dir, the directory actually scanned rather than
					// the root, before merging.
					PluginList aTypes=LoadAssembly(asmFileRef, ToDomain, PluginClassName, AppName);
					IEnumerator e=aTypes.GetEnumerator();
					while (e.MoveNext())
						((OfficePlugin)((Plugin)e.Current).Instance).LoadedFromDirectory=dir;
					available.Merge(aTypes);
				}  

					// Scripts are compiled after the DLLs of the same directory, with BaseModules
					// as their referenced assemblies.
					foreach (string _filter in m_PlugFileNameExtensions.Split(';'))
					{
						foreach (FileInfo fileInfo in dirInfo.GetFiles(_filter.Trim()))
						{
							string filename=fileInfo.FullName;
							PluginList aTypes = CompileAndLoadAssembly(filename, BaseModules,PluginClassName,AppName);
							IEnumerator e=aTypes.GetEnumerator();
							while (e.MoveNext())
								((OfficePlugin)((Plugin)e.Current).Instance).LoadedFromDirectory=dir;
							available.Merge(aTypes);
						}
					}
				}
		return available;
	}
#endregion

#region Some debug code
		/// <summary>
		/// Matches the EventHandler signature of AppDomain.DomainUnload and only shows a message
		/// box.
		/// </summary>
		private static void appDomain_DomainUnload(object sender, EventArgs e)
		{
			MessageBox.Show("Unload!!!!");
		}
#endregion
	}
}
