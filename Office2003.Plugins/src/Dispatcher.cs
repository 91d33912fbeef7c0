using System;
using Excel=Microsoft.Office.Interop.Excel;
using Outlook=Microsoft.Office.Interop.Outlook;
using Word=Microsoft.Office.Interop.Word;

using Microsoft.Office.Core;
using Microsoft.Vbe.Interop;
using System.Reflection;
using System.Collections;
using System.Windows.Forms;
using System.IO;

using Office = Microsoft.Office.Core;
using System.Runtime.Remoting.Lifetime;
using System.Runtime.Remoting;

namespace GalsaVio.Office2003
{
	/// <summary>
	/// Office 2003 Dispatcher class
	/// </summary>
	public partial class Dispatcher  : MarshalByRefObject  
	{
		private const string LocalMenuTitle = ".Net Plugin(s)";

		/// <summary>
		/// Name of the CommandBar which is used to deploy plugins in MS Office apps.
		/// </summary>
		private const string PluginsBarName = "GalsaVio_Plugins";

		/// <summary>
		/// CommandBarButton caption
		/// </summary>
		private const string PluginsButtonName = "Plugin&s";

		/// <summary>
		/// This tag marks the plugins control in the menu bars and in the standard bar
		/// </summary>
		private const string pluginsMenuTag = "!Place for plugins buttons!";

		/// <summary>
		/// Reload config button tag
		/// </summary>
		private const string reloadButtonTag = "!Reload plugins button!";

		/// <summary>
		/// Configure plugins button tag
		/// </summary>
		private const string configureButtonTag = "!Configure plugins button!";

		/// <summary>
		/// Application object. Needed for call plugins
		/// </summary>
		private object applicationObject;

		private CommandBars applicationCommandBars;

		private CommandBar pluginsBar = null;

		/// <summary>
		/// Standard command bar of the host application
		/// </summary>
		private CommandBar StdBar = null;

		/// <summary>
		/// Button for deploing our commands
		/// </summary>
		private Office.CommandBarControl pluginsMenu;

		private Office.CommandBarButton ConfigureButton;
		
		/// <summary>
		/// Name of the host application
		/// </summary>
		private object oName;

		/// <summary>
		/// Container of the list of avaliable plugins
		/// </summary>
		private PluginList availablePlugins;

		/// <summary>
		/// Directory of the dispatcher assembly
		/// </summary>
		private string AssemblyDirectory;

		/// <summary>
		/// Generally the dispatcher shouldn't be in the other dir as its plugins
		/// </summary>
		private string pluginAssemblyDirectory;

		/// <summary>
		/// Used to set up the ILease object associated with the plugin
		/// </summary>
		private MySponsor plugSponsor = new MySponsor();
      
		/// <summary>
		/// Office plugins always can be searched in this subdir of dispatcher assembly directory
		/// </summary>
		private string m_PluginSubdir = "Plugins";

		/// <summary>
		/// Need we recursively search 
		/// </summary>
		private bool m_DeepLoad = true;

		/// <summary>
		/// Need we copy plugins in local app directory before loading them
		/// </summary>
		private bool m_LoadLocally = true;
      
		private string m_PlugFileNameExtensions = "*.vb;*.js";

		private string m_GenericDllPrefix = "®!you can remove this file!™";

		/// <summary>
		/// List of assemblies with basetype that is used for filling our AvailablePlugins ArrayList. 
		/// </summary>
		private string[] m_BaseTypes = new string[] { "OfficePlugin" , "office", "Microsoft.Office.Core"  };

		/// <summary>
		/// To prevent OLD loading =)
		/// </summary>
		private bool LoadedYet = false;

		/// <summary>
		/// The setup has been changed and needs to be saved
		/// </summary>
		private bool ConfigChanged = false;

		private PlugDispConfig cfg = null;

		private string m_PluginClassName = "GalsaVio.Office2003.OfficePlugin";
      
		private AppDomain PluginsDomain = null;

