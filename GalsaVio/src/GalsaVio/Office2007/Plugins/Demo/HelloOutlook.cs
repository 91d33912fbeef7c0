/*
 * Outlook-only demo plugin that is also offered in inspector windows and on the context menu for
 * notes and tasks.
 */
using System;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Outlook;

using GalsaVio.Office2007.PluginsFW;

namespace GalsaVio.Office2007.Plugins.Demo
{
	[PlugName("Hello, Outlook")]
	[PlugDescr("Empty outlookPlugin")]
	[ShowInInspector(true)]
	public class HelloOutlook : OutlookPlugin
    {
		public override void InitializePlugin(object App, CommandBarControl Menu, Intl intl)
		{
			base.InitializePlugin(App, Menu, intl);
			base.AddToContextMenu(new OlObjectClass[] { OlObjectClass.olNote, OlObjectClass.olTask });
		}

		public override void DoAction()
		{
			// In an inspector it shows the open item's window caption; elsewhere it falls back to
			// the base action.
			if (RunningInInspector)	ShowMsg(String.Format( "Subject:\n{0}", outlook.ActiveInspector().Caption ), "I'm in Inspector");
			else base.DoAction();
		}
	}
}
