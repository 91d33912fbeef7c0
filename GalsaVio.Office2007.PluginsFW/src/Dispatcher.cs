using System;
using System.Windows.Forms;
using Microsoft.Office.Core;
using System.IO;
using System.Reflection;
using System.Collections.Generic;
using System.Collections;
using System.Runtime.Remoting.Lifetime;
using System.Runtime.Remoting;

using GalsaVio.Globalization;

namespace GalsaVio.Office2007.PluginsFW
{
	public partial class Dispatcher : MarshalByRefObject
	{
		private const string pluginsBarName = "GalsaVio_Plugins_2007";
		private const string pluginsButtonName = "Plugin&s2007";
		private const string pluginsMenuTag = "!Place for plugins 2k7 buttons!";
		private const string configureButtonTag = "!Configure plugins 2k7 button!";
		private const string pluginsMenuCaption = "GalsaVio Plugins for Office";

		private string appName;

		private CommandBarControl pluginsMenu;
		private List<IOfficePlugin> availablePlugins;

		// Am I running?
		private bool imrunning;

		private Globalizer localStrings;

		private object appObject;
		private CommandBars appCommandBars;

		private CommandBar pluginsBar;

		private CommandBar stdBar;
		private CommandBarButton configureButton;

		private string appVersion;
		private object omissing = Missing.Value;
		private List<string> RunInApps = null;

		private string assemblyDirectory;
		private string pluginAssemblyDirectory;
		private string pluginSubdir = "Plugins";
		private bool deepLoad = true;
		private bool loadLocally = true;
		private string plugFileNameExtensions = "*.vb;*.js";
		private string genericDllPrefix = "®!you can remove this file!™";
		private string[] baseTypes = new string[] { "OfficePlugin", "WordPlugin" };

		private bool configChanged = false;
		private PlugDispConfig cfg = null;
		private MySponsor plugSponsor = new MySponsor();
		private AppDomain pluginsDomain = null;
		private PlugsPlace deployPluginsIn = PlugsPlace.Button;

		public Dispatcher(Object App, CommandBars applicationCommandBars, CommandBar StdBar)
		{
			appObject = App;
			pluginsBar = StdBar;

			stdBar = StdBar;
			appCommandBars = applicationCommandBars;

			localStrings = Globalizer.GetInstance(System.Globalization.CultureInfo.CurrentCulture.LCID, MuiName(this.GetType()));

			cfg = new PlugDispConfig();

			RestoreSetupOfficePlugs();

			configChanged = false;

			if (RunInApps == null) return;

			cfg.LocalsFileName = MuiName(this.GetType());

			appName = appObject.GetType().InvokeMember("Name", BindingFlags.GetProperty, null, appObject, null).ToString();

			bool canRun = RunInApps.IndexOf("*") > -1 || Contains(appName, RunInApps);

			appVersion = appObject.GetType().InvokeMember("Version", BindingFlags.GetProperty, null, appObject, null).ToString();

			appVersion = MajorVer(appVersion).ToString();

			if (canRun && TestVersion(appVersion) && CreatePluginsMenuControl())
			{
				imrunning = true;
				LoadPlugins();

				if (this.Menu != null) InitAllPlugins(appObject, this.Menu);
			}
			else
			{
				RemoveMyButton();
				RemoveMyBar();
				RemoveMyMenu();
			}
		}

		private bool Contains(string str, List<string> list)
		{
			bool result = list.IndexOf(str) > -1;
			if (!result)
			{
				foreach (string s in list)
				{
					result |= s.IndexOf(str) > -1 || str.IndexOf(s) > -1;
					if (result) break;
				}
			}
			return result;
		}

		private void RemoveMyBar()
		{
			foreach (CommandBar bar in appCommandBars)
			{
				if (bar.Name == pluginsBarName)
				{
					bar.Delete();
				}
			}
		}

		private void RemoveMyMenu()
		{
			foreach (CommandBar bar in appCommandBars)
			{
				if (bar.Name.IndexOf("Menu Bar") != -1 || bar.Name.IndexOf("MenuBar") != -1)
				{
					foreach (CommandBarControl ctrl in bar.Controls)
					{
						if (ctrl.Tag.ToString() == pluginsMenuTag) ctrl.Delete(omissing);
					}
				}
			}
		}

		private void RemoveMyButton()
		{
			foreach (CommandBarControl ctrl in stdBar.Controls)
			{
				if (ctrl.Tag.ToString() == pluginsMenuTag) ctrl.Delete(omissing);
			}
		}