		private Loader oLoader;

		private PlugsPlace DeployPlugins = PlugsPlace.Button;

        #region Misc variables

        private object omissing = Missing.Value;
		/// <summary>
		/// 
		/// </summary>
		/// <param name="App"></param>
		/// <param name="applicationCommandBars"></param>
		/// <param name="StdBar"></param>
		public Dispatcher(object App, CommandBars applicationCommandBars, CommandBar StdBar)
		{

			this.applicationObject = App;

			this.pluginsBar = StdBar;
			// The same bar is kept twice: pluginsBar may be replaced when the menu control is
			// built, while StdBar stays the host's standard bar so RemoveMyButton can later find
			// and delete the tagged button.
			this.StdBar = StdBar;
			this.applicationCommandBars = applicationCommandBars;
			this.cfg = new PlugDispConfig();
			// Settings must be restored before the host name is read and plugins are loaded,
			// because loadPlugs uses m_PluginSubdir, m_BaseTypes and the load flags taken from the
			// config.
			RestoreSetupOfficePlugs();
			// Restoring may set ConfigChanged and save defaults; clearing it here means a later
			// shutdown saves only changes made after construction.
			this.ConfigChanged = false;
			// The application object is late bound because it may be Excel, Word or Outlook; its
			// Name is later passed to the loader to identify the host.
			this.oName = applicationObject.GetType().InvokeMember(
				"Name", 
				BindingFlags.GetProperty, 
				null, 
				applicationObject, 
				null );

			// Plugins are loaded only when the menu control exists, since every plugin is
			// initialised with that control as its menu entry.
			if (CreatePluginsMenuControl())
			{
				loadPlugs();

				InitAllPlugins(this.applicationObject,  this.Menu);

				if (availablePlugins.LastError != null)
				{
					MessageBox.Show(this.availablePlugins.LastError.Message, "Init plugins");
				}
			}
		}
        
		private CommandBarControl GetControlByTag(CommandBar Bar, string TagString)
		{
			foreach(CommandBarControl Ctrl in Bar.Controls)
			{
				if (Ctrl.Tag == TagString)
				{
					return Ctrl;
				}
			}
			return null;
		}
		
		private CommandBarControl GetControlByTag(CommandBarControls Ctrls, string TagString)
		{

			foreach(CommandBarControl Ctrl in Ctrls)
			{
				if (Ctrl.Tag == TagString)
				{
					return Ctrl;
				}
			}
			return null;
		}

		private void RemoveMyBar()
		{
			foreach(CommandBar Bar in applicationCommandBars)
			{
				if (Bar.Name == PluginsBarName)
				{
					Bar.Delete();
				}
			}
		}
		

		private void RemoveMyMenu()
		{
			foreach(CommandBar Bar in applicationCommandBars)
			{
				// Menu bars are matched by name substring, so both "Menu Bar" and "MenuBar"
				// spellings across hosts are covered.
				if ( (Bar.Name.IndexOf("Menu Bar") != -1) || (Bar.Name.IndexOf("MenuBar") != -1) )
				{
					foreach(CommandBarControl Ctrl in Bar.Controls)
					{
						if (Ctrl.Tag.ToString() == pluginsMenuTag)
						{
							Ctrl.Delete(omissing);
						}
					}
				}
			}
		}

		private void RemoveMyButton()
		{
			foreach(CommandBarControl Ctrl in StdBar.Controls)
			{
				if (Ctrl.Tag.ToString() == pluginsMenuTag)
				{
					Ctrl.Delete(omissing);
				}
			}
		}

