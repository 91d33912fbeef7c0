using System;
using System.Reflection;
using System.Runtime.InteropServices;
using Extensibility;
using Microsoft.Office.Core;
using Microsoft.Office.Interop;

namespace GalsaVio.Office2003
{
	#region Read me for Add-in installation and setup information.
	// When run, the Add-in wizard prepared the registry for the Add-in.
	// At a later time, if the Add-in becomes unavailable for reasons such as:
	//   1) You move this project to a computer other than which is was originally created on.
	//   2) You chose 'Yes' when presented with a message asking if you wish to remove the Add-in.
	//   3) Registry corruption.
	// you will need to re-register the Add-in by building the LocalAddIn setup project, 
	// right-clicking the project in the Solution Explorer, and then choosing install.
	#endregion

	/// <summary>
	///   The object for implementing an Add-in.
	/// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("173FB54D-5914-4C55-82A3-63B10B5F4C95")]
    [ProgId("Office2003.Plugins")]	

	public class Connect : IDTExtensibility2
	{
	  /// <summary>
	  /// Name of the add-in's toolbar; kept as a constant so the same bar can be found again across
	  /// sessions.
	  /// </summary>
	  private const string PluginsBarName = "GalsaVio_Plugins";
		private const string PluginsButtonName = "Plugin&s";
		private object applicationObject;
		private object oName;
		private object addInInstance;
			
		private Microsoft.Office.Core.CommandBars applicationObjectCommandBars;
		private Microsoft.Office.Core.CommandBar oStandardBar;
		private Microsoft.Office.Core.CommandBarControl PluginsButton;
		private Dispatcher PluginsDispatcher;

    [MarshalAs(UnmanagedType.BStr)]
    [ComVisible(true)]
    public string Test;

    public Connect()
		{
      Test="??";
    }

		/// <summary>
		/// Implements method used by Extensibility to notify an Add-In when it is loaded.
		/// </summary>   
		/// <param name='application'>Root object of the host application.</param>
		/// <param name='connectMode'>Describes how the Add-in is being loaded.</param>
		/// <param name='addInInst'>Object representing this Add-in.</param>
		/// <param name='custom'>Array of parameters that are host application specific.</param>
		/// <seealso class='IDTExtensibility2' />
		public void OnConnection(object application, ext_ConnectMode connectMode, object addInInst, ref System.Array custom)
		{
			// Both references must be stored before OnStartupComplete runs, because that method
			// reads applicationObject through reflection.
			applicationObject = application;
			addInInstance = addInInst;

			// At host startup the host calls OnStartupComplete itself; when loaded later (for
			// example from the add-ins dialog) it never does, so it is called here to finish
			// setup.
			if (connectMode != ext_ConnectMode.ext_cm_Startup)
			{
				OnStartupComplete(ref custom);
			}
		}

		/// <summary>
		/// Implements method used by Extensibility to notify an Add-In when it is 
		///   unloaded from the host.
		/// </summary>
		/// <param name='disconnectMode'>Describes how the Add-in is being unloaded.</param>
		/// <param name='custom'>Array of parameters that are host application specific.</param>
		/// <seealso class='IDTExtensibility2' />
		public void OnDisconnection(ext_DisconnectMode disconnectMode, ref System.Array custom)
		{
			// On host shutdown the host calls OnBeginShutdown itself, so it is called here only
			// for other unload modes, to avoid tearing down twice.
			if (disconnectMode != ext_DisconnectMode.ext_dm_HostShutdown)
			{
				OnBeginShutdown(ref custom);
			}

			applicationObject = null;
		}

		/// <summary>
		/// Implements the method that is called when the Extensibility tells the Add-in
		/// that the Add-in plugin has been loaded.
		/// </summary>
		/// <param name='custom'>Array of parameters that are host application specific.</param>
		/// <seealso class='IDTExtensibility2' />
		public void OnAddInsUpdate(ref System.Array custom)
		{
		}

		/// <summary>
		/// Implements method that is called when the host application has opened the Add-in.
		/// </summary>
		/// <seealso class='IDTExtensibility2' />
		public void OnStartupComplete(ref System.Array custom)
		{
			// Late-bound through reflection because the host type varies by application; this
			// works with any Office root object that exposes the property.
			oName = applicationObject.GetType().InvokeMember("Name", BindingFlags.GetProperty,
															 null, applicationObject, null);
			try
			{
				// Hosts whose application object lacks CommandBars throw here; the fallback then
				// takes the bars from the active explorer window instead.
				applicationObjectCommandBars =
					(Microsoft.Office.Core.CommandBars)
					applicationObject.GetType().InvokeMember("CommandBars",
															 BindingFlags.GetProperty, null,
															 applicationObject, null);
			}
			catch (Exception)
			{
				object oExplorer = applicationObject.GetType().InvokeMember("ActiveExplorer",
																	 BindingFlags.GetProperty,
																	 null, applicationObject, null);
				applicationObjectCommandBars =
					(Microsoft.Office.Core.CommandBars)
					oExplorer.GetType().InvokeMember("CommandBars", BindingFlags.GetProperty, null,
													 oExplorer, null);
			}
			
			try
			{
				// Hosts without a "Standard" bar throw on the indexer; "Database" is tried next.
				// If both are absent the exception propagates out of startup.
				oStandardBar = applicationObjectCommandBars["Standard"];
			}
			catch (Exception)
			{
			    oStandardBar = applicationObjectCommandBars["Database"];
			}

			PluginsButton = null;
			// The dispatcher receives the resolved bars, so it must be created after both lookups
			// above have succeeded.
			PluginsDispatcher = new Dispatcher(applicationObject, applicationObjectCommandBars, oStandardBar);
			// Replaces the host-supplied add-in instance with the dispatcher object.
			addInInstance = PluginsDispatcher;
		}

		/// <summary>
		/// Implements method that is called when the host application or VbExtensibility notifies
		/// an Add-in that it is about to be unloaded.
		/// </summary>
		/// <seealso class='IDTExtensibility2' />
		public void OnBeginShutdown(ref System.Array custom)
		{
			// The dispatcher's link to the host is cleared before the reference is dropped, so it
			// cannot reach the application after unload; a failed startup left no dispatcher.
			if (PluginsDispatcher != null)
				PluginsDispatcher.App = null;
			PluginsDispatcher = null;
			PluginsButton = null;
		}

    [ComVisible(true)]
    [return: MarshalAs(UnmanagedType.BStr)]
    public string SelfDescription()
    {
      return "!!";
    }
}
   
}
