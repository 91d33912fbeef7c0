using System;
using System.Collections.Generic;
using Microsoft.Office.Interop.Outlook;
using System.Threading;
using Microsoft.Office.Core;
using stdole;
using System.Reflection;
using System.Windows.Forms;
using Office=Microsoft.Office.Core;
using Outlook=Microsoft.Office.Interop.Outlook;

namespace GalsaVio.Office2007.PluginsFW
{
    [PlugDescr("Specific plugin for MS Outlook")]
    [LoadIn("Outlook")]
    public abstract class OutlookPlugin : OfficePlugin
    {

        private const string PluginsBarName = @"GalsaVio_Plugins_I";

        protected Outlook.Application outlook;

        private Outlook.Explorers explorers;
        private Outlook.Inspectors inspectors;
        private Office.CommandBarButton Menu_Item_I = null;
        private Office.CommandBarButton bMenu_Item_I = null;
        private Outlook.InspectorClass _inspector = null;

        protected bool ShowInInspector = false;
        protected bool RunningInInspector = false;

        private object omissing = Missing.Value;
        private string Handler_explorers_NewExplorer = @"Handler_explorers_NewExplorer";
        private string Handler_inspectors_NewInspector = @"Handler_inspectors_NewInspector";

        private Outlook.OlObjectClass[] myItemsTypes = null;

        //Конструктор
        protected OutlookPlugin() : base()
        {
        }

        /// <summary>
        /// The notes list lives in a named thread data slot, so it is shared per thread, not per
        /// plugin. An empty slot makes the cast yield null, and the exception is caught, so the
        /// result is false.
        /// </summary>
        private bool IsInNotes(string note)
        {
            try
            {
                return ((List<string>)Thread.GetData(Thread.GetNamedDataSlot(PluginsNotesName))).Contains(note);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// The list must already be in the slot; otherwise this call silently does nothing.
        /// </summary>
        private void AddToNotes(string note)
        {
            try
            {
                List<string> notes = (List<string>)Thread.GetData(Thread.GetNamedDataSlot(PluginsNotesName));
                notes.Add(note);
                Thread.SetData(Thread.GetNamedDataSlot(PluginsNotesName), notes);
            }
            catch
            {
            }
        }

        private void RemoveFromNotes(string note)
        {
            try
            {
                List<string> notes = (List<string>)Thread.GetData(Thread.GetNamedDataSlot(PluginsNotesName));
                notes.Remove(note);
                Thread.SetData(Thread.GetNamedDataSlot(PluginsNotesName), notes);
            }
            catch
            {
            }
        }

        private void OutlookPlugin_InspectorEvents_Event_Close()
        {
            throw new System.Exception("The method or operation is not implemented.");
        }

        /// <summary>
        /// The flag is set only while DoAction runs from the inspector button. It is reset in
        /// finally, even when the action throws.
        /// </summary>
        private void Menu_Item_I_Click(Office.CommandBarButton Ctrl, ref bool CancelDefault)
        {
            RunningInInspector = true;
            try
            {
                DoAction();
            }
            finally
            {
                RunningInInspector = false;
            }
        }

        public virtual void OnOpenItemI(Office.CommandBarButton anItem, ref bool cancel)
        {
            ShowMsg("!@#$%");
        }

        private void explorers_NewExplorer(Outlook.Explorer Explorer)
        {
        }
        /// <summary>
        /// Reads the Class property by late binding so any Outlook item type works. Items without
        /// it map to olSelection.
        /// </summary>
        protected static OlObjectClass GetItemClass(object item)
        {
            try
            {
                return (OlObjectClass)item.GetType().InvokeMember("Class", BindingFlags.GetProperty, null, item, null);
            }
            catch
            {
                return OlObjectClass.olSelection;
            }
        }
    }
}