		/// <summary>
		/// Builds the plugins control where DeployPlugins says: a popup on the standard bar
		/// (Button), on a bar of its own (Bar) or on the menu bar (Menu), with the Configure button
		/// in it. Returns whether the control stands.
		/// </summary>
		private bool CreatePluginsMenuControl()
		{
			CommandBar place = StdBar;
			string caption = PluginsButtonName;
			try
			{
				switch (DeployPlugins)
				{
					case PlugsPlace.Bar:
						try
						{
							pluginsBar = applicationCommandBars[PluginsBarName];
						}
						catch
						{
							pluginsBar = applicationCommandBars.Add(PluginsBarName, MsoBarPosition.msoBarTop, omissing, true);
						}
						pluginsBar.Visible = true;
						place = pluginsBar;
						break;
					case PlugsPlace.Menu:
						place = applicationCommandBars.ActiveMenuBar;
						caption = LocalMenuTitle;
						break;
				}
				pluginsMenu = GetControlByTag(place, pluginsMenuTag);
				if (pluginsMenu == null)
				{
					pluginsMenu = place.Controls.Add(MsoControlType.msoControlPopup, omissing, omissing, omissing, true);
				}
				pluginsMenu.Caption = caption;
				pluginsMenu.Tag = pluginsMenuTag;
				pluginsMenu.Visible = true;

				ConfigureButton = (CommandBarButton)GetControlByTag(((CommandBarPopup)pluginsMenu).Controls, configureButtonTag);
				if (ConfigureButton == null)
				{
					ConfigureButton = (CommandBarButton)((CommandBarPopup)pluginsMenu).Controls.Add(MsoControlType.msoControlButton, omissing, omissing, omissing, true);
					ConfigureButton.Click += new _CommandBarButtonEvents_ClickEventHandler(ConfigureButton_Click);
				}
				ConfigureButton.Caption = "&Configure";
				ConfigureButton.Tag = configureButtonTag;
			}
			catch (Exception ex)
			{
				MessageBox.Show(ex.Message, "Plugins control");
				pluginsMenu = null;
			}
			return pluginsMenu != null;
		}

		public object App
		{
			set
			{
				// Only a null or DBNull assignment acts: it is the shutdown signal. Plugins are
				// told to release the host first, pending settings are saved, then the bar, button
				// and menu entries tagged by this dispatcher are removed.
				if ( (value == null)  || (value == System.DBNull.Value) )
				{
					applicationObject = value;
					// Passing null makes InitAllPlugins also unload the plugin domain after each
					// plugin has been notified.
					InitAllPlugins(null, null);
					if (ConfigChanged)
					{
						SaveSetupOfficePlugs();
					}

					RemoveMyBar();
					RemoveMyButton();
					RemoveMyMenu();
					GC.Collect();
				}
			}
			get
			{
				return applicationObject;
			}
		}

		public Office.CommandBarControl Menu
		{
			get
			{
				return pluginsMenu;
			}
		}

		public string Name
		{
			get
			{
				return this.oName.ToString();
			}
		}

		/// <summary>
		/// Hands every loaded plugin the host and menu entry. A null or DBNull host means shutdown:
		/// plugin errors are then not shown, and afterwards the separate plugin domain is unloaded,
		/// but never the current domain.
		/// </summary>
		public void InitAllPlugins(object p_App, Office.CommandBarControl p_Menu)
		{
			try
			{
				// Registering a sponsor on the leases keeps the remoted plugin list alive across
				// domains; failures are ignored because the list may not be a remoted object.
				ILease lease = (ILease)RemotingServices.GetLifetimeService(availablePlugins);
				lease.Register(plugSponsor);
				PluginsDomain.InitializeLifetimeService();
			}
			catch {}

			// With no plugins control the plugins were never loaded, so there is no list.
			IEnumerator myEnumerator = availablePlugins == null ? null : availablePlugins.GetEnumerator();
			while (myEnumerator != null && myEnumerator.MoveNext())
			{
				OfficePlugin iPlugin;
				Plugin p = null;
				try
				{
					p = (Plugin)myEnumerator.Current;
					iPlugin = (OfficePlugin)p.Instance;
					// Each plugin instance lives in the plugin domain, so its lease is sponsored
					// too; MySponsor renews it for five minutes at a time.
					ILease lease = (ILease)RemotingServices.GetLifetimeService(iPlugin);
					try
					{
						lease.Register(plugSponsor);
					}
					catch {}
					iPlugin.InitializePlugin(p_App, p_Menu);

					if ( (p_App == System.DBNull.Value) || (p_App == null) )
						iPlugin  = null;
				}				
				catch (Exception ex)
				{
					if ( (p_App != System.DBNull.Value) && (p_App != null) )
					{
						// p is named here, so an exception thrown before p is assigned would
						// itself fail on p.Name.
						MessageBox.Show(ex.Message + "\n" + ex.StackTrace  + "\n" +p.Name,"Init plugins");
					}
				}
			}
			if ( (p_App == System.DBNull.Value) || (p_App == null) )
			{
				if ( !(PluginsDomain == null) && !(PluginsDomain == AppDomain.CurrentDomain) )
				{
					try
					{
						AppDomain.Unload(PluginsDomain);
					}
					catch(Exception ex)
					{
						MessageBox.Show(ex.Message);
					}
					PluginsDomain = null;
				}
			}
		}

