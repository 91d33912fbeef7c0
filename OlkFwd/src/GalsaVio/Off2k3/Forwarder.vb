' Forwards the mail items selected in the active Outlook explorer to one address string,
' optionally deleting attachments by file extension and marking the originals read. DoAction shows
' a settings dialog; on OK the choices are copied into the plugin's fields and into a serializable
' FwConfig, which is saved before any message is sent. RestoreConfig and the Config setter copy
' the other way, from FwConfig into the fields, so both sides stay in step. Only selected items
' whose late-bound Class is olMail are forwarded.
Option Strict On

Imports System.Windows.Forms

Imports GalsaVio.Office2003
Imports Microsoft.Office.Interop.Outlook

Namespace GalsaVio.Off2k3
<PlugName("&Forward eMail[s]"), PlugDescr("Forward messages")> _
Public Class Forwarder : Inherits outlookPlugin
	Dim call1st As Boolean = True
	Dim WhereToSend As String = ""
	Dim MarkRead As Boolean = True
	Dim RemovePictures As Boolean = True
	Dim Pictures As String = "gif,jpg,jpeg"

	''' <summary>
	''' Created once and reused, so after the first run it keeps its own values; settings loaded
	''' later through Config or RestoreConfig do not reach it.
	''' </summary>
	Dim param As FWform = Nothing
	Dim cfg As New FwConfig

	Public Overrides Sub DoAction()
		ForwardList()
	End Sub

	Public Sub ForwardList()
		Dim fwd As Integer = 0

		Try

			If param Is Nothing Then
				param = New FWform(outlook)
				param.Address = WhereToSend
				param.ExtensionsList = Pictures
				param.MarkAsRead = MarkRead
				param.RemoveAttachments = RemovePictures
			End If
			Dim res As Integer
			res = param.ShowDialog()
			' On cancel the fields and the saved configuration stay as they were.
			If res <> DialogResult.OK Then
				Exit Sub
			End If
			WhereToSend = param.Address
			RemovePictures = param.RemoveAttachments
			Pictures = param.ExtensionsList
			MarkRead = param.MarkAsRead
			cfg.MarkRead = MarkRead
			cfg.RemovePictures = RemovePictures
			cfg.Pictures = Pictures
			cfg.WhereToSend = WhereToSend
			SaveConfig()

			Dim i As Integer

			Dim MItem As Object
			Dim cls As OlObjectClass
			' Selection is a 1-based COM collection. For example, two mails and one meeting
			' request selected gives fwd = 2.
			For i = 1 To outlook.ActiveExplorer().Selection.Count
				MItem = outlook.ActiveExplorer().Selection.Item(i)
				' Class is read late-bound because the item is typed Object; casting a non-mail
				' item to MailItem first would throw.
				cls = CType(MItem.GetType.InvokeMember("Class", System.Reflection.BindingFlags.GetProperty, Nothing, MItem, Nothing), OlObjectClass)
				If cls = OlObjectClass.olMail Then
					ForwardItem(CType(outlook.ActiveExplorer().Selection.Item(i), MailItem), WhereToSend)
					fwd = fwd + 1
				End If
			Next i
			If (fwd > 0) Then
				Me.ShowMsg("Finished", "Forwarding of " + fwd.ToString + " messages", Microsoft.Office.Core.MsoButtonSetType.msoButtonSetOK, Microsoft.Office.Core.MsoIconType.msoIconAlertInfo)
			Else
				Me.ShowMsg("Finished", "Nothing to do", Microsoft.Office.Core.MsoButtonSetType.msoButtonSetOK, Microsoft.Office.Core.MsoIconType.msoIconAlertInfo)

			End If

		Catch ex As Exception
			MessageBox.Show(ex.ToString, Me.Name)
		End Try

	End Sub

	''' <summary>
	''' The forward gets the original subject and body, an optional attachment purge and the given
	''' recipients. Only a successful send sets the green flag.
	''' </summary>
	Public Sub ForwardItem(ByVal msg As MailItem, ByRef addrTo As String)
		Dim fwdMsg As MailItem
		Try
			fwdMsg = msg.Forward()
			' The sent forward is not kept in Sent Items.
			fwdMsg.DeleteAfterSubmit = True
			fwdMsg.Subject = msg.Subject
			' Rich-text messages are also copied through HTMLBody.
			If msg.BodyFormat = OlBodyFormat.olFormatHTML Or msg.BodyFormat = OlBodyFormat.olFormatRichText Then
				fwdMsg.HTMLBody = msg.HTMLBody
			Else
				fwdMsg.Body = msg.Body
			End If
			If RemovePictures Then
				RemoveAttachedPictures(fwdMsg)
			End If
			fwdMsg.To = addrTo
			fwdMsg.Send()

			msg.FlagIcon = OlFlagIcon.olGreenFlagIcon
		Catch ex As Exception
			Me.ShowMsg(ex.ToString, Me.Name, Microsoft.Office.Core.MsoButtonSetType.msoButtonSetOK, Microsoft.Office.Core.MsoIconType.msoIconAlertCritical)
		End Try
		' Outside the Try, so the original is marked read even when forwarding failed.
		If MarkRead = True Then
			msg.UnRead = False
		End If

	End Sub

	Protected Overrides Sub SaveConfig()
		cfg.SaveTo(Me.ConfigFileName)
	End Sub

	Protected Overrides Sub RestoreConfig()
		' With nothing stored, the config is built from the current field values, e.g.
		' "gif,jpg,jpeg" with both flags True.
		cfg = CType(cfg.RestoreFrom(Me.ConfigFileName), FwConfig)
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
	End Sub

	Overrides Property Config() As Object
		Get
			Return cfg
		End Get

		Set(ByVal Value As Object)
			' Nothing is ignored and the current settings remain.
			If Not Value Is Nothing Then
				cfg = CType(Value, FwConfig)
				MarkRead = cfg.MarkRead
				RemovePictures = cfg.RemovePictures
				Pictures = cfg.Pictures
				WhereToSend = cfg.WhereToSend
				SaveConfig()
			End If
		End Set
	End Property

	Public Sub RemoveAttachedPictures(ByVal msg As MailItem)
		Dim attach As Attachment
		Dim n As Integer
		' Runs backwards because Delete shifts later indexes down; a forward loop would skip the
		' item after each deletion.
		For n = msg.Attachments.Count To 1 Step -1
			attach = msg.Attachments.Item(n)
			Dim ext As String
			Dim exts As String()
			Dim i As Integer
			' Entries are not trimmed: "gif, jpg" yields " jpg", which never matches "photo.jpg".
			' Case is ignored, so "Photo.JPG" matches "jpg".
			exts = Pictures.Split(",".ToCharArray)
			For i = 0 To exts.Length - 1
				ext = exts(i)
				If attach.FileName.ToLower().EndsWith("." + ext.ToLower()) Then
					attach.Delete()
					Exit For
				End If
			Next i
		Next n
	End Sub

