/*
 * Outlook base plugin. Besides the base button, it can put a button on each newly opened inspector
 * window and add an entry to the item context menu for chosen item classes. Attaching hooks the
 * Explorers and Inspectors events once per thread; this is tracked in the shared notes list under
 * names that carry the plugin's tag. Detaching unhooks these events and drops every Outlook
 * reference. A click on an inspector button runs DoAction with RunningInInspector set.
 */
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

        /// <summary>
        /// One shared bar name, so every plugin's inspector button lands on the same bar.
        /// </summary>
        private const string PluginsBarName = @"GalsaVio_Plugins_I";

        protected Outlook.Application outlook;

        private Outlook.Explorers explorers;
        private Outlook.Inspectors inspectors;
        /// <summary>
        /// Holds only the latest inspector's button; each new inspector replaces it.
        /// </summary>
        private Office.CommandBarButton Menu_Item_I = null;
        private Office.CommandBarButton bMenu_Item_I = null;
        private Outlook.InspectorClass _inspector = null;

        protected bool ShowInInspector = false;
        /// <summary>
        /// True only while DoAction runs from an inspector button, so DoAction can tell where it
        /// was called from.
        /// </summary>
        protected bool RunningInInspector = false;

        private object omissing = Missing.Value;
        private string Handler_explorers_NewExplorer = @"Handler_explorers_NewExplorer";
        private string Handler_inspectors_NewInspector = @"Handler_inspectors_NewInspector";

        /// <summary>
        /// Item classes for the context menu. Null means there is no context menu hook, and
        /// detaching checks this before unhooking.
        /// </summary>
        private Outlook.OlObjectClass[] myItemsTypes = null;

        //Конструктор
        protected OutlookPlugin() : base()
        {
            // Without the attribute, ShowInInspector stays false and inspectors get no button.
            ShowInInspectorAttribute attr = (ShowInInspectorAttribute)Attribute.GetCustomAttribute(GetType(), typeof(ShowInInspectorAttribute));
            if (attr != null) ShowInInspector = attr.Value;
            // The notes are shared by all plugins on the thread, so each plugin's names carry its tag.
            Handler_explorers_NewExplorer += Tag;
            Handler_inspectors_NewInspector += Tag;
        }

        /// <summary>
        /// With Outlook, hooks new explorers and, with ShowInInspector, new inspectors (once each);
        /// with null, unhooks everything and lets it go.
        /// </summary>
        public override void InitializePlugin(object App, Office.CommandBarControl Menu, Intl intl)
        {
            base.InitializePlugin(App, Menu, intl);
            if (oApp != null)
            {
                // A host that isn't Outlook throws InvalidCastException here.
                outlook = (Outlook.Application)oApp;
                explorers = outlook.Explorers;
                inspectors = outlook.Inspectors;
                // The note stops a second attach on the same thread from hooking the event twice.
                if (!IsInNotes(Handler_explorers_NewExplorer))
                {
                    explorers.NewExplorer += new Outlook.ExplorersEvents_NewExplorerEventHandler(explorers_NewExplorer);
                    AddToNotes(Handler_explorers_NewExplorer);
                }
                if (ShowInInspector && !IsInNotes(Handler_inspectors_NewInspector))
                {
                    inspectors.NewInspector += new Outlook.InspectorsEvents_NewInspectorEventHandler(inspectors_NewInspector);
                    AddToNotes(Handler_inspectors_NewInspector);
                }
            }
            else
            {
                // Only what the notes record as hooked is unhooked.
                if (explorers != null && IsInNotes(Handler_explorers_NewExplorer))
                {
                    explorers.NewExplorer -= new Outlook.ExplorersEvents_NewExplorerEventHandler(explorers_NewExplorer);
                    RemoveFromNotes(Handler_explorers_NewExplorer);
                }
                if (inspectors != null && IsInNotes(Handler_inspectors_NewInspector))
                {
                    inspectors.NewInspector -= new Outlook.InspectorsEvents_NewInspectorEventHandler(inspectors_NewInspector);
                    RemoveFromNotes(Handler_inspectors_NewInspector);
                }
                if (outlook != null && myItemsTypes != null)
                    outlook.ItemContextMenuDisplay -= new Outlook.ApplicationEvents_11_ItemContextMenuDisplayEventHandler(outlook_ItemContextMenuDisplay);
                // Reset so that a later AddToContextMenu hooks the event again.
                myItemsTypes = null;
                Menu_Item_I = null;
                _inspector = null;
                explorers = null;
                inspectors = null;
                outlook = null;
            }
        }

        /// <summary>
        /// Puts the plugin's button on the inspector's plugins bar.
        /// </summary>
        private void inspectors_NewInspector(Outlook.Inspector Inspector)
        {
            // Null when the inspector isn't of that class.
            _inspector = Inspector as Outlook.InspectorClass;
            Office.CommandBar bar;
            try
            {
                // The indexer throws when the bar doesn't exist yet; the bar is then created as a
                // temporary bar at the top.
                bar = Inspector.CommandBars[PluginsBarName];
            }
            catch
            {
                bar = Inspector.CommandBars.Add(PluginsBarName, Office.MsoBarPosition.msoBarTop, false, true);
            }
            bar.Visible = true;
            // A new temporary button for each inspector opened.
            Menu_Item_I = (Office.CommandBarButton)bar.Controls.Add(Office.MsoControlType.msoControlButton, null, null, null, true);
            Menu_Item_I.Caption = Name;
            Menu_Item_I.Tag = Tag;
            Menu_Item_I.TooltipText = Description;
            Menu_Item_I.Click += new Office._CommandBarButtonEvents_ClickEventHandler(Menu_Item_I_Click);
        }

        /// <summary>
        /// The plugin's button is offered in the context menu of items of these classes.
        /// </summary>
        protected void AddToContextMenu(params Outlook.OlObjectClass[] ItemsTypes)
        {
            // The event is hooked only on the first call after attaching; later calls just replace
            // the item classes. Called before attaching, this stores the classes but hooks
            // nothing, and attaching doesn't hook it either.
            if (outlook != null && myItemsTypes == null)
                outlook.ItemContextMenuDisplay += new Outlook.ApplicationEvents_11_ItemContextMenuDisplayEventHandler(outlook_ItemContextMenuDisplay);
            myItemsTypes = ItemsTypes;
        }

        private void outlook_ItemContextMenuDisplay(Office.CommandBar CommandBar, Outlook.Selection Selection)
        {
            // Every selected item must be of a listed class, or no button is added; Selection is
            // 1-based. Example: with mail items listed, a selection of one mail and one
            // appointment adds nothing.
            if (Selection.Count == 0) return;
            for (int i = 1; i <= Selection.Count; i++)
                if (Array.IndexOf(myItemsTypes, GetItemClass(Selection[i])) == -1) return;
            // A temporary button that takes the same OnOpenItem path as the main button.
            Office.CommandBarButton button = (Office.CommandBarButton)CommandBar.Controls.Add(Office.MsoControlType.msoControlButton, null, null, null, true);
            button.Caption = Name;
            button.Tag = Tag;
            button.Click += new Office._CommandBarButtonEvents_ClickEventHandler(OnOpenItem);
        }

        private bool IsInNotes(string note)
        {
            try
            {
                // A missing list, or slot data of another type, counts as not noted.
                return ((List<string>)Thread.GetData(Thread.GetNamedDataSlot(PluginsNotesName))).Contains(note);
            }
            catch
            {
                return false;
            }
        }

        private void AddToNotes(string note)
        {
            try
            {
                List<string> notes = (List<string>)Thread.GetData(Thread.GetNamedDataSlot(PluginsNotesName));
                notes.Add(note);
                // Writing back stores the same list object; any failure is ignored.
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

        private void Menu_Item_I_Click(Office.CommandBarButton Ctrl, ref bool CancelDefault)
        {
            RunningInInspector = true;
            try
            {
                DoAction();
            }
            finally
            {
                // Resetting in finally keeps the flag from staying set when DoAction throws.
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
        protected static OlObjectClass GetItemClass(object item)
        {
            try
            {
                // Late-bound read of the item's Class. Any failure yields olSelection, which then
                // matches only if that class was listed.
                return (OlObjectClass)item.GetType().InvokeMember("Class", BindingFlags.GetProperty, null, item, null);
            }
            catch
            {
                return OlObjectClass.olSelection;
            }
        }
    }
}