		private string Join(string[] arr, string delim)
		{
			// Expects at least one element; an empty array throws on arr[0].
			string res=arr[0];
			for (int i=1; i<arr.Length; i++)
			{
				res+= delim + arr[i];
			}
			return res;
		}

		public void PluginsDomain_UnhandledException(object sender, UnhandledExceptionEventArgs e)
		{			
			MessageBox.Show("Heh!!!!\n" + e.ToString(),"Domain");
		}

        #endregion

		/// <summary>
		/// Search in some directory any assembly with for some given type
		/// It is need if asssembly contained our base class OfficePlugin is named without constant name
		/// </summary>
		/// <param name="TypeName"></param>
		/// <param name="path"></param>
		/// <returns></returns>
		private string GetModuleName(string TypeName, string path)
		{
			string resfilename = "";

			DirectoryInfo currdir = new DirectoryInfo(path);
			if ( !currdir.Exists )
				return resfilename;
			foreach (FileInfo cfile in currdir.GetFiles("*.dll") )
			{
				AssemblyName loadingName = new AssemblyName();
				loadingName.CodeBase = cfile.FullName;

				Assembly loaded = null;
				try
				{
					loaded = AppDomain.CurrentDomain.Load(loadingName);
				}
				catch {}
				if (loaded != null)
				{
					foreach (Type conttype in loaded.GetTypes())
					{
						if (conttype.Name == TypeName)
						{
							loaded = null;
							return cfile.FullName;
						}
					}
				}
			}

			return resfilename;
		}