		/// <summary>
		/// Builds the plugins control where deployPluginsIn says: a popup on the standard bar
		/// (Button), on a bar of its own (Bar) or on the menu bar (Menu), with the Configure button
		/// in it. Returns whether the control stands.
		/// </summary>
		private bool CreatePluginsMenuControl()
		{
			CommandBar place = stdBar;
			string caption = pluginsButtonName;
			try
			{
				switch (deployPluginsIn)
				{
					case PlugsPlace.Bar:
						try
						{
							pluginsBar = appCommandBars[pluginsBarName];
						}
						catch
						{
							pluginsBar = appCommandBars.Add(pluginsBarName, MsoBarPosition.msoBarTop, omissing, true);
						}
						pluginsBar.Visible = true;
						place = pluginsBar;
						break;
					case PlugsPlace.Menu:
						place = appCommandBars.ActiveMenuBar;
						caption = pluginsMenuCaption;
						break;
				}
				pluginsMenu = GetControlByTag(place, pluginsMenuTag);
				if (pluginsMenu == null)
					pluginsMenu = place.Controls.Add(MsoControlType.msoControlPopup, omissing, omissing, omissing, true);
				pluginsMenu.Caption = caption;
				pluginsMenu.Tag = pluginsMenuTag;
				pluginsMenu.Visible = true;

				configureButton = (CommandBarButton)GetControlByTag(((CommandBarPopup)pluginsMenu).Controls, configureButtonTag);
				if (configureButton == null)
				{
					configureButton = (CommandBarButton)((CommandBarPopup)pluginsMenu).Controls.Add(MsoControlType.msoControlButton, omissing, omissing, omissing, true);
					configureButton.Click += new _CommandBarButtonEvents_ClickEventHandler(ConfigureButton_Click);
				}
				configureButton.Caption = "&Configure";
				configureButton.Tag = configureButtonTag;
			}
			catch (Exception ex)
			{
				MessageBox.Show(ex.Message, "Plugins control");
				pluginsMenu = null;
			}
			return pluginsMenu != null;
		}

		/// <summary>
		/// Plugins are released and their domain unloaded, settings reread, plugins loaded again,
		/// and only then is the old control replaced and the new plugins initialised with it.
		/// </summary>
		public void ReloadAssemblies()
		{
			InitAllPlugins(null, null);
			availablePlugins = null;
			GC.Collect();

			RestoreSetupOfficePlugs();
			cfg.LocalsFileName = MuiName(this.GetType());
			LoadPlugins();
			try
			{
				pluginsMenu.Delete(omissing);
			}
			catch
			{
			}
			if (CreatePluginsMenuControl()) InitAllPlugins(appObject, pluginsMenu);
		}

		public void InitAllPlugins(Object application, CommandBarControl menu)
		{
			AvailablePlugins.Sort(delegate(IOfficePlugin x, IOfficePlugin y)
			{
				return String.Compare(x.Name, y.Name);
			});

			foreach (IOfficePlugin plugin in AvailablePlugins)
			{
				InitPlugin(application, menu, plugin);
			}

			if (System.DBNull.Value == application || application == null) //closing
			{
				if (pluginsDomain != null && pluginsDomain != AppDomain.CurrentDomain)
				{
					try
					{
						AppDomain.Unload(pluginsDomain);
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message);
					}
					pluginsDomain = null;
				}
			}
		}

		private void InitPlugin(Object application, CommandBarControl menu, IOfficePlugin plugin)
		{
			OfficePlugin op;
			try
			{
				op = (OfficePlugin)plugin;
				ILease lease = (ILease) RemotingServices.GetLifetimeService(op);
				if (lease != null)
				{
					try
					{
					  lease.Register(this.plugSponsor);
					}
					catch
					{
					}
				}
                op.InitializePlugin(application, menu, delegate(string key)
                {
                    return localStrings[key];
                });

				//here we release created plugins, but they are private in their domanins, 
				//so when we close our domain then they unload with this domain
				// OUTLOOK as always makes here problems - it doesn't close domain, when closing app object, so I placed trigger below
				if (DBNull.Value == application || application == null)
				{
					op = null;
				}
			}
			catch (Exception ex)
			{
				if (System.DBNull.Value != application && application != null)
				{
					MessageBox.Show(ex.Message + "\n" + ex.StackTrace + "\n" + plugin.Name, "Init plugins");
				}
			}
		}

