/*
 * Base class for a plugin that appears as a button inside a host Office application's command bar
 * popup. The constructor fixes the name, description and button tag from the class attributes.
 * InitializePlugin attaches to the host, finds or adds the tagged button and routes its click
 * through OnOpenItem to the overridable DoAction; a later call with nulls detaches. Config and
 * RestoreConfig keep an OfficePluginConfig in step with the button caption. Messages go through
 * the host's Office Assistant or a MessageBox. A named thread data slot holds a string list shared
 * by plugins on the thread.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using System.Reflection;
using Microsoft.Office.Core;
using Office=Microsoft.Office.Core;

namespace GalsaVio.Office2007.PluginsFW
{
    /// <summary>
    /// Deriving from MarshalByRefObject lets callers in another application domain use the plugin
    /// by reference.
    /// </summary>
    public abstract class OfficePlugin : MarshalByRefObject, IOfficePlugin
    {

        #region protected

        /// <summary>
        /// The host application object. It is null until attaching and after detaching, and ShowMsg
        /// reads it late-bound.
        /// </summary>
        protected object oApp = null;
        protected Office.CommandBarControl oMenu = null;
        protected Office.CommandBarButton Menu_Item = null;
        /// <summary>
        /// The folder the plugin was loaded from. The picture paths and the default config and mui
        /// paths are built from it, so it should be set before InitializePlugin.
        /// </summary>
        protected string myDir = @"";
        protected string appName = "";
        protected string PictureBmpName = "Picture.bmp";
        protected string MaskBmpName = "Mask.bmp";
        /// <summary>
        /// The name of the thread data slot that holds the shared List&lt;string&gt; of notes.
        /// </summary>
        protected string PluginsNotesName = "PluginsNotes";
        protected Intl CommonLocalStrings;

        private string aName = "";
        private string aDescription = "";
        /// <summary>
        /// Prefix of the button tag. The constructor appends the name, giving e.g. "!Button for
        /// Foo!", and that tag is how an existing button is found again.
        /// </summary>
        private string aTag = @"!Button for";
        private OfficePluginConfig config = new OfficePluginConfig();

        /// <summary>
        /// Fallbacks used when the class has no PlugName or PlugDescr attribute. Tag is built in
        /// the base constructor, so changing sName later alters Name but not Tag.
        /// </summary>
        protected string sName = @"Empty .net-Plugin";
        protected string sDescription = @"Base-plugin";

        /// <summary>
        /// Null or empty means the path is derived from the folder and the name.
        /// </summary>
        private string mConfigName = null;
        private string mMuiName = null;

        #endregion

        #region constructor and desctructor

        public OfficePlugin()
            : base()
        {
            try
            {
                // A missing attribute gives null, so reading Name throws NullReferenceException,
                // which is swallowed. aName then stays empty and Name falls back to sName.
                aName = ((PlugNameAttribute)Attribute.GetCustomAttribute(this.GetType(), typeof(PlugNameAttribute))).Name;
            }
            catch
            {
            }
            // Name is virtual, so an override runs here before the derived constructor body has
            // run.
            aTag = aTag + " " + Name + "!";
            try
            {
                aDescription = ((PlugDescrAttribute)Attribute.GetCustomAttribute(this.GetType(), typeof(PlugDescrAttribute))).Text;
            }
            catch
            {
            }
        }

        ~OfficePlugin()
        {
        }

        public override object InitializeLifetimeService() // Life Time Service - Мартышкин труд...
        {
            System.Runtime.Remoting.Lifetime.ILease lease = (System.Runtime.Remoting.Lifetime.ILease)base.InitializeLifetimeService();
            if (lease.CurrentState == System.Runtime.Remoting.Lifetime.LeaseState.Initial)
            {
                // On a new lease: 186 days initial lease time, a 31-minute sponsorship timeout and
                // 93 days of renewal on each call.
                lease.InitialLeaseTime = TimeSpan.FromDays(31 * 6);
                lease.SponsorshipTimeout = TimeSpan.FromMinutes(31);
                lease.RenewOnCallTime = TimeSpan.FromDays(31 * 3);
            }
            // Returning null gives this object an unlimited remoting lifetime.
            return null;
        }
        #endregion

        /// <summary>
        /// Takes the host, the plugins control and the dispatcher's strings: the plugin's button is
        /// put into the control (one that carries its tag is reused), with its pictures when they
        /// lie beside the plugin. Null for both lets go of the host and the button, whose caption
        /// Config still reads when the plugin saves.
        /// </summary>
        public virtual void InitializePlugin(object App, Office.CommandBarControl Menu, Intl intl)
        {
            oApp = App;
            oMenu = Menu;
            CommonLocalStrings = intl;
            // GetNamedDataSlot creates the slot on first use. Its data is per thread, so the first
            // plugin initialized on a thread creates the list that later plugins share.
            LocalDataStoreSlot notes = Thread.GetNamedDataSlot(PluginsNotesName);
            if (Thread.GetData(notes) == null)
                Thread.SetData(notes, new List<string>());
            if (App == null || Menu == null)
            {
                // Removing a newly built delegate unhooks the one added below, because delegates
                // compare by target and method.
                if (Menu_Item != null)
                    Menu_Item.Click -= new Office._CommandBarButtonEvents_ClickEventHandler(OnOpenItem);
                return;
            }
            // Late-bound read of the host's Name property; DoAction shows this value.
            appName = App.GetType().InvokeMember("Name", BindingFlags.GetProperty, null, App, null).ToString();
            // Menu must be a popup control; any other kind throws InvalidCastException here.
            Office.CommandBarControls ctrls = ((Office.CommandBarPopup)Menu).Controls;
            // A button that already carries this tag is reused, so repeated attaches don't add
            // duplicate buttons.
            Menu_Item = (Office.CommandBarButton)GetControlByTag(ctrls, aTag);
            if (Menu_Item == null)
                Menu_Item = (Office.CommandBarButton)ctrls.Add(Office.MsoControlType.msoControlButton, null, null, null, true);
            Menu_Item.Caption = Name;
            Menu_Item.Tag = aTag;
            Menu_Item.TooltipText = Description;
            // Each attach adds one handler. Attaches should alternate with a null detach,
            // otherwise one click runs DoAction once per attach.
            Menu_Item.Click += new Office._CommandBarButtonEvents_ClickEventHandler(OnOpenItem);
            try
            {
                string picture = Path.Combine(LoadedFromDirectory, PictureBmpName);
                string mask = Path.Combine(LoadedFromDirectory, MaskBmpName);
                // Both image files are optional. A missing or unreadable image leaves the button
                // without it, because errors here are ignored.
                if (File.Exists(picture)) Menu_Item.Picture = MyAxHost.IPictureDisp(Image.FromFile(picture));
                if (File.Exists(mask)) Menu_Item.Mask = MyAxHost.IPictureDisp(Image.FromFile(mask));
            }
            catch
            {
            }
        }

        protected void OnOpenItem(Office.CommandBarButton anItem, ref bool cancel)
        {
            // The cancel flag is left as the host passed it.
            DoAction();
        }

        public virtual void DoAction()
        {
            // The default action for plugins that don't override DoAction.
            ShowMsg(string.Format("Called from {0}", appName), this.Name);
        }

        private Office.CommandBarControl GetControlByTag(Office.CommandBar Bar, string TagString)
        {
            return Dispatcher.GetControlByTag(Bar, TagString);
        }
        private Office.CommandBarControl GetControlByTag(Office.CommandBarControls Ctrls, string TagString)
        {
            return Dispatcher.GetControlByTag(Ctrls, TagString);
        }

        object IOfficePlugin.Config
        {
            get
            {
                throw new Exception("The method or operation is not implemented.");
            }
            set
            {
                throw new Exception("The method or operation is not implemented.");
            }
        }

        /// <summary>
        /// An empty hook; excelPlugin calls it when detaching.
        /// </summary>
        virtual protected void SaveConfig()
        {
        }

        virtual protected void RestoreConfig()
        {
            try
            {
                // An exception here leaves the previous settings in place, because the outer catch
                // swallows it.
                config = (OfficePluginConfig)config.RestoreFrom(this.ConfigFileName);
                // A null result is treated as "no stored settings": fresh settings take the button
                // caption, else the name, else a placeholder. Otherwise the stored caption is put
                // on the button.
                if (config == null)
                {
                    config = new OfficePluginConfig();
                    try
                    {
                        config.Caption = this.Menu_Item.Caption;
                    }
                    catch
                    {
                        try
                        {
                            config.Caption = this.Name;
                        }
                        catch
                        {
                            try
                            {
                                config.Caption = "???";
                            }
                            catch
                            {
                                this.ShowMsg("XEPHЯ");
                            }
                        }
                    }
                }
                else this.Menu_Item.Caption = config.Caption;
            }
            catch
            {
            }
        }

        #region interface implementation

        public virtual string Name
        {
            get
            {
                // An empty attribute name counts as absent.
                return ((aName == string.Empty) ? sName : aName);
            }
        }
        public string Description
        {
            get
            {
                return ((aDescription == string.Empty) ? sDescription : aDescription);
            }
        }
        public string Tag
        {
            get
            {
                return aTag;
            }
        }
        public Office.CommandBarControl MenuItem
        {
            get
            {
                return Menu_Item;
            }
        }
        public string ConfigFileName
        {
            get
            {
                // Example: folder Plugins and name Foo give Plugins\Foo.config.
                return (string.IsNullOrEmpty(mConfigName)) ? Path.Combine(LoadedFromDirectory, string.Format("{0}.config", Name)) : mConfigName;
            }
            set
            {
                mConfigName = value;
            }
        }
        public string MuiFileName
        {
            get
            {
                // Same rule as ConfigFileName with the .mui extension. The Config setter uses this
                // when LocalsFileName is empty.
                return (string.IsNullOrEmpty(mMuiName)) ? Path.Combine(LoadedFromDirectory, string.Format("{0}.mui", Name)) : mMuiName;
            }
            set
            {
                mMuiName = value;
            }
        }
        public string LoadedFromDirectory
        {
            get
            {
                return myDir;
            }
            set
            {
                myDir = value;
            }
        }
        public virtual object Config
        {
            get
            {
                // Caption is refreshed from the button first, so a caption changed on the button
                // is what callers get. Without a button it falls back to the name.
                if (config == null)
                    config = new OfficePluginConfig();
                try
                {
                    config.Caption = this.Menu_Item.Caption;
                }
                catch
                {
                    try
                    {
                        config.Caption = this.Name;
                    }
                    catch
                    {
                        try
                        {
                            config.Caption = "???";
                        }
                        catch
                        {
                            this.ShowMsg("XEPHЯ");
                        }
                    }
                }
                try
                {
                    return config;
                }
                catch
                {
                    this.ShowMsg("XEPHЯ");
                    return config;
                }
            }
            set
            {
                // Anything other than an OfficePluginConfig throws InvalidCastException; null
                // throws on the next line.
                config = (OfficePluginConfig)value;
                // A stored caption wins over the button's. Both branches need the button, so set
                // Config only after attaching.
                if (!string.IsNullOrEmpty(config.Caption))
                    this.Menu_Item.Caption = config.Caption;
                else
                    config.Caption = this.Menu_Item.Caption;
                if (string.IsNullOrEmpty(config.LocalsFileName))
                    config.LocalsFileName = MuiFileName;
            }
        }
        #endregion

        #region Msg

        private static string GetFirstString(string[] strings, string str)
        {
            return Dispatcher.GetFirstString(strings, str);
        }

        public Office.MsoBalloonButtonType ShowMsg(string text)
        {
            // The shorter overloads default to an empty caption, an OK button and the information
            // icon.
            return ShowMsg(text, "", Office.MsoButtonSetType.msoButtonSetOK, Office.MsoIconType.msoIconAlertInfo);
        }

        public Office.MsoBalloonButtonType ShowMsg(string text, string caption)
        {
            return ShowMsg(text, caption, Office.MsoButtonSetType.msoButtonSetOK, Office.MsoIconType.msoIconAlertInfo);
        }

        public Office.MsoBalloonButtonType ShowMsg(string text, string caption, Office.MsoButtonSetType buttons)
        {
            return ShowMsg(text, caption, buttons, Office.MsoIconType.msoIconAlertInfo);
        }

        /// <summary>
        /// Uses the host's Office Assistant by late binding when it exists, otherwise a MessageBox.
        /// The assistant's visibility is restored afterwards. The result is the button pressed, or
        /// OK when the assistant failed.
        /// </summary>
        public Office.MsoBalloonButtonType ShowMsg(string text, string caption, Office.MsoButtonSetType buttons, Office.MsoIconType icon)
        {
            Microsoft.Office.Core.Assistant MyOfficeAssistant = null;
            bool wasVisible = false;
            MsoBalloonButtonType result = MsoBalloonButtonType.msoBalloonButtonOK;

            // This read fails, and a MessageBox is used instead, when no host is attached or the
            // host has no Assistant property.
            try { MyOfficeAssistant = (Microsoft.Office.Core.Assistant)oApp.GetType().InvokeMember("Assistant", BindingFlags.GetProperty, null, oApp, null); }
            catch
            { };

            if (MyOfficeAssistant == null)
            {
                result = forms2msoResult(MessageBox.Show(text, caption,
                    mso2formsButtons(buttons),
                    mso2formsIcon(icon),
                    MessageBoxDefaultButton.Button1
                    ));
            }
            else
            {
                try
                {
                    wasVisible = MyOfficeAssistant.Visible;
                    // Showing the assistant can fail without an error, so Visible is read back
                    // before a balloon is used.
                    MyOfficeAssistant.Visible = true;
                    if (MyOfficeAssistant.Visible)
                    {
                        Microsoft.Office.Core.Balloon balloon = MyOfficeAssistant.NewBalloon;
                        balloon.Heading = caption;
                        balloon.Text = text;
                        balloon.Button = buttons;
                        balloon.Icon = icon;
                        // Modal mode makes Show wait and return the button that was pressed.
                        balloon.Mode = MsoModeType.msoModeModal;
                        result = balloon.Show();
                    }
                    else
                    {
                        result = forms2msoResult(MessageBox.Show(text, caption,
                            mso2formsButtons(buttons),
                            mso2formsIcon(icon),
                            MessageBoxDefaultButton.Button1
                            ));
                    }
                    MyOfficeAssistant.Visible = wasVisible;
                }
                catch (Exception ex)
                {
                    // The error text is shown, and result keeps whatever value it held.
                    MessageBox.Show(ex.ToString(), "Assistant");
                }
            }

            return result;
        }

        /// <summary>
        /// The balloon button of the message box button pressed.
        /// </summary>
        private MsoBalloonButtonType forms2msoResult(DialogResult dr)
        {
            // OK, None and any value not listed all map to OK.
            switch (dr)
            {
                case DialogResult.Cancel: return MsoBalloonButtonType.msoBalloonButtonCancel;
                case DialogResult.Yes: return MsoBalloonButtonType.msoBalloonButtonYes;
                case DialogResult.No: return MsoBalloonButtonType.msoBalloonButtonNo;
                case DialogResult.Abort: return MsoBalloonButtonType.msoBalloonButtonAbort;
                case DialogResult.Retry: return MsoBalloonButtonType.msoBalloonButtonRetry;
                case DialogResult.Ignore: return MsoBalloonButtonType.msoBalloonButtonIgnore;
                default: return MsoBalloonButtonType.msoBalloonButtonOK;
            }
        }

        private MessageBoxIcon mso2formsIcon(Microsoft.Office.Core.MsoIconType msoI)
        {
            switch (msoI)
            {
                case MsoIconType.msoIconAlert: return MessageBoxIcon.Warning;
                case MsoIconType.msoIconAlertCritical: return MessageBoxIcon.Stop;
                // Both Info and Tip become the asterisk icon.
                case MsoIconType.msoIconAlertInfo: return MessageBoxIcon.Asterisk;
                case MsoIconType.msoIconAlertQuery: return MessageBoxIcon.Question;
                case MsoIconType.msoIconAlertWarning: return MessageBoxIcon.Exclamation;
                case MsoIconType.msoIconNone: return MessageBoxIcon.None;
                case MsoIconType.msoIconTip: return MessageBoxIcon.Asterisk;
                default: return MessageBoxIcon.None;
            }
        }

        private MessageBoxButtons mso2formsButtons(Microsoft.Office.Core.MsoButtonSetType msoB)
        {
            switch (msoB)
            {
                case MsoButtonSetType.msoButtonSetAbortRetryIgnore: return MessageBoxButtons.AbortRetryIgnore;
                // Sets with no MessageBox counterpart map to one with the same number of buttons.
                // For example, Back/Next/Close shows Yes/No/Cancel, so pressing Yes returns
                // msoBalloonButtonYes rather than a Back or Next value.
                case MsoButtonSetType.msoButtonSetBackClose: return MessageBoxButtons.RetryCancel;
                case MsoButtonSetType.msoButtonSetBackNextClose: return MessageBoxButtons.YesNoCancel;
                case MsoButtonSetType.msoButtonSetBackNextSnooze: return MessageBoxButtons.YesNoCancel;
                case MsoButtonSetType.msoButtonSetCancel: return MessageBoxButtons.OKCancel;
                case MsoButtonSetType.msoButtonSetNextClose: return MessageBoxButtons.OKCancel;
                case MsoButtonSetType.msoButtonSetNone: return MessageBoxButtons.OK;
                case MsoButtonSetType.msoButtonSetOK: return MessageBoxButtons.OK;
                case MsoButtonSetType.msoButtonSetOkCancel: return MessageBoxButtons.OKCancel;
                case MsoButtonSetType.msoButtonSetRetryCancel: return MessageBoxButtons.RetryCancel;
                case MsoButtonSetType.msoButtonSetSearchClose: return MessageBoxButtons.RetryCancel;
                case MsoButtonSetType.msoButtonSetTipsOptionsClose: return MessageBoxButtons.OKCancel;
                case MsoButtonSetType.msoButtonSetYesAllNoCancel: return MessageBoxButtons.YesNoCancel;
                case MsoButtonSetType.msoButtonSetYesNo: return MessageBoxButtons.YesNo;
                case MsoButtonSetType.msoButtonSetYesNoCancel: return MessageBoxButtons.YesNoCancel;
                default: return MessageBoxButtons.OK;
            }
        }

        #endregion

    }
}