		private void loadPlugs()
		{
			LoadedYet = false;

			Microsoft.Office.Core.Assistant myAssistant = null;
			Microsoft.Office.Core.Balloon myBalloon = null;
			bool wasvisible = false;
			try
			{
				myAssistant = 
					(Microsoft.Office.Core.Assistant)applicationObject.GetType().InvokeMember(
					"Assistant",
					BindingFlags.GetProperty,
					null, 
					applicationObject,
					null );
			}
			catch {}

			if (myAssistant != null)
			{
				wasvisible = myAssistant.Visible;
				myAssistant.Visible = true;
				myBalloon = myAssistant.NewBalloon;
				myBalloon.Heading = "Office2003 Plugins";
				myBalloon.Text = "Loading";
				myBalloon.Mode = Microsoft.Office.Core.MsoModeType.msoModeModeless;
				myBalloon.Show();
			}


			// The dispatcher's own folder is added to the private probing path so assemblies it
			// references can be resolved from there.
			AssemblyDirectory = new FileInfo(this.GetType().Module.FullyQualifiedName).DirectoryName;

			AppDomain.CurrentDomain.AppendPrivatePath(AssemblyDirectory);

			pluginAssemblyDirectory = Path.Combine(new FileInfo(this.GetType().Module.FullyQualifiedName).DirectoryName, m_PluginSubdir);			
			
			ArrayList LoadPreList = new ArrayList();

			// The loader receives System.dll plus the file found for each base type; an empty
			// string is added when a base type is not found.
			LoadPreList.Add("System.dll");			

			for(int i=0; i < m_BaseTypes.Length; i++)
			{
				string moduleName;
				try
				{
					moduleName = GetModuleName(m_BaseTypes[i],AssemblyDirectory);
				} 
				catch( Exception ex)
				{
					MessageBox.Show(ex.Message,"Type '" + m_BaseTypes[i] + "'");
					continue;
				}
				LoadPreList.Add(moduleName);
			}
 
			// The loader returns the plugin list, itself and the domain holding the plugins; these
			// three are kept together and replaced as one on reload.
			DL myDL = Loader.GetPlugsLoader(m_PluginSubdir, (string[])LoadPreList.ToArray(typeof(string)), AssemblyDirectory, m_LoadLocally, m_DeepLoad, m_PluginClassName, this.oName.ToString());

			availablePlugins = myDL.availablePlugins;
			oLoader = myDL.loader;
			PluginsDomain = myDL.domain;
			LoadedYet = true;


			if (myBalloon != null)
			{
				myBalloon.Close();
				myAssistant.Visible = wasvisible;
			}

			// A debug.flg file in the plugins folder turns on a count of plugins and of assemblies
			// in the plugin domain; -1 means the count could not be read.
			if (new FileInfo(Path.Combine(this.pluginAssemblyDirectory,"debug.flg")).Exists)
			{
				int asscnt = -1;
				try
				{
					asscnt = PluginsDomain.GetAssemblies().Length;
				}
				catch (Exception){}

				MessageBox.Show(string.Format("Loaded {0} .net-plugin(s) [{1}]", availablePlugins.Count, asscnt), "Office Plugins");
			}

			GC.Collect();
		} // End of loadPlugs

		/// <summary>
		/// Reload order matters: plugins are released and their domain unloaded, settings reread,
		/// plugins loaded again, and only then is the old menu control replaced and the new plugins
		/// initialised with it.
		/// </summary>
		public void ReloadAssemblies() 
		{

			InitAllPlugins(null,  null);

			availablePlugins = null;
			GC.Collect();
			this.oLoader = null;
			
				RestoreSetupOfficePlugs();

			loadPlugs();
			try
			{
				pluginsMenu.Delete(omissing);
			}
			catch{}

			if (CreatePluginsMenuControl())
			{
				InitAllPlugins(this.applicationObject,  this.pluginsMenu);
	
				if (availablePlugins.LastError != null)
				{
					MessageBox.Show(string.Format("{0}",this.availablePlugins.LastError.Message), "Init plugins");
				}
			}

		}

		public void SaveSetupOfficePlugs()
		{
			string FileName = CfgName(this.GetType());
			cfg.SaveTo(FileName);
		}

		private void RestoreSetupOfficePlugs()
		{
			string FileName = CfgName(this.GetType());

			object restobj = cfg.RestoreFrom(FileName);
			if (restobj != null)
			{
				cfg = (PlugDispConfig)restobj;
			}
			else
			{
				System.Windows.Forms.MessageBox.Show("Default values of dispatcher uses", "Restoring configuration failed");

				cfg.PathWithPlugins = new string[] { m_PluginSubdir };
				cfg.BaseTypes = m_BaseTypes;
				cfg.SrcExtensions = m_PlugFileNameExtensions.Split(";".ToCharArray());
				cfg.GenericDllPrefix = this.m_GenericDllPrefix;

				cfg.LoadDeep = m_DeepLoad;
				cfg.LoadLocally = this.m_LoadLocally;
				cfg.DeployPluginsIn = this.DeployPlugins;
				ConfigChanged = true;
			}

			// Only the first entry of PathWithPlugins is used, and an empty first entry keeps the
			// current subdirectory.
			if (cfg.PathWithPlugins != null)
				if (cfg.PathWithPlugins[0] != "")
					m_PluginSubdir = cfg.PathWithPlugins[0];
			if (cfg.BaseTypes != null)
				m_BaseTypes = cfg.BaseTypes;
			if (cfg.SrcExtensions != null)
				m_PlugFileNameExtensions = Join(cfg.SrcExtensions,";");
			// These fields are copied without null checks, so a restored config always overrides
			// the built-in defaults.
			m_GenericDllPrefix = cfg.GenericDllPrefix;
			m_DeepLoad = cfg.LoadDeep;
			m_LoadLocally = cfg.LoadLocally;
			DeployPlugins = cfg.DeployPluginsIn;

			// Defaults created after a failed restore are written back right away so the next
			// start finds a config file.
			if (ConfigChanged)
			{
				SaveSetupOfficePlugs();
				ConfigChanged = false;
			}
		}

