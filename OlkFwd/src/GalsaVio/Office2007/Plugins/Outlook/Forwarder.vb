' Forwards the mail items selected in the active Outlook explorer to a configured address,
' optionally stripping attachments by file extension and marking the originals as read. DoAction
' calls ForwardList, which seeds an FWform dialog from the plugin's fields, copies the accepted
' values back into those fields and into cfg, saves them, then passes each selected mail item to
' ForwardItem. The settings live twice, in the fields and in the FwConfig held by cfg;
' RestoreConfig, the Config setter and ForwardList each copy one side into the other. FwConfig is
' the XML-serialisable form of those settings.
Imports Ol = Microsoft.Office.Interop.Outlook
Imports office = Microsoft.Office.Core
Imports System.Globalization
Imports GalsaVio.Globalization
Imports GalsaVio.Office2007.PluginsFW

Namespace GalsaVio.Office2007.Plugins.Outlook

    <PlugName("Forward eMails"), PlugDescr("Forward messages")> Public Class Forwarder
        Inherits OutlookPlugin
        Dim call1st As Boolean = True
        Dim LocStrings As Globalizer

        Dim WhereToSend As String = ""
        Dim MarkRead As Boolean = True
        Dim RemovePictures As Boolean = True
        Dim Pictures As String = "gif,jpg,jpeg"
        Dim param As FWform = Nothing
        Dim cfg As FwConfig = New FwConfig

        ''' <summary>
        ''' A non-Nothing App loads the saved settings and adds the command to the mail context
        ''' menu; a Nothing App only writes the current settings out.
        ''' </summary>
        Public Overrides Sub InitializePlugin(ByVal App As Object, ByVal Menu As office.CommandBarControl, ByVal intl As Intl)
            MyBase.InitializePlugin(App, Menu, intl)

            If App IsNot Nothing Then
                LocStrings = Globalizer.GetInstance(CultureInfo.CurrentCulture.LCID, MuiFileName)

                Me.RestoreConfig()
                AddToContextMenu(Ol.OlObjectClass.olMail)
            Else
                Me.SaveConfig()
            End If
        End Sub

        Overrides Sub DoAction()
            ForwardList()
        End Sub

        Protected Sub ForwardList()
            Dim count As Integer = 0, i As Integer, item As Object

            ' Only the first selected item is checked, so a selection that starts with a non-mail
            ' item is refused even if later items are mail.
            If outlook.ActiveExplorer().Selection.Count = 0 OrElse _
                GetItemClass(outlook.ActiveExplorer().Selection(1)) <> Ol.OlObjectClass.olMail Then
                ShowMsg(LocStrings("SelMsg"), LocStrings("NTD"))
                Exit Sub
            End If

            Try

                ' The form is disposed and cleared at the end of a completed run, but the cancel
                ' path exits before that, so a cancelled form is reused with its last values on
                ' the next call.
                If param Is Nothing Then
                    param = New FWform(outlook)

                    param.Address = WhereToSend
                    param.ExtensionsList = Pictures
                    param.MarkAsRead = MarkRead
                    param.RemoveAttachments = RemovePictures
                    param.MuiFileName = MuiFileName
                End If

                i = param.ShowDialog

                ' On cancel nothing is copied back, so neither the fields nor the saved settings
                ' change.
                If i <> DialogResult.OK Then Exit Sub

                WhereToSend = param.Address
                RemovePictures = param.RemoveAttachments
                Pictures = param.ExtensionsList
                MarkRead = param.MarkAsRead

                ' Mirroring the values into cfg is what lets SaveConfig persist the dialog's
                ' choices.
                cfg.MarkRead = MarkRead
                cfg.RemovePictures = RemovePictures
                cfg.Pictures = Pictures
                cfg.WhereToSend = WhereToSend

                SaveConfig()

                ' Non-mail items are skipped, so count holds only what was forwarded; with three
                ' selected items of which two are mail, the message reports 2.
                For i = 1 To outlook.ActiveExplorer.Selection.Count
                    item = outlook.ActiveExplorer.Selection(i)

                    If GetItemClass(item) = Ol.OlObjectClass.olMail Then
                        ForwardItem(item, WhereToSend)
                        count += 1
                    End If
                Next

                If count > 0 Then
                    ShowMsg(String.Format(LocStrings("Forwarding"), count), LocStrings("Finished"), office.MsoButtonSetType.msoButtonSetOK, office.MsoIconType.msoIconAlertInfo)
                Else
                    ShowMsg(LocStrings("Finished"), LocStrings("NTD"), office.MsoButtonSetType.msoButtonSetOK, office.MsoIconType.msoIconAlertInfo)
                End If

            Catch ex As System.Exception
                MessageBox.Show(ex.ToString, Name)
            End Try

            If param IsNot Nothing Then param.Dispose()
            param = Nothing
        End Sub

        ''' <summary>
        ''' Each forward gets its own error report, so one failing item does not stop the loop in
        ''' ForwardList.
        ''' </summary>
        Protected Sub ForwardItem(ByVal msg As Ol.MailItem, ByRef addrTo As String)
            Dim email As Ol.MailItem

            Try
                ' DeleteAfterSubmit keeps the sent copy out of Sent Items, and the original
                ' subject replaces the one Forward produced.
                email = msg.Forward

                email.DeleteAfterSubmit = True
                email.Subject = msg.Subject

                ' HTML and rich-text originals both have their HTMLBody copied; any other format
                ' gets only the plain Body.
                If msg.BodyFormat = Ol.OlBodyFormat.olFormatHTML Or _
                    msg.BodyFormat = Ol.OlBodyFormat.olFormatRichText Then
                    email.HTMLBody = msg.HTMLBody
                Else
                    email.Body = msg.Body
                End If

                If RemovePictures Then RemoveAttachedPictures(email)

                email.To = addrTo
                email.Send()

                ' The green flag is set only if Send returned without an exception.
                msg.FlagIcon = Ol.OlFlagIcon.olGreenFlagIcon

            Catch ex As System.Exception
                ShowMsg(ex.ToString, Name, office.MsoButtonSetType.msoButtonSetOK, office.MsoIconType.msoIconAlertCritical)
            End Try

            ' This sits outside the Try, so the original is marked read even when forwarding
            ' failed.
            If MarkRead Then msg.UnRead = False
        End Sub

        Protected Overrides Sub SaveConfig()
            cfg.SaveTo(ConfigFileName)
        End Sub

        Protected Overrides Sub RestoreConfig()
            ' When nothing is restored, a new FwConfig is filled from the field defaults;
            ' otherwise the loaded values overwrite the fields.
            cfg = cfg.RestoreFrom(ConfigFileName)
            If cfg Is Nothing Then
                cfg = New FwConfig
                cfg.MarkRead = MarkRead
                cfg.RemovePictures = RemovePictures
                cfg.Pictures = Pictures
                cfg.WhereToSend = WhereToSend
            Else
                MarkRead = cfg.MarkRead
                RemovePictures = cfg.RemovePictures
                Pictures = cfg.Pictures
                WhereToSend = cfg.WhereToSend
            End If

            ' An empty LocalsFileName falls back to the plugin's MuiFileName.
            If String.IsNullOrEmpty(cfg.LocalsFileName) Then cfg.LocalsFileName = MuiFileName
        End Sub

        ''' <summary>
        ''' The setter ignores Nothing; any other value must be an FwConfig, is applied to the
        ''' fields and saved at once.
        ''' </summary>
        Public Overrides Property Config() As Object
            Get
                Return cfg
            End Get
            Set(ByVal value As Object)
                If value IsNot Nothing Then
                    cfg = CType(value, FwConfig)

                    MarkRead = cfg.MarkRead
                    RemovePictures = cfg.RemovePictures
                    Pictures = cfg.Pictures
                    WhereToSend = cfg.WhereToSend

                    SaveConfig()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Names are compared against each comma-separated entry of Pictures as given, with no
        ''' trimming.
        ''' </summary>
        Public Sub RemoveAttachedPictures(ByVal msg As Ol.MailItem)
            ' Counts down, as Delete shifts the later attachments to lower positions.
            For n As Integer = msg.Attachments.Count To 1 Step -1
                Dim att As Ol.Attachment = msg.Attachments.Item(n)
                For Each s As String In Pictures.Split(",".ToCharArray)
                    ' The match holds when the name ends in a dot plus the extension: for
                    ' "photo.jpg" and "jpg", ".jpg" is found at index 5 and 9 - (3 + 1) is 5, so
                    ' the attachment is deleted.
                    If att.FileName.LastIndexOf("." & s) = (att.FileName.Length - (s.Length + 1)) Then
                        att.Delete()
                        ' Once the attachment is deleted, no further extensions are tested against
                        ' it.
                        Exit For
                    End If
                Next
            Next
        End Sub

    End Class

    ''' <summary>
    ''' Serialised with addresses and exts as elements and markasread and removeattachments as
    ''' attributes.
    ''' </summary>
    <Serializable()> _
    Public Class FwConfig
        Inherits Config

        Dim addresses As String
        Dim markasread As Boolean
        Dim removeattachments As Boolean
        Dim exts As String

        ''' <summary>
        ''' The stored string is put straight into the forward's To field.
        ''' </summary>
        <Xml.Serialization.XmlElement("addresses")> _
        <System.ComponentModel.Description("Semicolon [or comma] separated list of addresses")> _
        Public Property WhereToSend() As String
            Get
                Return addresses
            End Get
            Set(ByVal value As String)
                addresses = value
            End Set
        End Property

        <Xml.Serialization.XmlAttribute("markasread"), ComponentModel.Description("Mark forwarded message as read")> _
        Public Property MarkRead() As Boolean
            Get
                Return markasread
            End Get
            Set(ByVal value As Boolean)
                markasread = value
            End Set
        End Property

        <Xml.Serialization.XmlAttribute("removeattachments"), ComponentModel.Description("Remove attachments")> _
        Public Property RemovePictures() As Boolean
            Get
                Return removeattachments
            End Get
            Set(ByVal value As Boolean)
                removeattachments = value
            End Set
        End Property

        <Xml.Serialization.XmlElement("exts"), ComponentModel.Description("Comma separated list of filename extensions of removed attachments")> _
        Public Property Pictures() As String
            Get
                Return exts
            End Get
            Set(ByVal value As String)
                exts = value
            End Set
        End Property

    End Class

End Namespace
