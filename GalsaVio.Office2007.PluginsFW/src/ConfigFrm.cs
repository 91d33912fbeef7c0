/*
 * A settings dialog with three tabs: a property grid for one common settings object, a sorted list
 * of plugin names whose selection shows that plugin's settings object in a second grid, and an
 * about page. Callers set Config and add plugin settings, show the form, then read the dialog
 * result and ValuesChanged. Both grids edit the given objects in place. An edit in either grid
 * sets ValuesChanged; setting Config or adding a plugin clears it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using GalsaVio.Globalization;

namespace GalsaVio.Office2007.PluginsFW
{
    public class ConfigFrm : System.Windows.Forms.Form
    {
        private object config = null;
        private bool valuesChanged = false;
        private string aboutTextLabel = "";
        private Dictionary<string, object> plugins = new Dictionary<string, object>();

        public ConfigFrm(string appName, Globalizer itl, string Caption)
        {
            InitializeComponent();
            // A null or empty caption falls back to the application name.
            if (string.IsNullOrEmpty(Caption)) this.Text = appName;
            else this.Text = Caption;
            this.DispatcherTabPage.Text = itl["commonParams"];
            this.PluginsTabPage.Text    = itl["plugsParams"];
            this.AboutTabPage.Text      = itl["about"];
            this.toolTip.SetToolTip(this.AboutLinkLabel, itl["emailme"]);
            // Shows the localized version word and the first three parts of the assembly version,
            // e.g. 1.2.3. Any failure leaves the designer's placeholder text.
            try { this.VersionLabel.Text = string.Format("{0} {1}", itl["ver"], this.GetType().Assembly.GetName().Version.ToString(3)); }
            catch { }
            // These settings override the designer's, which hide the help pane and the toolbar.
            this.DispatcherPropertyGrid.HelpVisible = true;
            this.DispatcherPropertyGrid.ToolbarVisible = true;
            this.PluginPropertyGrid.HelpVisible = true;
            this.PluginPropertyGrid.ToolbarVisible = true;
        }

        public object Config
        {
            get { return config; }
            set
            {
                config = value;
                this.DispatcherPropertyGrid.SelectedObject = config;
                // A new object counts as a fresh start, so earlier edits no longer mark the form
                // as changed.
                valuesChanged = false;
            }
        }

        public bool ValuesChanged { get { return valuesChanged; } }

        public string AboutTextLabel
        {
            get { return aboutTextLabel; }
            set
            {
                aboutTextLabel = value;
                this.AboutLabel.Text = aboutTextLabel;
            }
        }

        public void ClearPluginList()
        {
            plugins.Clear();
            FillTree();
        }

        public void AddPluginConfig(string PluginName, object PluginConfig)
        {
            // Throws ArgumentException when the name is already present. The name also becomes the
            // tree node text, which is used for the lookup on selection.
            plugins.Add(PluginName, PluginConfig);
            FillTree();
            valuesChanged = false;
        }

        public Dictionary<string, object> PluginConfigs
        {
            get
            {
                // Returns the dictionary itself. Changes made through it don't refresh the tree;
                // only ClearPluginList and AddPluginConfig rebuild it.
                return plugins;
            }
        }

        private void FillTree()
        {
            this.PluginsTreeView.BeginUpdate();
            this.PluginsTreeView.Nodes.Clear();
            foreach (object key in plugins.Keys)
                this.PluginsTreeView.Nodes.Add(new TreeNode(key.ToString()));
            this.PluginsTreeView.EndUpdate();
            // Rebuilding the nodes drops the selection, so the grid is emptied to match.
            this.PluginPropertyGrid.SelectedObject = null;
        }

        private System.Windows.Forms.Button Cancel;
        private System.Windows.Forms.Button Reload;
        private System.Windows.Forms.Button OK;
        private System.Windows.Forms.TabControl MainTabControl;
        private System.Windows.Forms.TabPage DispatcherTabPage;
        private System.Windows.Forms.TabPage PluginsTabPage;
        private System.Windows.Forms.TreeView PluginsTreeView;
        private System.Windows.Forms.PropertyGrid PluginPropertyGrid;
        private System.Windows.Forms.Panel btnpanel;
        private System.Windows.Forms.PropertyGrid DispatcherPropertyGrid;
        private System.Windows.Forms.ToolTip toolTip;
        private System.Windows.Forms.TabPage AboutTabPage;
        private System.Windows.Forms.Label VersionLabel;
        private System.Windows.Forms.LinkLabel AboutLinkLabel;
        private System.Windows.Forms.Label AboutLabel;
        private System.ComponentModel.IContainer components;

        protected override void Dispose( bool disposing )
        {
            if( disposing )
            {
                if(components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose( disposing );
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Designer layout. The constructor replaces the tab captions and grid flags set here. The
        /// grids' selected buttons are placeholders until Config or a tree selection sets them. The
        /// buttons' DialogResult values become the ShowDialog result, with Reload giving Retry.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.btnpanel = new System.Windows.Forms.Panel();
            this.OK = new System.Windows.Forms.Button();
            this.Reload = new System.Windows.Forms.Button();
            this.Cancel = new System.Windows.Forms.Button();
            this.MainTabControl = new System.Windows.Forms.TabControl();
            this.DispatcherTabPage = new System.Windows.Forms.TabPage();
            this.DispatcherPropertyGrid = new System.Windows.Forms.PropertyGrid();
            this.PluginsTabPage = new System.Windows.Forms.TabPage();
            this.PluginPropertyGrid = new System.Windows.Forms.PropertyGrid();
            this.PluginsTreeView = new System.Windows.Forms.TreeView();
            this.toolTip = new System.Windows.Forms.ToolTip(this.components);
            this.AboutTabPage = new System.Windows.Forms.TabPage();
            this.VersionLabel = new System.Windows.Forms.Label();
            this.AboutLinkLabel = new System.Windows.Forms.LinkLabel();
            this.AboutLabel = new System.Windows.Forms.Label();
            this.btnpanel.SuspendLayout();
            this.MainTabControl.SuspendLayout();
            this.DispatcherTabPage.SuspendLayout();
            this.PluginsTabPage.SuspendLayout();
            this.AboutTabPage.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnpanel
            // 
            this.btnpanel.Controls.Add(this.OK);
            this.btnpanel.Controls.Add(this.Reload);
            this.btnpanel.Controls.Add(this.Cancel);
            this.btnpanel.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.btnpanel.Location = new System.Drawing.Point(0, 338);
            this.btnpanel.Name = "btnpanel";
            this.btnpanel.Size = new System.Drawing.Size(352, 40);
            this.btnpanel.TabIndex = 0;
            // 
            // OK
            // 
            this.OK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.OK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.OK.Location = new System.Drawing.Point(272, 8);
            this.OK.Name = "OK";
            this.OK.Size = new System.Drawing.Size(75, 23);
            this.OK.TabIndex = 2;
            this.OK.Text = "OK";
            this.toolTip.SetToolTip(this.OK, "Apply changes");
            // 
            // Reload
            // 
            this.Reload.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.Reload.DialogResult = System.Windows.Forms.DialogResult.Retry;
            this.Reload.Location = new System.Drawing.Point(136, 8);
            this.Reload.Name = "Reload";
            this.Reload.Size = new System.Drawing.Size(75, 23);
            this.Reload.TabIndex = 1;
            this.Reload.Text = "Reload";
            this.toolTip.SetToolTip(this.Reload, "Reload all plugins");
            // 
            // Cancel
            // 
            this.Cancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.Cancel.Location = new System.Drawing.Point(5, 8);
            this.Cancel.Name = "Cancel";
            this.Cancel.Size = new System.Drawing.Size(75, 23);
            this.Cancel.TabIndex = 0;
            this.Cancel.Text = "Cancel";
            this.toolTip.SetToolTip(this.Cancel, "Discard changes");
            // 
            // MainTabControl
            // 
            this.MainTabControl.Controls.Add(this.DispatcherTabPage);
            this.MainTabControl.Controls.Add(this.PluginsTabPage);
            this.MainTabControl.Controls.Add(this.AboutTabPage);
            this.MainTabControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.MainTabControl.Location = new System.Drawing.Point(0, 0);
            this.MainTabControl.Name = "MainTabControl";
            this.MainTabControl.SelectedIndex = 0;
            this.MainTabControl.Size = new System.Drawing.Size(352, 338);
            this.MainTabControl.TabIndex = 1;
            // 
            // DispatcherTabPage
            // 
            this.DispatcherTabPage.Controls.Add(this.DispatcherPropertyGrid);
            this.DispatcherTabPage.Location = new System.Drawing.Point(4, 22);
            this.DispatcherTabPage.Name = "DispatcherTabPage";
            this.DispatcherTabPage.Size = new System.Drawing.Size(344, 312);
            this.DispatcherTabPage.TabIndex = 0;
            this.DispatcherTabPage.Text = "Common";
            // 
            // DispatcherPropertyGrid
            // 
            this.DispatcherPropertyGrid.Dock = System.Windows.Forms.DockStyle.Fill;
            this.DispatcherPropertyGrid.HelpVisible = false;
            this.DispatcherPropertyGrid.LineColor = System.Drawing.SystemColors.ScrollBar;
            this.DispatcherPropertyGrid.Location = new System.Drawing.Point(0, 0);
            this.DispatcherPropertyGrid.Name = "DispatcherPropertyGrid";
            this.DispatcherPropertyGrid.SelectedObject = this.OK;
            this.DispatcherPropertyGrid.Size = new System.Drawing.Size(344, 312);
            this.DispatcherPropertyGrid.TabIndex = 0;
            this.DispatcherPropertyGrid.ToolbarVisible = false;
            this.DispatcherPropertyGrid.ViewBackColor = System.Drawing.Color.GhostWhite;
            this.DispatcherPropertyGrid.PropertyValueChanged += new System.Windows.Forms.PropertyValueChangedEventHandler(this.DispatcherPropertyGrid_PropertyValueChanged);
            // 
            // PluginsTabPage
            // 
            this.PluginsTabPage.Controls.Add(this.PluginPropertyGrid);
            this.PluginsTabPage.Controls.Add(this.PluginsTreeView);
            this.PluginsTabPage.Location = new System.Drawing.Point(4, 22);
            this.PluginsTabPage.Name = "PluginsTabPage";
            this.PluginsTabPage.Size = new System.Drawing.Size(344, 312);
            this.PluginsTabPage.TabIndex = 1;
            this.PluginsTabPage.Text = "Plugins";
            // 
            // PluginPropertyGrid
            // 
            this.PluginPropertyGrid.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.PluginPropertyGrid.LineColor = System.Drawing.SystemColors.ScrollBar;
            this.PluginPropertyGrid.Location = new System.Drawing.Point(0, 96);
            this.PluginPropertyGrid.Name = "PluginPropertyGrid";
            this.PluginPropertyGrid.SelectedObject = this.Cancel;
            this.PluginPropertyGrid.Size = new System.Drawing.Size(344, 216);
            this.PluginPropertyGrid.TabIndex = 1;
            this.PluginPropertyGrid.ViewBackColor = System.Drawing.Color.GhostWhite;
            this.PluginPropertyGrid.PropertyValueChanged += new System.Windows.Forms.PropertyValueChangedEventHandler(this.PluginPropertyGrid_PropertyValueChanged);
            // 
            // PluginsTreeView
            // 
            this.PluginsTreeView.BackColor = System.Drawing.Color.MintCream;
            this.PluginsTreeView.Dock = System.Windows.Forms.DockStyle.Top;
            this.PluginsTreeView.Location = new System.Drawing.Point(0, 0);
            this.PluginsTreeView.Name = "PluginsTreeView";
            this.PluginsTreeView.Size = new System.Drawing.Size(344, 97);
            this.PluginsTreeView.Sorted = true;
            this.PluginsTreeView.TabIndex = 0;
            this.toolTip.SetToolTip(this.PluginsTreeView, "Loaded plugins");
            this.PluginsTreeView.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.PluginsTreeView_AfterSelect);
            // 
            // AboutTabPage
            // 
            this.AboutTabPage.Controls.Add(this.VersionLabel);
            this.AboutTabPage.Controls.Add(this.AboutLinkLabel);
            this.AboutTabPage.Controls.Add(this.AboutLabel);
            this.AboutTabPage.Location = new System.Drawing.Point(4, 22);
            this.AboutTabPage.Name = "AboutTabPage";
            this.AboutTabPage.Size = new System.Drawing.Size(344, 312);
            this.AboutTabPage.TabIndex = 3;
            this.AboutTabPage.Text = "About...";
            this.AboutTabPage.ToolTipText = "!!!";
            // 
            // VersionLabel
            // 
            this.VersionLabel.AutoSize = true;
            this.VersionLabel.Location = new System.Drawing.Point(267, 290);
            this.VersionLabel.Name = "VersionLabel";
            this.VersionLabel.Size = new System.Drawing.Size(58, 13);
            this.VersionLabel.TabIndex = 2;
            this.VersionLabel.Text = "version {0}";
            // 
            // AboutLinkLabel
            // 
            this.AboutLinkLabel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.AboutLinkLabel.AutoSize = true;
            this.AboutLinkLabel.Location = new System.Drawing.Point(8, 290);
            this.AboutLinkLabel.Name = "AboutLinkLabel";
            this.AboutLinkLabel.Size = new System.Drawing.Size(105, 13);
            this.AboutLinkLabel.TabIndex = 1;
            this.AboutLinkLabel.TabStop = true;
            this.AboutLinkLabel.Text = "Developed by GalsaVio";
            this.toolTip.SetToolTip(this.AboutLinkLabel, "Напиши мне письмо\r\nХоть два слова всего...");
            // 
            // AboutLabel
            // 
            this.AboutLabel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.AboutLabel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.AboutLabel.Font = new System.Drawing.Font("Comic Sans MS", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
            this.AboutLabel.ForeColor = System.Drawing.SystemColors.HotTrack;
            this.AboutLabel.Location = new System.Drawing.Point(9, 21);
            this.AboutLabel.Name = "AboutLabel";
            this.AboutLabel.Size = new System.Drawing.Size(318, 61);
            this.AboutLabel.TabIndex = 0;
            this.AboutLabel.Text = "about text";
            this.AboutLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // ConfigFrm
            // 
            this.AcceptButton = this.OK;
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.CancelButton = this.Cancel;
            this.ClientSize = new System.Drawing.Size(352, 378);
            this.Controls.Add(this.MainTabControl);
            this.Controls.Add(this.btnpanel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
            this.Name = "ConfigFrm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Config-$-Frm";
            this.toolTip.SetToolTip(this, "Config");
            this.btnpanel.ResumeLayout(false);
            this.MainTabControl.ResumeLayout(false);
            this.DispatcherTabPage.ResumeLayout(false);
            this.PluginsTabPage.ResumeLayout(false);
            this.AboutTabPage.ResumeLayout(false);
            this.AboutTabPage.PerformLayout();
            this.ResumeLayout(false);

        }
        #endregion

        private void DispatcherPropertyGrid_PropertyValueChanged(object s, PropertyValueChangedEventArgs e)
        {
            valuesChanged = true;
        }

        private void PluginPropertyGrid_PropertyValueChanged(object s, PropertyValueChangedEventArgs e)
        {
            valuesChanged = true;
        }

        private void PluginsTreeView_AfterSelect(object sender, TreeViewEventArgs e)
        {
            // Node text equals the key as it was added, so the lookup finds the plugin. The tree's
            // sorting changes only the display order.
            PluginPropertyGrid.SelectedObject = plugins[e.Node.Text];
        }
    }
}
