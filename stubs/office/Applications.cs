// Stand-in for the application objects of Word and Excel (their interop assemblies) and for
// the VBA extensibility library: what the add-ins use of them, kept in memory.
using System;
using Microsoft.Office.Core;

namespace OfficeStandIn
{
	/// <summary>What every stand-in application has: its name, version and Assistant.</summary>
	public class HostApplication : MarshalByRefObject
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

		public override object InitializeLifetimeService()
		{
			return null;
		}
	}
}

namespace Microsoft.Office.Interop.Word
{
	public class Application : OfficeStandIn.HostApplication
	{
		private CommandBars bars = StandardBars();

		public Application(string version) : base("Microsoft Word", version) { }

		public CommandBars CommandBars { get { return bars; } }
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

namespace Microsoft.Vbe.Interop
{
	public enum vbext_ComponentType { vbext_ct_StdModule = 1, vbext_ct_ClassModule = 2, vbext_ct_MSForm = 3, vbext_ct_Document = 100 }
}