		private void LoadPlugins()
		{
			Microsoft.Office.Core.Assistant asst = null;
			Microsoft.Office.Core.Balloon balloon = null;

			bool assisVis = false;

			try
			{
				asst = (Microsoft.Office.Core.Assistant)appObject.GetType().InvokeMember("Assistant", BindingFlags.GetProperty, null, appObject, null);
			}
			catch { }

			if (asst != null)
			{
				assisVis = asst.Visible;
				asst.Visible = true;

				balloon = asst.NewBalloon;

				balloon.Heading = "Office2007 Plugins";
                balloon.Text = "Loading";
				balloon.Mode = Microsoft.Office.Core.MsoModeType.msoModeModeless;

				balloon.Show();
			}

			assemblyDirectory = new FileInfo(this.GetType().Module.FullyQualifiedName).DirectoryName;
#if !(useApplicationConfig)
			AppDomain.CurrentDomain.AppendPrivatePath(assemblyDirectory);
#endif

			pluginAssemblyDirectory = Path.Combine(new FileInfo(this.GetType().Module.FullyQualifiedName).DirectoryName, pluginSubdir);

			ArrayList baseModules = new ArrayList();

			baseModules.Add("System.dll");

			for (int i = 0; i < baseTypes.Length; i++)
			{
				string moduleName;
				try
				{
					moduleName = GetModuleName(baseTypes[i], assemblyDirectory);
				}

				catch (Exception ex)
				{
					MessageBox.Show(ex.Message, "Type '" + baseTypes[i] + "'");
					continue;
				}
				baseModules.Add(moduleName);
			}

			DL loaded = Loader.PlugsLoader(
				cfg.PathWithPlugins,
				(string[])baseModules.ToArray(typeof(string)),
				assemblyDirectory,
				loadLocally,
				deepLoad,
				typeof(OfficePlugin).FullName,
				this.Name,
				plugFileNameExtensions,
				genericDllPrefix);

			availablePlugins = loaded.AvailablePlugins;
			pluginsDomain = loaded.Domain;

			if (balloon != null)
			{
				balloon.Close();
				asst.Visible = assisVis;
			}

			if (new FileInfo(Path.Combine(pluginAssemblyDirectory, "debug.flg")).Exists)
			{
				int cnt = -1;
				try
				{
					cnt = pluginsDomain.GetAssemblies().Length;
				}
				catch (Exception) { }

				MessageBox.Show(string.Format("Loaded {0} .net-plugin(s) [{1}]", availablePlugins.Count, cnt), "Office Plugins");
			}

			GC.Collect();
		}

		public void SaveSetupOfficePlugs()
		{
			string filename = CfgName(this.GetType());

			cfg.SaveTo(filename);
		}

		private void RestoreSetupOfficePlugs()
		{
			string filename = CfgName(GetType());
			object obj = cfg.RestoreFrom(filename);
			if (obj != null)
			{
				cfg = (PlugDispConfig)obj;
			}
			else
			{
				MessageBox.Show("Default values of dispatcher uses", "Restoring configuration failed");
				cfg.PathWithPlugins = new string[] { pluginSubdir };
				cfg.BaseTypes = baseTypes;
				cfg.SrcExtensions = plugFileNameExtensions.Split(";".ToCharArray());
				cfg.GenericDllPrefix = genericDllPrefix;
				cfg.LoadDeep = deepLoad;
				cfg.LoadLocally = loadLocally;
				cfg.DeployPluginsIn = deployPluginsIn;
				cfg.RunInApps = new string[] { "*" };
				configChanged = true;
			}

			if (cfg.PathWithPlugins != null && cfg.PathWithPlugins[0] != "") pluginSubdir = cfg.PathWithPlugins[0];
			if (cfg.BaseTypes != null) baseTypes = cfg.BaseTypes;
			if (cfg.SrcExtensions != null) plugFileNameExtensions = string.Join(";", cfg.SrcExtensions);
			genericDllPrefix = cfg.GenericDllPrefix;
			deepLoad = cfg.LoadDeep;
			loadLocally = cfg.LoadLocally;
			deployPluginsIn = cfg.DeployPluginsIn;
			if (cfg.RunInApps == null)
			{
				cfg.RunInApps = new string[] { "*" };
				configChanged = true;
			}
			RunInApps = new List<string>(cfg.RunInApps);

			if (configChanged)
			{
				SaveSetupOfficePlugs();
				configChanged = false;
			}
		}

		public Object App
		{
			get
			{
				return appObject;
			}
			set
			{
				if (value == null || System.DBNull.Value == value)
				{
					appObject = value;

					InitAllPlugins(null, null);

					if (configChanged) SaveSetupOfficePlugs();

					RemoveMyBar();
					RemoveMyButton();
					RemoveMyMenu();

					GC.Collect();
				}
				else
				{
				}
			}
		}

		public string Name
		{
			get
			{
				return appName;
			}
		}

		public CommandBarControl Menu
		{
			get
			{
				return pluginsMenu;
			}
		}

		public List<IOfficePlugin> AvailablePlugins
		{
			get
			{
				return availablePlugins;
			}
		}

		public bool IamRunning
		{
			get
			{
				return imrunning;
			}
		}

