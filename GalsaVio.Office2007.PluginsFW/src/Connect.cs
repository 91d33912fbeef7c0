using System;
using Extensibility;
using Microsoft.Office.Core;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
namespace GalsaVio.Office2007.PluginsFW
{
	/// <summary>
	///   The object for implementing an Add-in.
	/// </summary>
	[GuidAttribute("03C9D824-B266-4316-AAA6-180112735E31"), ComVisible(true)]
	[ProgId("Office2007.Plugins")]
	public class Connect : IDTExtensibility2
	{
		private object applicationObject;
		CommandBars applicationObjectCommandBars;
		CommandBar oStandardBar;
		private Dispatcher PluginsDispatcher;

		/// <summary>
		///   Implements the constructor for the Add-in object.
		///   Place your initialization code within this method.
		/// </summary>
		public Connect()
		{
		}

		#region IDTExtensibility2 members

		/// <summary>
		///   Implements the OnConnection method of the IDTExtensibility2 interface.
		///   Receives notification that the Add-in is being loaded.
		/// </summary>
		/// <param name = "application">Root object of the host application.</param>
		/// <param name = "ConnectMode">Describes how the Add-in is being loaded.</param>
		/// <param name = "addInInst">Object representing this Add-in.</param>
		/// <param name = "custom"></param>
		/// <seealso class='IDTExtensibility2' />
		public void OnConnection(object Application, Extensibility.ext_ConnectMode ConnectMode, object AddInInst, ref Array custom)
		{
			applicationObject = Application;

			    // For any connect mode other than startup, the host will not send
			    // OnStartupComplete, so it is called here.
			    if(ConnectMode!= ext_ConnectMode.ext_cm_Startup )
			    {
		    		OnStartupComplete(ref custom);
			    }
		}

		/// <summary>
		///   Implements the OnDisconnection method of the IDTExtensibility2 interface.
		///   Receives notification that the Add-in is being unloaded.
		/// </summary>
		/// <param name = "disconnectMode">Describes how the Add-in is being unloaded.</param>
		/// <param name = "custom"></param>
		/// <seealso class='IDTExtensibility2' />
		public void OnDisconnection(ext_DisconnectMode RemoveMode, ref Array custom)
		{
		    // At host shutdown OnBeginShutdown has already been sent, so it is not repeated here.
		    if (RemoveMode != ext_DisconnectMode.ext_dm_HostShutdown)
		    {
		    	OnBeginShutdown(ref custom);
		    }
			applicationObject = null;
		}

		/// <summary>
		///   Implements the OnAddInsUpdate method of the IDTExtensibility2 interface.
		///   Receives notification that the collection of Add-ins has changed.
		/// </summary>
		/// <param name = "custom"></param>
		/// <seealso class='IDTExtensibility2' />
		public void OnAddInsUpdate(ref Array custom)
		{
		}

		/// <summary>
		///   Implements the OnStartupComplete method of the IDTExtensibility2 interface.
		///   Receives notification that the host application has completed loading.
		/// </summary>
		/// <param name = "custom"></param>
		public void OnStartupComplete(ref Array custom)
		{
			try
			{
				applicationObjectCommandBars =
					(CommandBars) applicationObject.GetType().InvokeMember(
						"CommandBars", BindingFlags.GetProperty, null,
						applicationObject, null);
			}
			catch (Exception)
			{
				// Some hosts have no CommandBars on the application object, only on the active
				// explorer. If there is no open explorer, this throws.
				object explorer = applicationObject.GetType().InvokeMember(
						"ActiveExplorer", BindingFlags.GetProperty, null,
						applicationObject, null);
				// Get the CommandBars object representing the Outlook's commandbars.
				applicationObjectCommandBars = (CommandBars) explorer.GetType().InvokeMember(
						"CommandBars", BindingFlags.GetProperty, null,
						explorer, null);
			}
			// Get the explorer's Standard commandbar.
			try
			{
				oStandardBar = applicationObjectCommandBars["Standard"];
			}
			catch (Exception)
			{
				// If no "Standard" bar exists, the "Database" bar is used instead; if that is also
				// missing, the exception is not caught.
				oStandardBar = applicationObjectCommandBars["Database"];
			}

			PluginsDispatcher = new Dispatcher(applicationObject,
				applicationObjectCommandBars, oStandardBar);

			// When the dispatcher reports it is not running, the reference is dropped so that
			// shutdown has nothing to release.
			if (!PluginsDispatcher.IamRunning) PluginsDispatcher = null;
		}
		/// <summary>
		///   Implements the OnBeginShutdown method of the IDTExtensibility2 interface.
		///   Receives notification that the host application is being unloaded.
		/// </summary>
		/// <param name = "custom"></param>
		/// <seealso class='IDTExtensibility2' />
		public void OnBeginShutdown(ref Array custom)
		{
			if (PluginsDispatcher != null)
				PluginsDispatcher.App = null; 
			PluginsDispatcher = null;
		}
		#endregion
	}
}
