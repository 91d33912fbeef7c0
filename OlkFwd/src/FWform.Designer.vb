Partial Class FWform
    Inherits System.Windows.Forms.Form

    'Supprime les ressources utilisées.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents RecipsLabel As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents toolTip As System.Windows.Forms.ToolTip
    Friend WithEvents OKbutton As System.Windows.Forms.Button
    Friend WithEvents CaNcebutton As System.Windows.Forms.Button
    Friend WithEvents RecipientsList As System.Windows.Forms.TextBox
    Friend WithEvents ClearButton As System.Windows.Forms.Button
    Friend WithEvents AddButton As System.Windows.Forms.Button
    Friend WithEvents SelAddrsLabel As System.Windows.Forms.Label
    Friend WithEvents AddressLists As System.Windows.Forms.ComboBox
    Friend WithEvents AddressEntries As System.Windows.Forms.DataGrid
    Friend WithEvents AddressEntriesStyle As System.Windows.Forms.DataGridTableStyle
    Friend WithEvents AEAddress As System.Windows.Forms.DataGridTextBoxColumn
    Friend WithEvents AEName As System.Windows.Forms.DataGridTextBoxColumn
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents RemoveCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents MarkReadCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents RemTypesLabel As System.Windows.Forms.Label
    Friend WithEvents PictureExtList As System.Windows.Forms.TextBox
    'Requis par le concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.RecipsLabel = New System.Windows.Forms.Label
        Me.SelAddrsLabel = New System.Windows.Forms.Label
        Me.AddButton = New System.Windows.Forms.Button
        Me.ClearButton = New System.Windows.Forms.Button
        Me.AddressEntries = New System.Windows.Forms.DataGrid
        Me.AddressEntriesStyle = New System.Windows.Forms.DataGridTableStyle
        Me.AEAddress = New System.Windows.Forms.DataGridTextBoxColumn
        Me.AEName = New System.Windows.Forms.DataGridTextBoxColumn
        Me.AddressLists = New System.Windows.Forms.ComboBox
        Me.RecipientsList = New System.Windows.Forms.TextBox
        Me.toolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.OKbutton = New System.Windows.Forms.Button
        Me.CaNcebutton = New System.Windows.Forms.Button
        Me.RemoveCheckBox = New System.Windows.Forms.CheckBox
        Me.MarkReadCheckBox = New System.Windows.Forms.CheckBox
        Me.PictureExtList = New System.Windows.Forms.TextBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.RemTypesLabel = New System.Windows.Forms.Label
        Me.GroupBox1.SuspendLayout()
        CType(Me.AddressEntries, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.RecipsLabel)
        Me.GroupBox1.Controls.Add(Me.SelAddrsLabel)
        Me.GroupBox1.Controls.Add(Me.AddButton)
        Me.GroupBox1.Controls.Add(Me.ClearButton)
        Me.GroupBox1.Controls.Add(Me.AddressEntries)
        Me.GroupBox1.Controls.Add(Me.AddressLists)
        Me.GroupBox1.Controls.Add(Me.RecipientsList)
        Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Top
        Me.GroupBox1.ForeColor = System.Drawing.Color.RoyalBlue
        Me.GroupBox1.Location = New System.Drawing.Point(2, 2)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(518, 272)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'RecipsLabel
        '
        Me.RecipsLabel.AutoSize = True
        Me.RecipsLabel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.RecipsLabel.Location = New System.Drawing.Point(10, 240)
        Me.RecipsLabel.Name = "RecipsLabel"
        Me.RecipsLabel.Size = New System.Drawing.Size(86, 13)
        Me.RecipsLabel.TabIndex = 8
        Me.RecipsLabel.Text = "List of recipients:"
        Me.RecipsLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SelAddrsLabel
        '
        Me.SelAddrsLabel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.SelAddrsLabel.Location = New System.Drawing.Point(8, 10)
        Me.SelAddrsLabel.Name = "SelAddrsLabel"
        Me.SelAddrsLabel.Size = New System.Drawing.Size(202, 31)
        Me.SelAddrsLabel.TabIndex = 7
        Me.SelAddrsLabel.Text = "Select address[es] and add to list of recipients"
        '
        'AddButton
        '
        Me.AddButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AddButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.AddButton.ForeColor = System.Drawing.SystemColors.ControlText
        Me.AddButton.Location = New System.Drawing.Point(453, 234)
        Me.AddButton.Name = "AddButton"
        Me.AddButton.Size = New System.Drawing.Size(55, 24)
        Me.AddButton.TabIndex = 6
        Me.AddButton.Text = "&Add"
        Me.toolTip.SetToolTip(Me.AddButton, "Add to recipients list")
        '
        'ClearButton
        '
        Me.ClearButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ClearButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.ClearButton.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ClearButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ClearButton.Location = New System.Drawing.Point(372, 234)
        Me.ClearButton.Name = "ClearButton"
        Me.ClearButton.Size = New System.Drawing.Size(64, 24)
        Me.ClearButton.TabIndex = 5
        Me.ClearButton.Text = "&Clear"
        Me.toolTip.SetToolTip(Me.ClearButton, "Clear recipients list")
        '
        'AddressEntries
        '
        Me.AddressEntries.AlternatingBackColor = System.Drawing.Color.LightGray
        Me.AddressEntries.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AddressEntries.BackColor = System.Drawing.Color.DarkGray
        Me.AddressEntries.CaptionBackColor = System.Drawing.Color.White
        Me.AddressEntries.CaptionFont = New System.Drawing.Font("Microsoft Sans Serif", 8.0!)
        Me.AddressEntries.CaptionForeColor = System.Drawing.Color.Navy
        Me.AddressEntries.CaptionVisible = False
        Me.AddressEntries.DataMember = ""
        Me.AddressEntries.ForeColor = System.Drawing.Color.Black
        Me.AddressEntries.GridLineColor = System.Drawing.Color.Black
        Me.AddressEntries.GridLineStyle = System.Windows.Forms.DataGridLineStyle.None
        Me.AddressEntries.HeaderBackColor = System.Drawing.Color.Silver
        Me.AddressEntries.HeaderForeColor = System.Drawing.Color.Black
        Me.AddressEntries.LinkColor = System.Drawing.Color.Navy
        Me.AddressEntries.Location = New System.Drawing.Point(8, 48)
        Me.AddressEntries.Name = "AddressEntries"
        Me.AddressEntries.ParentRowsBackColor = System.Drawing.Color.White
        Me.AddressEntries.ParentRowsForeColor = System.Drawing.Color.Black
        Me.AddressEntries.ParentRowsVisible = False
        Me.AddressEntries.ReadOnly = True
        Me.AddressEntries.RowHeaderWidth = 15
        Me.AddressEntries.SelectionBackColor = System.Drawing.Color.Navy
        Me.AddressEntries.SelectionForeColor = System.Drawing.Color.White
        Me.AddressEntries.Size = New System.Drawing.Size(503, 176)
        Me.AddressEntries.TabIndex = 4
        Me.AddressEntries.TableStyles.AddRange(New System.Windows.Forms.DataGridTableStyle() {Me.AddressEntriesStyle})
        Me.toolTip.SetToolTip(Me.AddressEntries, "Your friends")
        '
        'AddressEntriesStyle
        '
        Me.AddressEntriesStyle.DataGrid = Me.AddressEntries
        Me.AddressEntriesStyle.GridColumnStyles.AddRange(New System.Windows.Forms.DataGridColumnStyle() {Me.AEAddress, Me.AEName})
        Me.AddressEntriesStyle.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.AddressEntriesStyle.MappingName = "AddressEntries"
        Me.AddressEntriesStyle.ReadOnly = True
        Me.AddressEntriesStyle.RowHeaderWidth = 15
        '
        'AEAddress
        '
        Me.AEAddress.Format = ""
        Me.AEAddress.FormatInfo = Nothing
        Me.AEAddress.HeaderText = "Address"
        Me.AEAddress.MappingName = "Address"
        Me.AEAddress.ReadOnly = True
        Me.AEAddress.Width = 150
        '
        'AEName
        '
        Me.AEName.Format = ""
        Me.AEName.FormatInfo = Nothing
        Me.AEName.HeaderText = "Name"
        Me.AEName.MappingName = "Name"
        Me.AEName.Width = 250
        '
        'AddressLists
        '
        Me.AddressLists.Location = New System.Drawing.Point(216, 16)
        Me.AddressLists.Name = "AddressLists"
        Me.AddressLists.Size = New System.Drawing.Size(289, 21)
        Me.AddressLists.Sorted = True
        Me.AddressLists.TabIndex = 3
        Me.AddressLists.Text = "ComboBox1"
        Me.toolTip.SetToolTip(Me.AddressLists, "Select address book")
        '
        'RecipientsList
        '
        Me.RecipientsList.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RecipientsList.Location = New System.Drawing.Point(104, 229)
        Me.RecipientsList.Multiline = True
        Me.RecipientsList.Name = "RecipientsList"
        Me.RecipientsList.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.RecipientsList.Size = New System.Drawing.Size(252, 34)
        Me.RecipientsList.TabIndex = 2
        Me.RecipientsList.Text = "person1@domain1.ext1" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "person2@domain2.ext2"
        Me.toolTip.SetToolTip(Me.RecipientsList, "One or more addresses")
        '
        'OKbutton
        '
        Me.OKbutton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OKbutton.BackColor = System.Drawing.Color.LawnGreen
        Me.OKbutton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OKbutton.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.OKbutton.Location = New System.Drawing.Point(455, 294)
        Me.OKbutton.Name = "OKbutton"
        Me.OKbutton.Size = New System.Drawing.Size(57, 24)
        Me.OKbutton.TabIndex = 4
        Me.OKbutton.Text = "OK"
        Me.toolTip.SetToolTip(Me.OKbutton, "Go!")
        Me.OKbutton.UseVisualStyleBackColor = False
        '
        'CaNcebutton
        '
        Me.CaNcebutton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CaNcebutton.BackColor = System.Drawing.Color.OrangeRed
        Me.CaNcebutton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CaNcebutton.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.CaNcebutton.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CaNcebutton.Location = New System.Drawing.Point(374, 294)
        Me.CaNcebutton.Name = "CaNcebutton"
        Me.CaNcebutton.Size = New System.Drawing.Size(64, 24)
        Me.CaNcebutton.TabIndex = 5
        Me.CaNcebutton.Text = "CaNceL"
        Me.toolTip.SetToolTip(Me.CaNcebutton, "Go away!")
        Me.CaNcebutton.UseVisualStyleBackColor = False
        '
        'RemoveCheckBox
        '
        Me.RemoveCheckBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.RemoveCheckBox.Checked = True
        Me.RemoveCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.RemoveCheckBox.Location = New System.Drawing.Point(8, 12)
        Me.RemoveCheckBox.Name = "RemoveCheckBox"
        Me.RemoveCheckBox.Size = New System.Drawing.Size(130, 24)
        Me.RemoveCheckBox.TabIndex = 3
        Me.RemoveCheckBox.Text = "Remove attachments"
        Me.toolTip.SetToolTip(Me.RemoveCheckBox, "Remove reclame attachments with listed extensions")
        '
        'MarkReadCheckBox
        '
        Me.MarkReadCheckBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.MarkReadCheckBox.Location = New System.Drawing.Point(8, 36)
        Me.MarkReadCheckBox.Name = "MarkReadCheckBox"
        Me.MarkReadCheckBox.Size = New System.Drawing.Size(130, 24)
        Me.MarkReadCheckBox.TabIndex = 4
        Me.MarkReadCheckBox.Text = "Mark as read"
        Me.toolTip.SetToolTip(Me.MarkReadCheckBox, "Mark message as read after forwarding")
        '
        'PictureExtList
        '
        Me.PictureExtList.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PictureExtList.Location = New System.Drawing.Point(288, 15)
        Me.PictureExtList.Multiline = True
        Me.PictureExtList.Name = "PictureExtList"
        Me.PictureExtList.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.PictureExtList.Size = New System.Drawing.Size(64, 51)
        Me.PictureExtList.TabIndex = 11
        Me.PictureExtList.Text = "gif" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "jpeg" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "jpg"
        Me.toolTip.SetToolTip(Me.PictureExtList, "List of file extensions to remove from messages")
        '
        'GroupBox2
        '
        Me.GroupBox2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.GroupBox2.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox2.Controls.Add(Me.PictureExtList)
        Me.GroupBox2.Controls.Add(Me.RemTypesLabel)
        Me.GroupBox2.Controls.Add(Me.RemoveCheckBox)
        Me.GroupBox2.Controls.Add(Me.MarkReadCheckBox)
        Me.GroupBox2.Location = New System.Drawing.Point(2, 270)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(360, 72)
        Me.GroupBox2.TabIndex = 10
        Me.GroupBox2.TabStop = False
        '
        'RemTypesLabel
        '
        Me.RemTypesLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RemTypesLabel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.RemTypesLabel.Location = New System.Drawing.Point(155, 15)
        Me.RemTypesLabel.Name = "RemTypesLabel"
        Me.RemTypesLabel.Size = New System.Drawing.Size(127, 51)
        Me.RemTypesLabel.TabIndex = 10
        Me.RemTypesLabel.Text = "List of removed fileTypes:"
        Me.RemTypesLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FWform
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(522, 346)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.CaNcebutton)
        Me.Controls.Add(Me.OKbutton)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "FWform"
        Me.Padding = New System.Windows.Forms.Padding(2)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Forwarding message[s]"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.AddressEntries, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