		public static string CfgName(Type type)
		{
			string filename = type.Module.FullyQualifiedName;
			return filename.Replace(new FileInfo(filename).Extension, ".config");
		}

		public static string MuiName(Type type)
		{
			string filename = type.Module.FullyQualifiedName;
			return filename.Replace(new FileInfo(filename).Extension, ".mui");
		}

		private static bool TestVersion(string Version)
		{
			return (MajorVer(Version) == 12);
		}

		private static int MajorVer(string oVersion)
		{
			string str = null;
			if (!string.IsNullOrEmpty(oVersion))
			{
				if (oVersion.IndexOf(".") > -1) str = oVersion.Substring(0, oVersion.IndexOf("."));
				else str = oVersion;
			}
			else return Int32.MinValue;

			try
			{
				return Convert.ToInt32(str);
			}
			catch { return Int32.MinValue; }
		}

		public static CommandBarControl GetControlByTag(CommandBar Bar, string TagString)
		{
			foreach (CommandBarControl ctrl in Bar.Controls)
			{
				if (ctrl.Tag == TagString) return ctrl;
			}
			return null;
		}

		public static CommandBarControl GetControlByTag(CommandBarControls Ctrls, string TagString)
		{
			foreach (CommandBarControl ctrl in Ctrls)
			{
				if (ctrl.Tag == TagString) return ctrl;
			}
			return null;
		}

		public static string GetFirstString(string[] strings, string str)
		{
			foreach (string s in strings)
			{
				if (s.IndexOf(str) != -1) return s;
			}
			return String.Empty;
		}

		private static string GetModuleName(string TypeName, string path)
		{
			string result = "";

			DirectoryInfo PluginDir = new DirectoryInfo(path);

			if (!PluginDir.Exists) return result;

			foreach (FileInfo file in PluginDir.GetFiles("*.dll"))
			{
				AssemblyName aName = new AssemblyName();
				aName.CodeBase = file.FullName;

				Assembly assembly = null;

				try
				{
					assembly = AppDomain.CurrentDomain.Load(aName);
				}
				catch
				{
				}

				if (assembly != null)
				{
					foreach (Type type in assembly.GetTypes())
					{
						if (type.Name == TypeName)
						{
							assembly = null;
							return file.FullName;
						}
					}
				}
			}
			return result;
		}

		private void ConfigureButton_Click(CommandBarButton Ctrl, ref bool CancelDefault)
		{
			if (CancelDefault)
			{
				return;
			}
			ConfigFrm cform = null;

			try
			{
				cform = new ConfigFrm(Name, localStrings, configureButton.Caption);
				cform.Config = cfg;

				configChanged = false;
				cform.ClearPluginList();

				string pluginName;
				OfficePlugin plugin = null;

				foreach (IOfficePlugin p in availablePlugins)
				{
					pluginName = "";
					plugin = null;
					try
					{
						plugin = (OfficePlugin)p;
						pluginName = plugin.Name;
						cform.AddPluginConfig(pluginName, plugin.Config);
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.ToString(), "Config " + pluginName);
					}
				}

				cform.Text = configureButton.Caption.Replace("&", "");
				try
				{
					cform.AboutTextLabel = pluginsMenu.Caption;
				}
				catch
				{
					cform.AboutTextLabel = pluginsMenuCaption;
				}

				DialogResult dr = cform.ShowDialog();

				cform.Close();

				string[] runApps = cfg.RunInApps;
				CancelDefault = true;
				switch (dr)
				{
					case DialogResult.OK:
						if (cform.ValuesChanged)
						{
							cfg.PathWithPlugins = ((PlugDispConfig)cform.Config).PathWithPlugins;
							configChanged = true;

							cfg.RunInApps = runApps;
							SaveSetupOfficePlugs();

							foreach (string key in cform.PluginConfigs.Keys)
							{
								foreach (IOfficePlugin plug in availablePlugins)
								{
									if (plug.Name == key)
									{
										((OfficePlugin)plug).Config = cform.PluginConfigs[key];
										break;
									}
								}
							}
						}
						break;
					case DialogResult.Retry:
						if (cform.ValuesChanged)
						{
							cfg.PathWithPlugins = ((PlugDispConfig)cform.Config).PathWithPlugins;
							configChanged = true;

							cfg.RunInApps = runApps;
							SaveSetupOfficePlugs();
						}
						ReloadAssemblies();
						configChanged = false;
						break;
					case DialogResult.Cancel:
						configChanged = false;
						break;
				}
			}
			catch (Exception ex)
			{
				MessageBox.Show(ex.Message + "\n" + ex.StackTrace, "Error");
			}
			if (cform != null) cform.Dispose();
			cform = null;
		}
	}
}
