/*
 * Excel base plugin. It keeps the host as a typed Excel application, restores its settings after
 * attaching and saves them when detaching.
 */
using System.Windows.Forms;
using Microsoft.Office;
using Microsoft.Office.Core;
using Office = Microsoft.Office.Core;
using Excel = Microsoft.Office.Interop.Excel;

namespace GalsaVio.Office2007.PluginsFW
{
    [PlugDescr("Specific plugin for MS Excel")]
    [LoadIn("Excel")]
    public abstract class excelPlugin : OfficePlugin
    {
        protected Excel.Application excel = null;

        public excelPlugin()
        {
        }

        public override void InitializePlugin(object App, CommandBarControl Menu, Intl intl)
        {
            base.InitializePlugin(App, Menu, intl);
            // oApp is null after a detach call, and that is when settings are saved.
            if (oApp != null)
            {
                excel = (Excel.Application)oApp;
                //Restore configuration
                RestoreConfig();
            }
            else
            {
                SaveConfig();
            }
        }

    }

}