End Class

''' <summary>
''' XML-serializable holder for the four forwarding settings: addresses and extensions as elements,
''' the two flags as attributes.
''' </summary>
<Serializable()> _
Public Class FwConfig : Inherits Config

	Private addresses As String
	Private markasread As Boolean
	Private removeattachments As Boolean
	Private exts As String

	''' <summary>
	''' Assigned unchanged to the forward's To field.
	''' </summary>
	<System.Xml.Serialization.XmlElement("addresses"), _
	System.ComponentModel.Description("Semicolon [or comma] separated list of addresses")> _
   Property WhereToSend() As String
		Get
			Return addresses
		End Get
		Set(ByVal Value As String)
			addresses = Value
		End Set
	End Property

	<System.Xml.Serialization.XmlAttribute("markasread"), _
	System.ComponentModel.Description("Mark forwarded message as read")> _
	 Property MarkRead() As Boolean
		Get
			Return markasread
		End Get
		Set(ByVal Value As Boolean)
			markasread = Value
		End Set
	End Property

	<System.Xml.Serialization.XmlAttribute("removeattachments"), _
	System.ComponentModel.Description("Remove attachments")> _
   Property RemovePictures() As Boolean
		Get
			Return removeattachments
		End Get
		Set(ByVal Value As Boolean)
			removeattachments = Value
		End Set
	End Property


	<System.Xml.Serialization.XmlElement("exts"), _
System.ComponentModel.Description("Comma separated list of filename extensions of removed attachments")> _
		 Property Pictures() As String
		Get
			Return exts
		End Get
		Set(ByVal Value As String)
			exts = Value
		End Set
	End Property

End Class
End Namespace
