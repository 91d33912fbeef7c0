using Microsoft.Office.Core;
using Outlook = Microsoft.Office.Interop.Outlook;

namespace GalsaVio.Office2003
{
	/// <summary>
	/// Base for Outlook plugins: outlook is the host's application. Settings are restored when
	/// the host is handed in and saved when it is taken away.
	/// </summary>
	[PlugDescr("Specific plugin for MS Outlook")]
	[LoadIn("Outlook")]
	public abstract class outlookPlugin : OfficePlugin
	{
		protected Outlook.Application outlook = null;

		public override void InitializePlugin(object App, CommandBarControl Menu)
		{
			base.InitializePlugin(App, Menu);
			if (oApp != null)
			{
				outlook = (Outlook.Application)oApp;
				RestoreConfig();
			}
			else
			{
				SaveConfig();
			}
		}
	}
}
