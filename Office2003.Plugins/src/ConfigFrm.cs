/*
 * Shows a dialog that edits one settings object and a set of per-plugin settings objects through
 * two property grids, and reports through ValuesChanged whether the user edited any property. The
 * caller assigns Config and calls AddPluginConfig for each plugin. Each addition rebuilds the tree
 * of plugin names, and selecting a name shows that plugin's object in the lower grid. The OK,
 * Reload and Cancel buttons close the dialog with DialogResult OK, Retry and Cancel. Setting
 * Config and adding a plugin both reset the changed flag, so everything should be loaded before
 * the dialog is shown.
 */
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace GalsaVio.Office2003
{
	public class ConfigFrm : System.Windows.Forms.Form
	{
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
    private System.ComponentModel.IContainer components;
		
		private object config = null;
    /// <summary>
    /// Set by either grid's PropertyValueChanged handler. It is reset only by the Config setter and
    /// AddPluginConfig, not by ClearPluginList.
    /// </summary>
    private bool valuesChanged = false;
    private Hashtable plugins = new Hashtable();
    public ConfigFrm()
    {
      //
      // Required for Windows Form Designer support
      //
      InitializeComponent();

      // Must run after InitializeComponent, because the designer turns help and the toolbar off
      // for the common grid and these lines override that.
      DispatcherPropertyGrid.HelpVisible = true;
      DispatcherPropertyGrid.ToolbarVisible = true;
      PluginPropertyGrid.HelpVisible = true;
      PluginPropertyGrid.ToolbarVisible = true;
    }

    public object Config
    {
      get { return config; }
      set
      {
        config = value;
        // Replaces the OK button that the designer assigned to this grid as a placeholder.
        DispatcherPropertyGrid.SelectedObject = config;
        valuesChanged = false;
      }
    }

    public bool ValuesChanged
    {
      get { return valuesChanged; }
    }

    public void ClearPluginList()
    {
      plugins.Clear();
      FillTree();
    }

    public void AddPluginConfig(string PluginName, object PluginConfig)
    {
      // Hashtable.Add throws on a duplicate name or a null name, and then the tree is not refilled
      // and the flag is not reset.
      plugins.Add(PluginName, PluginConfig);
      FillTree();
      valuesChanged = false;
    }

    /// <summary>
    /// Returns the live table, so edits made in the grids land in these same objects.
    /// </summary>
    public Hashtable PluginConfigs
    {
      get { return plugins; }
    }

    private void FillTree()
    {
      PluginsTreeView.BeginUpdate();
      PluginsTreeView.Nodes.Clear();
      // Node text is the key's ToString, and AfterSelect looks the node text up again as a key, so
      // this round trip works because keys are added as strings. The tree is Sorted, so nodes
      // appear in alphabetical order, not the hashtable's order.
      foreach (object obj in plugins.Keys)
        PluginsTreeView.Nodes.Add(new TreeNode(obj.ToString()));
      PluginsTreeView.EndUpdate();
      // Empties the plugin grid, because its previous object may no longer be listed. This also
      // drops the designer's placeholder object.
      PluginPropertyGrid.SelectedObject = null;
    }
		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if(disposing)
			{
				if( components != null )
					components.Dispose();
			}
			base.Dispose(disposing);
		}

		
		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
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
			this.btnpanel.SuspendLayout();
			this.MainTabControl.SuspendLayout();
			this.DispatcherTabPage.SuspendLayout();
			this.PluginsTabPage.SuspendLayout();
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
			this.Cancel.TabIndex = 0;
			this.Cancel.Text = "Cancel";
			this.toolTip.SetToolTip(this.Cancel, "Discard changes");
			// 
			// MainTabControl
			// 
			this.MainTabControl.Controls.Add(this.DispatcherTabPage);
			this.MainTabControl.Controls.Add(this.PluginsTabPage);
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
			this.DispatcherPropertyGrid.CommandsVisibleIfAvailable = true;
			this.DispatcherPropertyGrid.Dock = System.Windows.Forms.DockStyle.Fill;
			this.DispatcherPropertyGrid.HelpVisible = false;
			this.DispatcherPropertyGrid.LargeButtons = false;
			this.DispatcherPropertyGrid.LineColor = System.Drawing.SystemColors.ScrollBar;
			this.DispatcherPropertyGrid.Location = new System.Drawing.Point(0, 0);
			this.DispatcherPropertyGrid.Name = "DispatcherPropertyGrid";
			this.DispatcherPropertyGrid.SelectedObject = this.OK;
			this.DispatcherPropertyGrid.Size = new System.Drawing.Size(344, 312);
			this.DispatcherPropertyGrid.TabIndex = 0;
			this.DispatcherPropertyGrid.Text = "propertyGrid1";
			this.DispatcherPropertyGrid.ToolbarVisible = false;
			this.DispatcherPropertyGrid.ViewBackColor = System.Drawing.Color.GhostWhite;
			this.DispatcherPropertyGrid.ViewForeColor = System.Drawing.SystemColors.WindowText;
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
			this.PluginPropertyGrid.CommandsVisibleIfAvailable = true;
			this.PluginPropertyGrid.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.PluginPropertyGrid.LargeButtons = false;
			this.PluginPropertyGrid.LineColor = System.Drawing.SystemColors.ScrollBar;
			this.PluginPropertyGrid.Location = new System.Drawing.Point(0, 96);
			this.PluginPropertyGrid.Name = "PluginPropertyGrid";
			this.PluginPropertyGrid.SelectedObject = this.Cancel;
			this.PluginPropertyGrid.Size = new System.Drawing.Size(344, 216);
			this.PluginPropertyGrid.TabIndex = 1;
			this.PluginPropertyGrid.Text = "propertyGrid1";
			this.PluginPropertyGrid.ViewBackColor = System.Drawing.Color.GhostWhite;
			this.PluginPropertyGrid.ViewForeColor = System.Drawing.SystemColors.WindowText;
			this.PluginPropertyGrid.PropertyValueChanged += new System.Windows.Forms.PropertyValueChangedEventHandler(this.PluginPropertyGrid_PropertyValueChanged);
			// 
			// PluginsTreeView
			// 
			this.PluginsTreeView.BackColor = System.Drawing.Color.MintCream;
			this.PluginsTreeView.Dock = System.Windows.Forms.DockStyle.Top;
			this.PluginsTreeView.ImageIndex = -1;
			this.PluginsTreeView.Location = new System.Drawing.Point(0, 0);
			this.PluginsTreeView.Name = "PluginsTreeView";
			this.PluginsTreeView.SelectedImageIndex = -1;
			this.PluginsTreeView.Size = new System.Drawing.Size(344, 97);
			this.PluginsTreeView.Sorted = true;
			this.PluginsTreeView.TabIndex = 0;
			this.toolTip.SetToolTip(this.PluginsTreeView, "Loaded plugins");
			this.PluginsTreeView.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.PluginsTreeView_AfterSelect);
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
			this.ResumeLayout(false);

		}
		#endregion

    private void DispatcherPropertyGrid_PropertyValueChanged(object s, System.Windows.Forms.PropertyValueChangedEventArgs e)
    {
      valuesChanged = true;
    }

    private void PluginPropertyGrid_PropertyValueChanged(object s, System.Windows.Forms.PropertyValueChangedEventArgs e)
    {
      valuesChanged = true;
    }

    private void PluginsTreeView_AfterSelect(object sender, System.Windows.Forms.TreeViewEventArgs e)
    {
      // The Hashtable indexer returns null for a missing key, which leaves the grid empty.
      PluginPropertyGrid.SelectedObject = plugins[e.Node.Text];
    }
  }
}
