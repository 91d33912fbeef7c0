''' <summary>
''' OlkFwd's Forwarders, started in the stand-in Outlook with the 2003 and the 2007 add-in.
''' </summary>
Public Class ForwarderTests

    ''' <summary>
    ''' Commands run before each test's own commands. They set up three contacts in two address
    ''' lists, two mails and one note. Selections count from 1, so item 3 is the note, and only the
    ''' first mail has attachments: two pictures and a PDF.
    ''' </summary>
    Private Shared ReadOnly Mails As String() = {
        "address Contacts ann@x.org Ann", "address Contacts bob@y.org Bob", "address Global all@z.org All",
        "add mail First | hello | a.jpg b.gif c.pdf", "add mail Second | two", "add note A note"}

    ''' <summary>
    ''' Returns a 2003 add-in host whose config loads plugins from the Plugins folder and deploys
    ''' them as buttons.
    ''' </summary>
    Private Shared Function With2003() As HostRun
        Dim run As New HostRun("Office2003", "Office2003.Plugins.dll")
        run.Write("Office2003.Plugins.config", "<cfg LoadLocally=""true"" LoadDeep=""true"" DeployPluginsIn=""Button""><path>Plugins</path>" &
            "<type>PluginList</type><type>CommandBarControl</type></cfg>")
        Return run
    End Function

    ''' <summary>
    ''' The locally text goes into the attribute unchanged, so callers pass "true" or "false" as a
    ''' string.
    ''' </summary>
    Private Shared Function With2007(Optional ByVal locally As String = "true") As HostRun
        Dim run As New HostRun("Office2007", "Office2007.PluginsFW.dll")
        run.Write("Office2007.PluginsFW.config", "<PlugDispConfig locally=""" & locally & """ deep=""true"" deployIn=""Button""><path>Plugins</path>" &
            "<type>IOfficePlugin</type><type>CommandBarControl</type><runIn>*</runIn><prefix>®!you can remove this file!™</prefix></PlugDispConfig>")
        Return run
    End Function

    ''' <summary>
    ''' Puts the shared setup first and the given commands after it, so every run starts from the
    ''' same mailbox.
    ''' </summary>
    Private Shared Function Commands(ParamArray more As String()) As String()
        Dim all As New List(Of String)(Mails)
        all.AddRange(more)
        Return all.ToArray()
    End Function

    <Fact>
    Public Sub Forward2003SendsTheSelectedMailsToTheChosenRecipients()
        Dim run As HostRun = With2003()
        ' The first list's rows show before any pick. One contact is added from each list, so both
        ' become recipients, joined by a semicolon in the order they were added.
        Dim output As String = run.Run("Outlook", "11.0", Commands("select 1 2 3", "click Forward eMail[s]",
            "select bob@y.org", "press Add", "select Global", "select all@z.org", "press Add", "press OK", "items"))

        Assert.Contains("  Row: ann@x.org | Ann" & vbLf & "  Row: bob@y.org | Bob" & vbLf, output)
        Assert.Contains("  List: Contacts (selected)" & vbLf & "  List: Global" & vbLf, output)
        ' The note is skipped by the class check in the loop, so the count is 2 and not 3.
        Assert.Contains("Forwarding of 2 messages: Finished", output)
        Assert.Contains("1: olMail First [olGreenFlagIcon, read]" & vbLf & "2: olMail Second [olGreenFlagIcon, read]" & vbLf, output)
        ' Only the PDF is left on the first mail, because gif and jpg are in the default extension
        ' list.
        Assert.Contains("sent to bob@y.org;all@z.org: First [c.pdf]" & vbLf & "sent to bob@y.org;all@z.org: Second []" & vbLf, output)
        Assert.Contains("<addresses>bob@y.org;all@z.org</addresses>", run.ReadUnicode("Plugins/&Forward eMail[s].config"))

        ' A new run restores the saved settings, so pressing OK alone forwards the second mail to
        ' both saved recipients.
        output = run.Run("Outlook", "11.0", Commands("select 2", "click Forward eMail[s]", "press OK", "items"))
        Assert.Contains("sent to all@z.org;bob@y.org: Second []", output)
    End Sub

    <Fact>
    Public Sub CancelSendsAndSavesNothingAndNoMailIsNothingToDo()
        Dim run As HostRun = With2003()
        ' Cancel leaves ForwardList before the settings are copied or saved. So neither the config
        ' file nor any mail changes.
        Dim output As String = run.Run("Outlook", "11.0", Commands("select 1 2", "click Forward eMail[s]", "select bob@y.org",
            "press Add", "press CaNceL", "items"))

        Assert.DoesNotContain("sent to", output)
        Assert.Contains("1: olMail First [olNoFlagIcon, unread]", output)
        Assert.DoesNotContain("bob@y.org", run.ReadUnicode("Plugins/&Forward eMail[s].config"))

        ' Selecting only the note still opens the 2003 form, because this version checks classes
        ' only in the loop. No mail is counted, so "Nothing to do" is shown.
        output = run.Run("Outlook", "11.0", Commands("select 3", "click Forward eMail[s]", "press OK"))
        Assert.Contains("Nothing to do: Finished", output)
    End Sub

    <Fact>
    Public Sub Forward2007UsesItsMuiAndAsksForMailsFirst()
        Dim run As HostRun = With2007()
        ' The first click has nothing selected, and the second has the note first. The 2007 check
        ' on the first item rejects both before a form opens. The third click, with two mails,
        ' shows the window.
        Dim output As String = run.Run("Outlook", "12.0", Commands("click Forward eMails", "select 3 1", "click Forward eMails",
            "select 1 2", "click Forward eMails", "select ann@x.org", "press Add", "press OK", "items"))

        Assert.Contains("Nothing to do: Select the mails to forward first" & vbLf & "Nothing to do: Select the mails to forward first" & vbLf & "[window] Forward eMails" & vbLf, output)
        Assert.Contains("  CheckBox: Drop attachments" & vbLf & "  CheckBox: Mark as read" & vbLf, output)
        Assert.Contains("Forwarding finished: 2 mail(s) forwarded", output)
        Assert.Contains("sent to ann@x.org: First [c.pdf]" & vbLf & "sent to ann@x.org: Second []" & vbLf, output)
        Assert.Contains("<addresses>ann@x.org</addresses>", run.ReadUnicode("Plugins/Forward eMails.config"))
    End Sub

    <Fact>
    Public Sub TheMailContextMenuEntryForwards()
        Dim run As HostRun = With2007()
        ' The note's context menu offers another plugin's entry, while the mail's menu offers
        ' Forward eMails. The add-in registers its entry for mail only.
        Dim output As String = run.Run("Outlook", "12.0", Commands("select 3", "rightclick", "select 2", "rightclick",
            "click Forward eMails", "select Global", "select all@z.org", "press Add", "press OK", "items"))

        Assert.Contains("Context Menu" & vbLf & "  Hello, Outlook [!Button for Hello, Outlook!]" & vbLf &
            "Context Menu" & vbLf & "  Forward eMails [!Button for Forward eMails!]" & vbLf, output)
        Assert.Contains("sent to all@z.org: Second []", output)
    End Sub

    <Theory>
    <InlineData("Office2003", "11.0", "Plugins/&Forward eMail[s].config", "&Forward eMail[s]", "WhereToSend", "Pictures")>
    <InlineData("Office2007", "12.0", "Plugins/Forward eMails.config", "Forward eMails", "Addresses", "Types to drop")>
    Public Sub ConfigureSavesFwConfigForTheNextForward(addIn As String, version As String, config As String, plugin As String, addresses As String, exts As String)
        ' The 2007 add-in keeps its plugins in a separate domain here.
        Dim run As HostRun = If(addIn = "Office2003", With2003(), With2007("false"))
        Dim output As String = run.Run("Outlook", version, Commands("click Configure", "select " & plugin, "show",
            "set WhereToSend all@z.org", "set Pictures pdf", "press OK", "select 1", "click " & plugin.Replace("&", ""), "press OK", "items"))

        ' Before anything is set, the grid shows empty addresses and the default extensions.
        Assert.Contains("    " & addresses & " = " & vbLf, output)
        Assert.Contains("    " & exts & " = gif,jpg,jpeg" & vbLf, output)
        Assert.Contains("<exts>pdf</exts>", run.ReadUnicode(config))
        ' With pdf as the only extension, the PDF is dropped and both pictures stay.
        Assert.Contains("sent to all@z.org: First [a.jpg b.gif]", output)
    End Sub

End Class
