' Stand-in for Redemption's RDOMail/RDOMail2 and the collections hanging off a message
' (RDORecipients, RDOAddressEntry, RDOAttachments, RDOUserProperties, RDOCategories), reading and
' writing one .eml file of the store (header names are listed in MailStore.vb).
Imports System.Text.RegularExpressions

Namespace Redemption
	Public Class RDOMail
		Friend ReadOnly m_session As RDOSession
		Friend m_folder As RDOFolder
		Friend m_file As String
		Private ReadOnly H As New List(Of String())
		Private m_body As String = ""
		Private m_recips As RDORecipients
		Private m_atts As RDOAttachments
		Private m_props As RDOUserProperties
		Private m_origin As RDOMail
		Private m_verb As Integer

		Friend Sub New(s As RDOSession, folder As RDOFolder, file As String)
			m_session = s
			m_folder = folder
			m_file = file
			If file IsNot Nothing Then
				ReadEml(file, H, m_body)
			Else
				SetH("X-Creation-Time", FormatDate(Now))
			End If
		End Sub

#Region "Headers"
		Friend Function GetH(name As String) As String
			Dim h = Me.H.FirstOrDefault(Function(x) String.Equals(x(0), name, StringComparison.OrdinalIgnoreCase))
			Return If(h Is Nothing, "", h(1))
		End Function
		Friend Function GetAllH(name As String) As List(Of String)
			Return H.Where(Function(x) String.Equals(x(0), name, StringComparison.OrdinalIgnoreCase)).Select(Function(x) x(1)).ToList()
		End Function
		Friend Sub SetAllH(name As String, values As IEnumerable(Of String))
			Dim at = H.FindIndex(Function(x) String.Equals(x(0), name, StringComparison.OrdinalIgnoreCase))
			H.RemoveAll(Function(x) String.Equals(x(0), name, StringComparison.OrdinalIgnoreCase))
			If at < 0 Then at = H.Count
			H.InsertRange(at, values.Where(Function(v) v <> "").Select(Function(v) New String() {name, v}))
		End Sub
		Friend Sub SetH(name As String, value As String)
			SetAllH(name, {If(value, "")})
		End Sub
		''' <summary>Sets a header and writes it to the file at once (MAPI sets these flags without Save).</summary>
		Private Sub SetNow(name As String, value As String)
			SetH(name, value)
			If m_file Is Nothing OrElse Not IO.File.Exists(m_file) Then Return
			Dim onDisk As New RDOMail(m_session, m_folder, m_file)
			onDisk.SetH(name, value)
			WriteEml(m_file, onDisk.H, onDisk.m_body)
		End Sub
		Private Function IntH(name As String, fallback As Integer) As Integer
			Dim v As Integer
			Return If(Integer.TryParse(GetH(name), v), v, fallback)
		End Function
#End Region

		Public ReadOnly Property Session As RDOSession
			Get
				Return m_session
			End Get
		End Property
		Public ReadOnly Property EntryID As String
			Get
				Return If(m_file Is Nothing, "", ToHex(m_folder.Rel & "\" & Path.GetFileName(m_file)))
			End Get
		End Property
		Public Property Subject As String
			Get
				Return GetH("Subject")
			End Get
			Set(value As String)
				SetH("Subject", value)
			End Set
		End Property
		Public Property Body As String
			Get
				Return m_body
			End Get
			Set(value As String)
				m_body = If(value, "")
			End Set
		End Property
		Public Property HTMLBody As String
			Get
				Return "<html><body>" & Net.WebUtility.HtmlEncode(m_body).Replace(vbCrLf, "<br>") & "</body></html>"
			End Get
			Set(value As String)
				m_body = Net.WebUtility.HtmlDecode(Regex.Replace(Regex.Replace(value, "<br\s*/?>", vbCrLf, RegexOptions.IgnoreCase), "<[^>]*>", ""))
			End Set
		End Property
		Public Property RTFBody As String
			Get
				Return m_body
			End Get
			Set(value As String)
				m_body = value
			End Set
		End Property
		''' <summary>Messages in the store are plain text.</summary>
		Public Property BodyFormat As Integer
			Get
				' The setter below ignores its value, so the format never changes; in Redemption,
				' setting BodyFormat converts the message body to that format.
				Return rdoBodyFormat.olFormatPlain
			End Get
			Set(value As Integer)
			End Set
		End Property
		Public Property MessageClass As String
			Get
				Dim c = GetH("X-Message-Class")
				Return If(c = "", "IPM.Note", c)
			End Get
			Set(value As String)
				SetH("X-Message-Class", value)
			End Set
		End Property
		Public ReadOnly Property Type As String
			Get
				Return MessageClass
			End Get
		End Property

		Private Function RecipientLine(type As Integer) As String
			If m_recips Is Nothing Then Return GetH({"", "To", "Cc", "Bcc"}(type))
			Return String.Join(", ", m_recips.Cast(Of RDORecipient).Where(Function(r) r.Type = type).Select(Function(r) FormatAddress(r.Name, r.Address)))
		End Function
		Private Sub SetRecipientLine(type As Integer, value As String)
			FlushRecipients()
			SetH({"", "To", "Cc", "Bcc"}(type), value)
			m_recips = Nothing
		End Sub
		Public Property [To] As String
			Get
				Return RecipientLine(1)
			End Get
			Set(value As String)
				SetRecipientLine(1, value)
			End Set
		End Property
		Public Property CC As String
			Get
				Return RecipientLine(2)
			End Get
			Set(value As String)
				SetRecipientLine(2, value)
			End Set
		End Property
		Public Property BCC As String
			Get
				Return RecipientLine(3)
			End Get
			Set(value As String)
				SetRecipientLine(3, value)
			End Set
		End Property

		Private Function FromPair() As String()
			Dim a = ParseAddresses(GetH("From"))
			Return If(a.Count = 0, {"", ""}, a(0))
		End Function
		Public ReadOnly Property SenderName As String
			Get
				Return FromPair()(0)
			End Get
		End Property
		Public ReadOnly Property SenderEmailAddress As String
			Get
				Return FromPair()(1)
			End Get
		End Property
		Public ReadOnly Property Sender As RDOAddressEntry
			Get
				Dim f = FromPair()
				Return If(f(0) = "" AndAlso f(1) = "", Nothing, New RDOAddressEntry(f(0), f(1)))
			End Get
		End Property
		Private Function BehalfPair() As String()
			Dim a = ParseAddresses(GetH("X-Sent-On-Behalf-Of"))
			Return If(a.Count = 0, FromPair(), a(0))
		End Function
		Public ReadOnly Property SentOnBehalfOfName As String
			Get
				Return BehalfPair()(0)
			End Get
		End Property
		Public ReadOnly Property SentOnBehalfOfEmailAddress As String
			Get
				Return BehalfPair()(1)
			End Get
		End Property

		Public ReadOnly Property SentOn As Date
			Get
				Return ParseDate(GetH("Date"), NoDate)
			End Get
		End Property
		''' <summary>X-Received-Time; a message without it (one you sent) gives its Date.</summary>
		Public ReadOnly Property ReceivedTime As Date
			Get
				Return ParseDate(GetH("X-Received-Time"), SentOn)
			End Get
		End Property
		''' <summary>Empty for a message you sent (no X-Received-Time), as MAPI leaves it.</summary>
		Public ReadOnly Property ReceivedByEntryID As String
			Get
				Return If(GetH("X-Received-Time") = "", "", ToHex(m_session.ProfileName))
			End Get
		End Property
		Public ReadOnly Property CreationTime As Date
			Get
				Return ParseDate(GetH("X-Creation-Time"), ReceivedTime)
			End Get
		End Property
		Public ReadOnly Property LastModificationTime As Date
			Get
				Return ParseDate(GetH("X-Last-Modification-Time"), If(m_file Is Nothing, Now, IO.File.GetLastWriteTime(m_file)))
			End Get
		End Property
		Public ReadOnly Property Size As Integer
			Get
				Return If(m_file Is Nothing, m_body.Length, CInt(New FileInfo(m_file).Length))
			End Get
		End Property
		Public ReadOnly Property ConversationTopic As String
			Get
				Return Regex.Replace(Subject, "^\s*((RE|FW|FWD)\s*:\s*)*", "", RegexOptions.IgnoreCase)
			End Get
		End Property
		Public ReadOnly Property ConversationID As String
			Get
				Return ToHex(ConversationTopic)
			End Get
		End Property

		Public Property UnRead As Boolean
			Get
				Return GetH("X-Unread") = "1"
			End Get
			Set(value As Boolean)
				SetNow("X-Unread", If(value, "1", "0"))
			End Set
		End Property
		''' <summary>
		''' SuppressReceipt is ignored and no read receipt is ever produced, whereas Redemption can
		''' send a receipt when one was requested.
		''' </summary>
		Public Sub MarkRead(Optional SuppressReceipt As Object = False)
			UnRead = False
		End Sub
		Public Property Categories As String
			Get
				Return GetH("X-Categories")
			End Get
			Set(value As String)
				SetH("X-Categories", value)
			End Set
		End Property
		Public Property Importance As Integer
			Get
				Return IntH("X-Importance", rdoImportance.olImportanceNormal)
			End Get
			Set(value As Integer)
				SetH("X-Importance", CStr(value))
			End Set
		End Property
		Public Property FlagStatus As Integer
			Get
				Return IntH("X-Flag-Status", 0)
			End Get
			Set(value As Integer)
				SetH("X-Flag-Status", CStr(value))
			End Set
		End Property
		Public Property FlagDueBy As Date
			Get
				Return ParseDate(GetH("X-Flag-Due-By"), NoDate)
			End Get
			Set(value As Date)
				SetH("X-Flag-Due-By", FormatDate(value))
			End Set
		End Property
		Public Property ReminderTime As Date
			Get
				Return ParseDate(GetH("X-Reminder-Time"), NoDate)
			End Get
			Set(value As Date)
				SetH("X-Reminder-Time", FormatDate(value))
			End Set
		End Property
		Public ReadOnly Property TaskDueDate As Date
			Get
				Return FlagDueBy
			End Get
		End Property
		Public ReadOnly Property MarkedAsTask As Boolean
			Get
				Return FlagStatus = 2
			End Get
		End Property
		Friend ReadOnly Property LastVerbExecuted As Integer
			Get
				Return IntH("X-Last-Verb-Executed", 0)
			End Get
		End Property

		''' <summary>A property by its "http://schemas.microsoft.com/mapi/proptag/0x..." name.</summary>
		Default Public ReadOnly Property Fields(PropTag As String) As Object
			Get
				' Only these two property tags are recognised and any other tag gives Nothing;
				' Redemption reads any MAPI property by its tag.
				Select Case Convert.ToInt32(Regex.Match(PropTag, "[0-9A-Fa-f]+$").Value, 16)
					Case &H10810003 : Return LastVerbExecuted
					Case &HE1B000B : Return Attachments.Count > 0
					Case Else : Return Nothing
				End Select
			End Get
		End Property

		Public ReadOnly Property Recipients As RDORecipients
			Get
				If m_recips Is Nothing Then
					m_recips = New RDORecipients(m_session)
					For t = 1 To 3
						For Each a In ParseAddresses(GetH({"", "To", "Cc", "Bcc"}(t)))
							m_recips.AddEx(a(0), a(1), "SMTP", t)
						Next
					Next
				End If
				Return m_recips
			End Get
		End Property
		Public ReadOnly Property Attachments As RDOAttachments
			Get
				If m_atts Is Nothing Then m_atts = New RDOAttachments(GetAllH("X-Attachment"))
				Return m_atts
			End Get
		End Property
		Public ReadOnly Property UserProperties As RDOUserProperties
			Get
				If m_props Is Nothing Then
					m_props = New RDOUserProperties()
					For Each p In GetAllH("X-User-Property")
						Dim eq = p.IndexOf("="c)
						m_props.Add(If(eq < 0, p, p.Substring(0, eq)), rdoUserPropertyType.olText).Value = If(eq < 0, "", p.Substring(eq + 1))
					Next
				End If
				Return m_props
			End Get
		End Property

		Private Sub FlushRecipients()
			If m_recips Is Nothing Then Return
			For t = 1 To 3
				SetH({"", "To", "Cc", "Bcc"}(t), RecipientLine(t))
			Next
		End Sub

		''' <summary>Writes the message; a new one gets a file in its folder.</summary>
		Public Sub Save()
			FlushRecipients()
			If m_atts IsNot Nothing Then SetAllH("X-Attachment", m_atts.Names)
			If m_props IsNot Nothing Then SetAllH("X-User-Property", m_props.Lines)
			SetH("X-Last-Modification-Time", FormatDate(Now))
			If m_file Is Nothing Then m_file = Path.Combine(m_folder.Dir, NewFileName(m_folder.Dir))
			WriteEml(m_file, H, m_body)
		End Sub

		''' <summary>Moves the file into the folder; returns the moved message (with its new entry id).</summary>
		Public Function Move(DestFolder As RDOFolder) As RDOMail
			If m_file Is Nothing Then
				m_folder = DestFolder
				Save()
			Else
				Dim target = Path.Combine(DestFolder.Dir, NewFileName(DestFolder.Dir, Path.GetFileName(m_file)))
				IO.File.Move(m_file, target)
				m_file = target
				m_folder = DestFolder
			End If
			Return Me
		End Function

		Public Function CopyTo(DestFolder As Object) As RDOMail
			Dim folder = DirectCast(DestFolder, RDOFolder)
			Dim target = Path.Combine(folder.Dir, NewFileName(folder.Dir, If(m_file Is Nothing, Nothing, Path.GetFileName(m_file))))
			If m_file Is Nothing Then WriteEml(target, H, m_body) Else IO.File.Copy(m_file, target)
			Return New RDOMail2(m_session, folder, target)
		End Function

		''' <summary>dfMoveToDeletedItems moves it to Deleted Items (out of there it is removed); other flags remove the file.</summary>
		Public Sub Delete(Optional DeleteFlags As Object = redDeleteFlags.dfSoftDelete)
			' Any flag other than dfMoveToDeletedItems, dfSoftDelete included, removes the file
			' outright; in MAPI, a soft delete leaves the message recoverable.
			If m_file Is Nothing Then Return
			Dim deleted = m_session.GetDefaultFolder(rdoDefaultFolders.olFolderDeletedItems)
			If CInt(DeleteFlags) = redDeleteFlags.dfMoveToDeletedItems AndAlso Not String.Equals(m_folder.Rel, deleted.Rel, StringComparison.OrdinalIgnoreCase) Then
				Move(deleted)
			Else
				IO.File.Delete(m_file)
				m_file = Nothing
			End If
		End Sub

		''' <summary>Sends: the message is written into Sent Items (and leaves Drafts or Outbox).</summary>
		Public Sub Send()
			' Nothing is delivered to the recipients, unlike Redemption, which submits the message
			' to the transport for sending.
			If GetH("From") = "" Then
				Dim u = m_session.CurrentUser()
				SetH("From", FormatAddress(u(0), u(1)))
			End If
			SetH("Date", FormatRfcDate(Now))
			SetH("X-Received-Time", "")
			SetH("X-Unread", "")
			Dim old = m_file
			m_file = Nothing
			m_folder = m_session.GetDefaultFolder(rdoDefaultFolders.olFolderSentMail)
			Save()
			If old IsNot Nothing AndAlso IO.File.Exists(old) Then IO.File.Delete(old)
			If m_origin IsNot Nothing Then m_origin.SetNow("X-Last-Verb-Executed", CStr(m_verb))
		End Sub

		Private Function NewResponse(prefix As String, verb As Integer) As RDOMail2
			Dim r As New RDOMail2(m_session, m_session.GetDefaultFolder(rdoDefaultFolders.olFolderDrafts), Nothing)
			r.Subject = prefix & ConversationTopic
			r.Body = vbCrLf & vbCrLf & "-----Original Message-----" & vbCrLf & "From: " & FormatAddress(SenderName, SenderEmailAddress) & vbCrLf &
				"Sent: " & SentOn.ToString("f", Inv) & vbCrLf & "To: " & [To] & vbCrLf & If(CC = "", "", "Cc: " & CC & vbCrLf) &
				"Subject: " & Subject & vbCrLf & vbCrLf & m_body
			r.m_origin = Me
			r.m_verb = verb
			Return r
		End Function
		Public Function Forward() As RDOMail
			Dim r = NewResponse("FW: ", 104)
			For Each a As RDOAttachment In Attachments
				r.Attachments.Add(a.FileName)
			Next
			Return r
		End Function
		Public Function Reply() As RDOMail
			Dim r = NewResponse("RE: ", 102)
			r.Recipients.AddEx(SenderName, SenderEmailAddress, "SMTP", rdoMailRecipientType.olTo)
			Return r
		End Function

		''' <summary>
		''' Modal is ignored: the stub shows a message box, which always blocks until it is closed,
		''' instead of opening the message in an Outlook inspector window as Redemption does.
		''' </summary>
		Public Sub Display(Optional Modal As Object = False)
			MessageBox.Show("From: " & GetH("From") & vbCrLf & "To: " & [To] & vbCrLf & If(CC = "", "", "Cc: " & CC & vbCrLf) &
							"Date: " & SentOn.ToString() & vbCrLf & vbCrLf & m_body, Subject)
		End Sub
	End Class

	''' <summary>RDOMail2: Categories read as a list of names.</summary>
	Public Class RDOMail2
		Inherits RDOMail
		Friend Sub New(s As RDOSession, folder As RDOFolder, file As String)
			MyBase.New(s, folder, file)
		End Sub
		Public Shadows ReadOnly Property Categories As String()
			Get
				Return MyBase.Categories.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(c) c.Trim()).ToArray()
			End Get
		End Property
	End Class

	Public Class RDOAddressEntry
		Public Property Name As String
		Public Property Address As String
		Friend Sub New(n As String, a As String)
			Name = n
			Address = a
		End Sub
		Public ReadOnly Property SMTPAddress As String
			Get
				Return Address
			End Get
		End Property
		''' <summary>
		''' The type is fixed at "SMTP", and AddressEntryUserType below is also fixed; Redemption
		''' reports an Exchange entry as "EX" with its own user type.
		''' </summary>
		Public ReadOnly Property Type As String
			Get
				Return "SMTP"
			End Get
		End Property
		Public ReadOnly Property ID As String
			Get
				Return If(Address = "", "", ToHex(Address))
			End Get
		End Property
		Public ReadOnly Property AddressEntryUserType As Integer
			Get
				Return 30 ' olSmtpAddressEntry
			End Get
		End Property
	End Class

	Public Class RDORecipient
		Private ReadOnly m_session As RDOSession
		Public Property Name As String
		Public Property Address As String
		Public Property Type As Integer = rdoMailRecipientType.olTo
		Friend Sub New(s As RDOSession, n As String, a As String)
			m_session = s
			Name = If(n, "")
			Address = If(a, "")
		End Sub
		Public ReadOnly Property SMTPAddress As String
			Get
				Return Address
			End Get
		End Property
		Public ReadOnly Property Resolved As Boolean
			Get
				Return Address <> ""
			End Get
		End Property
		Public ReadOnly Property AddressEntry As RDOAddressEntry
			Get
				Return If(Address = "", Nothing, New RDOAddressEntry(If(Name = "", Address, Name), Address))
			End Get
		End Property
		''' <summary>An address typed as the name is taken as is; a name is looked up among the store's known addresses.</summary>
		Public Function Resolve(Optional ShowDialog As Object = False) As Boolean
			' ShowDialog is ignored, so an unresolved or ambiguous name never brings up the
			' address book dialog that Redemption can show.
			If Address = "" AndAlso Name.Contains("@") Then Address = Name.Trim()
			If Address = "" AndAlso m_session IsNot Nothing AndAlso m_session.LoggedOn Then
				Dim known = m_session.KnownAddresses()
				Dim hit = If(known.FirstOrDefault(Function(k) String.Equals(k(0), Name, StringComparison.OrdinalIgnoreCase)),
							 known.FirstOrDefault(Function(k) k(0).IndexOf(Name, StringComparison.OrdinalIgnoreCase) >= 0))
				If hit IsNot Nothing AndAlso Name <> "" Then
					Name = hit(0)
					Address = hit(1)
				End If
			End If
			Return Resolved
		End Function
	End Class

	Public Class RDORecipients
		Implements IEnumerable
		Private ReadOnly m_session As RDOSession
		Private ReadOnly m_list As New List(Of RDORecipient)
		Friend Sub New(s As RDOSession)
			m_session = s
		End Sub
		Public ReadOnly Property Count As Integer
			Get
				Return m_list.Count
			End Get
		End Property
		Default Public ReadOnly Property Item(index As Integer) As RDORecipient
			Get
				Return m_list(index - 1)
			End Get
		End Property
		''' <summary>Adds a name, an address or an RDOAddressEntry as a To recipient.</summary>
		Public Function Add(Source As Object) As RDORecipient
			Dim r As RDORecipient
			Dim entry = TryCast(Source, RDOAddressEntry)
			If entry IsNot Nothing Then
				r = New RDORecipient(m_session, entry.Name, entry.Address)
			ElseIf CStr(Source).Contains("@") Then
				Dim a = ParseAddresses(CStr(Source))(0)
				r = New RDORecipient(m_session, a(0), a(1))
			Else
				r = New RDORecipient(m_session, CStr(Source), "")
			End If
			m_list.Add(r)
			Return r
		End Function
		Public Function AddEx(Name As String, Optional Address As String = "", Optional AddressType As String = "SMTP", Optional Type As Integer = rdoMailRecipientType.olTo) As RDORecipient
			Dim r As New RDORecipient(m_session, Name, Address) With {.Type = Type}
			m_list.Add(r)
			Return r
		End Function
		''' <summary>
		''' ShowDialog and ParentWndHandle are ignored here as well, so no dialog is ever shown.
		''' </summary>
		Public Function ResolveAll(Optional ShowDialog As Object = False, Optional ParentWndHandle As Object = Nothing) As Boolean
			Dim all = True
			For Each r In m_list
				If Not r.Resolve() Then all = False
			Next
			Return all
		End Function
		Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return m_list.GetEnumerator()
		End Function
	End Class

	Public Class RDOAttachment
		Public Property FileName As String
		Public Property DisplayName As String
		Public ReadOnly Property Hidden As Boolean
			Get
				' The value is fixed at False, whereas Redemption reports whether the attachment
				' is actually hidden.
				Return False
			End Get
		End Property
	End Class

	''' <summary>Attachments are kept by name only.</summary>
	Public Class RDOAttachments
		Implements IEnumerable
		Private ReadOnly m_list As New List(Of RDOAttachment)
		Friend Sub New(names As IEnumerable(Of String))
			For Each n In names
				m_list.Add(New RDOAttachment With {.FileName = n, .DisplayName = n})
			Next
		End Sub
		Friend ReadOnly Property Names As IEnumerable(Of String)
			Get
				Return m_list.Select(Function(a) a.FileName)
			End Get
		End Property
		Public ReadOnly Property Count As Integer
			Get
				Return m_list.Count
			End Get
		End Property
		Default Public ReadOnly Property Item(index As Integer) As RDOAttachment
			Get
				Return m_list(index - 1)
			End Get
		End Property
		''' <summary>Source: a file name, or a message (attached as "subject.msg").</summary>
		Public Function Add(Source As Object, Optional Type As Object = Nothing, Optional Position As Object = Nothing, Optional DisplayName As Object = Nothing) As RDOAttachment
			' Only a name is recorded: no file is read and Type and Position are ignored, whereas
			' Redemption stores the file's contents in the message.
			Dim mail = TryCast(Source, RDOMail)
			Dim n = If(mail IsNot Nothing, Regex.Replace(mail.Subject, "[\\/:*?""<>|]", "_") & ".msg", Path.GetFileName(CStr(Source)))
			Dim a As New RDOAttachment With {.FileName = n, .DisplayName = If(DisplayName Is Nothing, n, CStr(DisplayName))}
			m_list.Add(a)
			Return a
		End Function
		Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return m_list.GetEnumerator()
		End Function
	End Class

	Public Class RDOUserProperty
		Public Property Name As String
		Public Property Type As Integer = rdoUserPropertyType.olText
		Public Property Value As Object = ""
	End Class

	Public Class RDOUserProperties
		Implements IEnumerable
		Private ReadOnly m_list As New List(Of RDOUserProperty)
		Friend ReadOnly Property Lines As IEnumerable(Of String)
			Get
				Return m_list.Select(Function(p) p.Name & "=" & CStr(p.Value))
			End Get
		End Property
		Public ReadOnly Property Count As Integer
			Get
				Return m_list.Count
			End Get
		End Property
		''' <summary>By 1-based index or by name.</summary>
		Default Public ReadOnly Property Item(index As Object) As RDOUserProperty
			Get
				If TypeOf index Is String Then Return Find(CStr(index))
				Return m_list(CInt(index) - 1)
			End Get
		End Property
		''' <summary>
		''' Custom is ignored in this stub; only the properties already in the list are searched.
		''' </summary>
		Public Function Find(Name As String, Optional Custom As Object = True) As RDOUserProperty
			Return m_list.FirstOrDefault(Function(p) String.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase))
		End Function
		Public Function Add(Name As String, Optional Type As Integer = rdoUserPropertyType.olText, Optional AddToFolderFields As Object = False, Optional DisplayFormat As Object = Nothing) As RDOUserProperty
			' AddToFolderFields and DisplayFormat are ignored, so no field is ever added to the
			' folder's definitions as Redemption can do.
			Dim p = Find(Name)
			If p Is Nothing Then
				p = New RDOUserProperty With {.Name = Name, .Type = Type}
				m_list.Add(p)
			End If
			Return p
		End Function
		Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return m_list.GetEnumerator()
		End Function
	End Class

	Public Class RDOCategory
		Public Property Name As String
	End Class

	Public Class RDOCategories
		Implements IEnumerable
		Private ReadOnly m_list As List(Of RDOCategory)
		Friend Sub New(names As IEnumerable(Of String))
			m_list = names.Select(Function(n) New RDOCategory With {.Name = n}).ToList()
		End Sub
		Public ReadOnly Property Count As Integer
			Get
				Return m_list.Count
			End Get
		End Property
		Default Public ReadOnly Property Item(index As Object) As RDOCategory
			Get
				If TypeOf index Is String Then Return m_list.FirstOrDefault(Function(c) c.Name = CStr(index))
				Return m_list(CInt(index) - 1)
			End Get
		End Property
		Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return m_list.GetEnumerator()
		End Function
	End Class
End Namespace
