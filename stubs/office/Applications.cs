// Stand-in for Excel's application object (its interop assembly), and what the stand-in
// applications share: name, version, Assistant and bars, kept in memory.
using System;
using Microsoft.Office.Core;

namespace OfficeStandIn
{
	/// <summary>What the stand-in's objects are: handed to plugins in other domains, and never let go.</summary>
	public class RemoteObject : MarshalByRefObject
	{
		public override object InitializeLifetimeService()
		{
			return null;
		}
	}

	/// <summary>What every stand-in application has: its name, version and Assistant.</summary>
	public class HostApplication : OfficeStandIn.RemoteObject
	{
		private string name;
		private string version;
		private Assistant assistant = new Assistant();

		protected HostApplication(string name, string version)
		{
			this.name = name;
			this.version = version;
		}

		public string Name { get { return name; } }
		public string Version { get { return version; } }
		public Assistant Assistant { get { return assistant; } }

		/// <summary>A host's bars: "Menu Bar" and "Standard".</summary>
		internal static CommandBars StandardBars()
		{
			CommandBars bars = new CommandBars();
			bars.Add("Menu Bar", MsoBarPosition.msoBarTop, true, false).Visible = true;
			bars.Add("Standard", MsoBarPosition.msoBarTop, false, false).Visible = true;
			return bars;
		}
	}
}

namespace Microsoft.Office.Interop.Excel
{
	public class Application : OfficeStandIn.HostApplication
	{
		private CommandBars bars = StandardBars();

		public Application(string version) : base("Microsoft Excel", version) { }

		public CommandBars CommandBars { get { return bars; } }
	}
}