		private string CfgName(Type type)
		{
			// The config file sits next to the module with its extension replaced, e.g.
			// C:\Add\Disp.dll gives C:\Add\Disp.config; only the file's own extension changes.
			string resultName = type.Module.FullyQualifiedName;
			return Path.ChangeExtension(resultName, ".config");
		}

		private void ConfigureButton_Click(Microsoft.Office.Core.CommandBarButton Ctrl, ref bool CancelDefault)
		{
			ConfigFrm frm = null;
			try
			{
				frm = new ConfigFrm();
				frm.Config = cfg;
				// The dialog tracks its own changes through ValuesChanged; the flag is cleared so
				// only an accepted change marks the setup dirty.
				ConfigChanged = false;
				frm.ClearPluginList();					
				string pn ;
				OfficePlugin plug;
				foreach(object p in availablePlugins)
				{
					pn = "";
					plug = null;
					try
					{
						plug = (OfficePlugin)((Plugin)p).Instance;
						pn = plug.Name;
						frm.AddPluginConfig(pn, plug.Config);
					}
					catch(Exception ex)
					{
						MessageBox.Show(ex.ToString(), "Config " + pn);
					}
				} //foreach

				DialogResult res = frm.ShowDialog();
				switch(res)
				{
					case DialogResult.OK:
						if (frm.ValuesChanged)
						{
							cfg.PathWithPlugins = ((PlugDispConfig)frm.Config).PathWithPlugins;
							ConfigChanged = true;
							SaveSetupOfficePlugs();
							// Each edited plugin config is matched by plugin Name; only the first
							// plugin with that name receives it.
							foreach(string n in frm.PluginConfigs.Keys)
							{
								foreach(Plugin p in availablePlugins)
								{
									if ( ((OfficePlugin)p.Instance).Name == n )
									{
										((OfficePlugin)p.Instance).Config = frm.PluginConfigs[n];
										break;
									}
								}
							}
						}
						break;
					// Retry means save then reload; the new path takes effect because
					// ReloadAssemblies rereads the saved config.
					case DialogResult.Retry:
						if (frm.ValuesChanged)
						{
							cfg.PathWithPlugins = ((PlugDispConfig)frm.Config).PathWithPlugins;
							ConfigChanged = true;
							SaveSetupOfficePlugs();
						}
						ReloadAssemblies();
						ConfigChanged = false;

						break;
					case DialogResult.Cancel:
						ConfigChanged = false;
						break;
				} //switch(res)
			} //try
			catch (Exception ex)
			{
				MessageBox.Show(ex.Message + "\n"+ex.StackTrace, "Error");
			}
			if (frm != null) frm.Dispose();
			frm = null;
			GC.Collect();
		} //ConfigureButton_Click
	} //Dispatcher

	
	/// <summary>
	/// Renews each sponsored lease by five minutes whenever it would expire, for as long as the
	/// sponsor itself stays reachable.
	/// </summary>
	internal class MySponsor : MarshalByRefObject, ISponsor 
	{

		public TimeSpan Renewal(ILease lease)
		{
			return TimeSpan.FromMinutes(5);
		}
	}
}
