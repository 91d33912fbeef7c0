' Provides a Windows Forms dialog for forwarding settings: it lists the Outlook MAPI address
' lists, shows the entries of the chosen list in a DataGrid, and lets the user copy an entry's
' address into a recipients text box. The Olk constructor fills the list control and selects its
' first item, which raises SelectedIndexChanged and loads the grid, so the namespace and the table
' must exist before that selection. Callers exchange settings through string properties:
' recipients as a semicolon-joined list and picture extensions as a comma-joined list, each split
' back into sorted text-box lines when set. Labels and tooltips are translated from a resource
' file when MuiFileName is assigned.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Reflection

Imports GalsaVio.Globalization
Imports Microsoft.Office.Interop.Outlook


Public Class FWform

    ''' <summary>
    ''' Kept after construction so the selection handler can look up an address list again by its
    ''' name.
    ''' </summary>
    Private NmSpace As [NameSpace]
    ''' <summary>
    ''' Holds the entries of the selected address list with two string columns, Address first, so
    ''' grid column 0 is the address that AddAddress reads; it is cleared and refilled on every
    ''' selection.
    ''' </summary>
    Private AddressEntriesTable As DataTable

    Public Sub New(ByVal Olk As Microsoft.Office.Interop.Outlook.Application)
        Me.New()

        ' overiddes InitializeMe values
        If Not String.IsNullOrEmpty(m_MuifileName) Then LocalizeMe()

        AddressEntriesTable = New DataTable("AddressEntries")
        AddressEntriesTable.Columns.Add("Address", GetType(String))
        AddressEntriesTable.Columns.Add("Name", GetType(String))

        NmSpace = Olk.GetNamespace("MAPI")

        'get all Outlook address lists
        Dim AddressList As AddressList
        For Each AddressList In NmSpace.AddressLists
            AddressLists.Items.Add(AddressList.Name)
        Next

        ' Setting index 0 raises SelectedIndexChanged, which fills the grid, so this must come
        ' after NmSpace and AddressEntriesTable are set.
        AddressLists.SelectedIndex = 0

    End Sub

#Region " données traduisibles "

    'complément au global.res standard
    Public Sub LocalizeMe()

        ' Every caption and tooltip below is read by key from this Globalizer, chosen by the
        ' current culture's LCID and the resource file name.
        Dim grm As Globalizer = Globalizer.GetInstance(System.Globalization.CultureInfo.CurrentCulture.LCID, m_MuifileName)

        Me.Text = grm("FormCaption")

        Me.SelAddrsLabel.Text = grm("SelectAddrs.Text")
        Me.toolTip.SetToolTip(Me.AddressLists, grm("SelectAddrs.Tooltip"))

        Me.RecipsLabel.Text = grm("RecipsAddrs.Text")
        Me.toolTip.SetToolTip(Me.RecipientsList, grm("RecipsAddrs.Tooltip"))

        Me.RemoveCheckBox.Text = grm("OlkFwd.GalsaVio.Off2k7.FwConfig.RemovePictures")
        Me.toolTip.SetToolTip(Me.RemoveCheckBox, grm("OlkFwd.GalsaVio.Off2k7.FwConfig.RemovePicturesDescription"))

        Me.MarkReadCheckBox.Text = grm("OlkFwd.GalsaVio.Off2k7.FwConfig.MarkRead")
        Me.toolTip.SetToolTip(Me.MarkReadCheckBox, grm("OlkFwd.GalsaVio.Off2k7.FwConfig.MarkReadDescription"))

        Me.RemTypesLabel.Text = grm("RemTypesLabel.Text")
        Me.toolTip.SetToolTip(Me.PictureExtList, grm("RemTypesLabel.Description"))

        Me.ClearButton.Text = grm("ClearButton.Text")
        Me.toolTip.SetToolTip(Me.ClearButton, grm("ClearButton.Description"))

        Me.AddButton.Text = grm("AddButton.Text")
        Me.toolTip.SetToolTip(Me.AddButton, grm("AddButton.Description"))

        Me.CaNcebutton.Text = grm("CancelButton.Text")
        Me.toolTip.SetToolTip(Me.CaNcebutton, grm("CancelButton.Description"))

        Me.OKbutton.Text = grm("OkButton.Text")
        Me.toolTip.SetToolTip(Me.OKbutton, grm("OkButton.Description"))


    End Sub
#End Region

    Public Sub New()
        MyBase.New()

        ' Conserve la conformité entre les instances par défaut du Form
        ' et les variables locales.
        m_MuifileName = Nothing

        'Cet appel requis par le Concepteur Windows Form.
        InitializeComponent()

    End Sub

#Region " custom properties "

#Region " MultiLanguage "

    ''' <summary>
    ''' Nothing until a file name is assigned; the setter applies the translations at once.
    ''' </summary>
    Private m_MuifileName As String

    Public Property MuiFileName() As String
        Get
            Return m_MuifileName
        End Get
        Set(ByVal Value As String)
            m_MuifileName = Value
            LocalizeMe()
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Reads the recipient lines through AddressList, trims each and joins the non-blank ones with
    ''' semicolons; lines {" a@x ", "", "b@y"} give ";a@x;b@y", and Substring(1) drops the leading
    ''' separator to return "a@x;b@y". With no non-blank line it returns Nothing.
    ''' </summary>
    Public Property Address() As String
        Get
            If AddressList Is Nothing Then Return Nothing

            Dim CodedAddrs As String = String.Empty
            Dim DecodedAddr As String

            For Each DecodedAddr In AddressList
                If DecodedAddr.Trim <> String.Empty Then CodedAddrs &= ";" & DecodedAddr.Trim
            Next

            If CodedAddrs <> String.Empty Then
                Return CodedAddrs.Substring(1)
            Else
                Return Nothing
            End If

        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                Me.AddressList = New String() {""}
            Else
                ' Both commas and semicolons separate addresses, so "b@y,a@x" becomes {"b@y",
                ' "a@x"}; pieces are not trimmed here, and the AddressList setter sorts them.
                AddressList = (Value.Split(",;".ToCharArray))
            End If
        End Set
    End Property
    Public Property AddressList() As String()
        Get
            Return Me.RecipientsList.Lines()
        End Get
        Set(ByVal Value As String())
            ' A Nothing array leaves the text box unchanged; Array.Sort reorders the given array
            ' in place, so the caller's array is sorted as well.
            If Value Is Nothing Then Exit Property

            'sort address list, just in case
            Array.Sort(Value)

            Me.RecipientsList.Lines = Value
        End Set
    End Property
    Public Property ExtensionsList() As String
        Get
            Dim CodedList As String = String.Empty
            Dim DecodedExt As String
            Dim Extension As String

            ' Same scheme as Address but joined with commas: lines {" jpg", "gif", " "} give
            ' "jpg,gif", or Nothing when every line is blank.
            For Each Extension In PictureExtList.Lines
                DecodedExt = Extension.Trim
                If DecodedExt <> String.Empty Then CodedList &= "," & DecodedExt
            Next
            If CodedList <> String.Empty Then
                Return CodedList.Substring(1)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As String)
            ' Nothing unchecks the removal box but keeps the current lines; an empty string
            ' changes nothing; any other value is split on commas, sorted into the text box and
            ' checks the box.
            If Value Is Nothing Then
                Me.RemoveCheckBox.Checked = False
            ElseIf Value <> String.Empty Then
                Dim ExtList() As String = Value.Split(",".ToCharArray)
                Array.Sort(ExtList)
                PictureExtList.Lines = ExtList
                Me.RemoveCheckBox.Checked = True
            End If
        End Set
    End Property
    Public Property RemoveAttachments() As Boolean
        Get
            ' And evaluates both sides, so ExtensionsList is always rebuilt; the result is True
            ' only when the box is checked and at least one non-blank extension line exists.
            Return RemoveCheckBox.Checked And (Not Me.ExtensionsList Is Nothing)
        End Get
        Set(ByVal Value As Boolean)
            RemoveCheckBox.Checked = Value
        End Set
    End Property
    Public Property MarkAsRead() As Boolean
        Get
            Return MarkReadCheckBox.Checked
        End Get
        Set(ByVal Value As Boolean)
            MarkReadCheckBox.Checked = Value
        End Set
    End Property

#End Region

#Region " custom event handlers "

    Private Sub AddressLists_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddressLists.SelectedIndexChanged
        Dim AddressEntry As Microsoft.Office.Interop.Outlook.AddressEntry
        Dim AddressEntryLine As DataRow

        ' Mono's DataGrid takes no new current row once its bound table has been cleared, so the
        ' grid lets go of the table while it is refilled.
        AddressEntries.DataSource = Nothing
        AddressEntriesTable.Clear()

        ' The selected item is the list name added in the constructor, and Outlook's AddressLists
        ' collection is indexed here by that name.
        For Each AddressEntry In NmSpace.AddressLists(AddressLists.Items(AddressLists.SelectedIndex)).AddressEntries

            AddressEntryLine = AddressEntriesTable.NewRow()

            AddressEntryLine.Item("Address") = AddressEntry.Address
            AddressEntryLine.Item("Name") = AddressEntry.Name
            AddressEntriesTable.Rows.Add(AddressEntryLine)
        Next

        AddressEntries.DataSource = AddressEntriesTable

        'Dbgrid resize membre non expose
        Dim DgAutoResize As MethodInfo = GetType(DataGrid).GetMethod("ColAutoResize", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim i As Integer
        ' Mono's DataGrid has no ColAutoResize: the columns keep their widths there.
        If DgAutoResize IsNot Nothing Then
        ' ColAutoResize takes a column index, so it is called with 0 and 1 for the table's two
        ' columns.
        For i = 0 To AddressEntriesTable.Columns.Count - 1
            DgAutoResize.Invoke(AddressEntries, New Object() {i})
        Next
        End If

    End Sub

    Private Sub ClearRecipientsList(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearButton.Click
        ' Leaves a single empty line rather than an empty array of lines.
        RecipientsList.Lines = New String() {""}
    End Sub

    Private Sub AddAddress(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddButton.Click
        Dim Recipients As New System.Collections.ArrayList()
        Dim Recipient As String
        Dim Recips() As String

        ' Empty lines are dropped, but lines holding only spaces are kept as they are.
        For Each Recipient In RecipientsList.Lines
            If (Recipient <> String.Empty) And (Recipient IsNot Nothing) Then
                Recipients.Add(Recipient)
            End If
        Next

        ' Column 0 is Address, the first column added to the table, so the selected row's address
        ' is appended; an empty list has no current row and adds nothing.
        If AddressEntries.CurrentRowIndex < 0 Then Exit Sub
        Recipients.Add(AddressEntries.Item(AddressEntries.CurrentRowIndex, 0).ToString())

        ' ReDim with Count gives Count + 1 slots, so the last slot shows as an empty trailing
        ' line; two kept lines plus the new one give a four-slot array. It is set to an empty
        ' string, as Mono's TextBox takes no Nothing among its lines.
        ReDim Recips(Recipients.Count)      'redim dynamic array without preserving data
        ' ToArray(GetType(String)) yields a String array that fills slots 0 to Count - 1, leaving
        ' only the last slot to set.
        Recipients.ToArray(GetType(String)).CopyTo(Recips, 0)
        Recips(Recipients.Count) = String.Empty

        RecipientsList.Lines = Recips

    End Sub

    Private Sub AddressEntries_Navigate(ByVal sender As Object, ByVal ne As System.Windows.Forms.NavigateEventArgs) Handles AddressEntries.Navigate
        ' After the grid navigates, the current row is selected again so AddAddress reads the row
        ' the user sees highlighted.
        AddressEntries.Select(AddressEntries.CurrentRowIndex)
    End Sub

#End Region

End Class
