' Stand-in for Redemption's RDOSession (ProgId SSOutlook.SSRDOSession), its stores, folders, item
' collections, MAPITable and the Redemption enums, working over the on-disk store described in
' MailStore.vb. There is no Exchange server: LogonExchangeMailbox and LogonHostedExchangeMailbox stand
' in for the Exchange sign-in by logging on to the same store (see their comments).
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace Redemption
	''' <summary>
	''' Redemption's session, store, folder, item and table types over a directory tree: each folder
	''' is a directory under Root, each message is an .eml file, and store, folder and message ids
	''' come from ToHex of the profile name or of the path relative to Root.
	''' </summary>
	Public Enum rdoDefaultFolders
		olFolderDeletedItems = 3
		olFolderOutbox = 4
		olFolderSentMail = 5
		olFolderInbox = 6
		olFolderDrafts = 16
	End Enum
	Public Enum rdoMailRecipientType
		olOriginator = 0
		olTo = 1
		olCC = 2
		olBCC = 3
	End Enum
	Public Enum rdoImportance
		olImportanceLow = 0
		olImportanceNormal = 1
		olImportanceHigh = 2
	End Enum
	Public Enum rdoDefaultSelectNamesDisplayMode
		olDefaultMail = 1
	End Enum
	Public Enum rdoExchangeConnectionMode
		olNoExchange = 0
	End Enum
	Public Enum rdoFolderKind
		fkRoot = 0
		fkGeneric = 1
		fkSearch = 2
	End Enum
	Public Enum rdoItemType
		olMailItem = 0
	End Enum
	Public Enum rdoUserPropertyType
		olText = 1
	End Enum
	Public Enum redDeleteFlags
		dfSoftDelete = 0
		dfMoveToDeletedItems = 1
		dfHardDelete = 2
	End Enum
	Public Enum rdoBodyFormat
		olFormatUnspecified = 0
		olFormatPlain = 1
		olFormatHTML = 2
		olFormatRichText = 3
	End Enum

	''' <summary>A 1-based list of strings (Redemption's Strings, e.g. SelectedEntryIds).</summary>
	Public Class Strings
		Implements IEnumerable
		Private ReadOnly m_list As New List(Of String)
		Public ReadOnly Property Count As Integer
			Get
				Return m_list.Count
			End Get
		End Property
		Default Public ReadOnly Property Item(index As Integer) As String
			Get
				Return m_list(index - 1)
			End Get
		End Property
		Public Sub Add(value As String)
			m_list.Add(value)
		End Sub
		Public Sub Clear()
			m_list.Clear()
		End Sub
		Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return m_list.GetEnumerator()
		End Function
	End Class

	<ComVisible(True), ProgId("SSOutlook.SSRDOSession")>
	Public Class RDOSession
		Friend Root As String
		Private m_loggedOn As Boolean
		Public Property MAPITimeoutShort As Boolean

		Public ReadOnly Property LoggedOn As Boolean
			Get
				Return m_loggedOn
			End Get
		End Property

		''' <summary>The store folder's name; before logon, that of TEO_MAILSTORE.</summary>
		Public ReadOnly Property ProfileName As String
			Get
				Dim r = If(Root, Environment.GetEnvironmentVariable("TEO_MAILSTORE"))
				If String.IsNullOrEmpty(r) Then Return ""
				Return Path.GetFileName(r.TrimEnd(Path.DirectorySeparatorChar, "/"c, "\"c))
			End Get
		End Property

		''' <summary>
		''' Logs on to the store in TEO_MAILSTORE when the profile is "" or that folder's name, or to a
		''' sibling folder of that name. Creates the default folders. A failure leaves LoggedOn False.
		''' </summary>
		Public Sub Logon(Optional ProfileName As Object = "", Optional Password As Object = Nothing, Optional ShowDialog As Object = False,
						 Optional NewSession As Object = True, Optional ParentWindowHandle As Object = Nothing, Optional NoMail As Object = False)
			' Password, ShowDialog, NewSession, ParentWindowHandle and NoMail are ignored here,
			' while Redemption's Logon uses them when signing in to a MAPI profile.
			Dim env = Environment.GetEnvironmentVariable("TEO_MAILSTORE")
			If String.IsNullOrEmpty(env) Then Return
			env = env.TrimEnd(Path.DirectorySeparatorChar, "/"c)
			Dim wanted = CStr(If(ProfileName, ""))
			Dim dir = env
			If wanted <> "" AndAlso Not String.Equals(wanted, Path.GetFileName(env), StringComparison.OrdinalIgnoreCase) Then
				dir = Path.Combine(Path.GetDirectoryName(env), wanted)
			End If
			If Not Directory.Exists(dir) Then Return
			For Each f In {"Inbox", "Sent Items", "Deleted Items", "Drafts", "Outbox"}
				Directory.CreateDirectory(Path.Combine(dir, f))
			Next
			Root = dir
			m_loggedOn = True
		End Sub

		''' <summary>Stands in for the Exchange sign-in: logs on to the TEO_MAILSTORE store when user and server are given.</summary>
		Public Sub LogonExchangeMailbox(User As String, ServerName As String)
			If User <> "" AndAlso ServerName <> "" Then Logon()
		End Sub
		''' <summary>Stands in for the hosted Exchange sign-in: logs on to the TEO_MAILSTORE store when an SMTP address is
		''' given and the password equals TEO_MAILSTORE_PASSWORD (any password when that is unset).</summary>
		Public Sub LogonHostedExchangeMailbox(SMTPAddress As String, UserName As String, Password As String)
			Dim wanted = Environment.GetEnvironmentVariable("TEO_MAILSTORE_PASSWORD")
			If SMTPAddress <> "" AndAlso (String.IsNullOrEmpty(wanted) OrElse Password = wanted) Then Logon()
		End Sub

		Public Sub Logoff()
			m_loggedOn = False
			Root = Nothing
		End Sub

		''' <summary>Set from Outlook's NameSpace.MAPIOBJECT: shares that session's store.</summary>
		Public Property MAPIOBJECT As Object
			Get
				' The getter returns this object, not the underlying MAPI session that Redemption
				' returns. The setter accepts only another logged-on RDOSession and silently
				' ignores any other value, whereas Redemption takes Outlook's MAPI session object.
				Return Me
			End Get
			Set(value As Object)
				Dim other = TryCast(value, RDOSession)
				If other IsNot Nothing AndAlso other.LoggedOn Then
					Root = other.Root
					m_loggedOn = True
				End If
			End Set
		End Property

		Public ReadOnly Property ExchangeConnectionMode As rdoExchangeConnectionMode
			Get
				' This is always olNoExchange, whatever the store; Redemption reports the actual
				' connection mode.
				Return rdoExchangeConnectionMode.olNoExchange
			End Get
		End Property
		Public ReadOnly Property ExchangeMailboxServerName As String
			Get
				Return ""
			End Get
		End Property
		Public ReadOnly Property ExchangeMailboxServerVersion As String
			Get
				Return ""
			End Get
		End Property

		Public ReadOnly Property Stores As RDOStores
			Get
				Return New RDOStores(Me)
			End Get
		End Property

		Public ReadOnly Property StoreID As String
			Get
				Return ToHex(ProfileName)
			End Get
		End Property

		Public Function GetDefaultFolder(FolderType As rdoDefaultFolders) As RDOFolder2
			Dim name As String
			Select Case FolderType
				Case rdoDefaultFolders.olFolderInbox : name = "Inbox"
				Case rdoDefaultFolders.olFolderSentMail : name = "Sent Items"
				Case rdoDefaultFolders.olFolderDeletedItems : name = "Deleted Items"
				Case rdoDefaultFolders.olFolderDrafts : name = "Drafts"
				Case rdoDefaultFolders.olFolderOutbox : name = "Outbox"
				Case Else : Throw New ArgumentException("Unsupported default folder " & FolderType)
			End Select
			Return New RDOFolder2(Me, "\" & name)
		End Function

		''' <summary>The folder with this entry id, or Nothing.</summary>
		Public Function GetFolderFromID(EntryIDFolder As String, Optional EntryIDStore As Object = Nothing, Optional Flags As Object = Nothing) As RDOFolder2
			' Redemption raises an error for an entry id it cannot open, but this stub returns
			' Nothing; it also ignores EntryIDStore and Flags.
			Dim rel = FromHex(EntryIDFolder)
			If Root Is Nothing OrElse rel Is Nothing OrElse Not rel.StartsWith("\") OrElse rel.EndsWith(".eml") Then Return Nothing
			If Not Directory.Exists(DiskPath(Root, rel)) Then Return Nothing
			Return New RDOFolder2(Me, rel.TrimEnd("\"c))
		End Function

		''' <summary>Takes "\\Profile\Inbox\Sub" (the form FolderPath gives) or "Inbox\Sub".</summary>
		Public Function GetFolderFromPath(FolderPath As String) As RDOFolder2
			If Root Is Nothing OrElse FolderPath Is Nothing Then Return Nothing
			Dim p = FolderPath.Replace("/", "\")
			If p.StartsWith("\\") Then
				p = p.Substring(2)
				Dim cut = p.IndexOf("\"c)
				Dim store = If(cut < 0, p, p.Substring(0, cut))
				If Not String.Equals(store, ProfileName, StringComparison.OrdinalIgnoreCase) Then Return Nothing
				p = If(cut < 0, "", p.Substring(cut + 1))
			End If
			Dim rel = "\"
			For Each part In p.Split({"\"c}, StringSplitOptions.RemoveEmptyEntries)
				Dim dir = DiskPath(Root, rel)
				Dim found = Directory.GetDirectories(dir).FirstOrDefault(Function(d) String.Equals(Path.GetFileName(d), part, StringComparison.OrdinalIgnoreCase))
				If found Is Nothing Then Return Nothing
				rel = rel.TrimEnd("\"c) & "\" & Path.GetFileName(found)
			Next
			Return New RDOFolder2(Me, rel.TrimEnd("\"c))
		End Function

		''' <summary>The message with this entry id, or Nothing.</summary>
		Public Function GetMessageFromID(EntryID As String, Optional EntryIDStore As Object = Nothing, Optional Flags As Object = Nothing) As RDOMail
			' As in GetFolderFromID, a missing message gives Nothing here, while Redemption raises
			' an error.
			Dim rel = FromHex(EntryID)
			If Root Is Nothing OrElse rel Is Nothing OrElse Not rel.EndsWith(".eml") Then Return Nothing
			Dim file = DiskPath(Root, rel)
			If Not IO.File.Exists(file) Then Return Nothing
			Return New RDOMail2(Me, New RDOFolder2(Me, rel.Substring(0, rel.LastIndexOf("\"c))), file)
		End Function

		Public Function CompareEntryIDs(EntryID1 As String, EntryID2 As String) As Boolean
			' Only the id strings are compared, ignoring case. Redemption asks the store, so two
			' different id strings for the same object can compare equal there but not here.
			Return String.Equals(EntryID1, EntryID2, StringComparison.OrdinalIgnoreCase)
		End Function

		''' <summary>Address entry ids are the hex of the SMTP address.</summary>
		Public Function GetAddressEntryFromID(ID As String) As RDOAddressEntry
			Dim addr = FromHex(ID)
			If String.IsNullOrEmpty(addr) Then Return Nothing
			Dim known = KnownAddresses().FirstOrDefault(Function(a) String.Equals(a(1), addr, StringComparison.OrdinalIgnoreCase))
			Return New RDOAddressEntry(If(known Is Nothing, addr, known(0)), addr)
		End Function

		''' <summary>Maps an Outlook stand-in object (MailItem, MAPIFolder) back through its MAPIOBJECT.</summary>
		Public Function GetRDOObjectFromOutlookObject(OutlookObject As Object) As Object
			If OutlookObject Is Nothing OrElse TypeOf OutlookObject Is RDOMail OrElse TypeOf OutlookObject Is RDOFolder Then Return OutlookObject
			Return CallByName(OutlookObject, "MAPIOBJECT", CallType.Get)
		End Function

		''' <summary>Outlook's six colour categories plus every category found on a message.</summary>
		Public ReadOnly Property Categories As RDOCategories
			Get
				Dim names As New List(Of String) From {"Blue Category", "Green Category", "Orange Category", "Purple Category", "Red Category", "Yellow Category"}
				For Each f In AllMessageFiles()
					For Each h In File.ReadLines(f).TakeWhile(Function(l) l <> "")
						If h.StartsWith("X-Categories:", StringComparison.OrdinalIgnoreCase) Then
							For Each c In h.Substring(13).Split(";"c, ","c)
								If c.Trim() <> "" AndAlso Not names.Contains(c.Trim()) Then names.Add(c.Trim())
							Next
						End If
					Next
				Next
				Return New RDOCategories(names)
			End Get
		End Property

		Public Function GetSelectFoldersDialog() As RDOSelectFoldersDialog
			Return New RDOSelectFoldersDialog(Me)
		End Function
		Public Function GetSelectNamesDialog() As RDOSelectNamesDialog
			Return New RDOSelectNamesDialog(Me)
		End Function

		''' <summary>The auto-complete list, kept in Nicknames.txt ("Name &lt;address&gt;" lines) in the store folder.</summary>
		Public Function GetNicknames(Optional Store As Object = Nothing) As RDONickNames
			' The Store argument is ignored, and nicknames always come from Nicknames.txt in the
			' store folder.
			Return New RDONickNames(Path.Combine(Root, "Nicknames.txt"))
		End Function

		Friend Function AllMessageFiles() As IEnumerable(Of String)
			If Root Is Nothing Then Return New String() {}
			Return Directory.GetFiles(Root, "*.eml", SearchOption.AllDirectories)
		End Function

		''' <summary>{name, address} of everyone in the From, To and Cc lines of the store's messages.</summary>
		Friend Function KnownAddresses() As List(Of String())
			Dim result As New List(Of String())
			For Each f In AllMessageFiles()
				For Each h In File.ReadLines(f).TakeWhile(Function(l) l <> "")
					If Regex.IsMatch(h, "^(From|To|Cc):", RegexOptions.IgnoreCase) Then
						For Each a In ParseAddresses(h.Substring(h.IndexOf(":"c) + 1))
							Dim seen = result.FindIndex(Function(x) String.Equals(x(1), a(1), StringComparison.OrdinalIgnoreCase))
							If a(1) = "" Then Continue For
							If seen < 0 Then result.Add(a) Else If result(seen)(0) = result(seen)(1) Then result(seen) = a
						Next
					End If
				Next
			Next
			For Each n As RDONickName In GetNicknames()
				If Not result.Any(Function(x) String.Equals(x(1), n.SMTPAddress, StringComparison.OrdinalIgnoreCase)) Then result.Add({n.Name, n.SMTPAddress})
			Next
			Return result.OrderBy(Function(a) a(0)).ToList()
		End Function

		''' <summary>The mailbox owner: the sender of the messages in Sent Items, else the profile name.</summary>
		Friend Function CurrentUser() As String()
			Dim sent = DiskPath(Root, "\Sent Items")
			If Directory.Exists(sent) Then
				For Each f In Directory.GetFiles(sent, "*.eml")
					Dim h = File.ReadLines(f).TakeWhile(Function(l) l <> "").FirstOrDefault(Function(l) l.StartsWith("From:", StringComparison.OrdinalIgnoreCase))
					If h IsNot Nothing Then
						Dim a = ParseAddresses(h.Substring(5))
						If a.Count > 0 Then Return a(0)
					End If
				Next
			End If
			Return {ProfileName, ""}
		End Function
	End Class

	Public Class RDONickName
		Public Property Name As String
		Public Property SMTPAddress As String
	End Class

	Public Class RDONickNames
		Implements IEnumerable
		Private ReadOnly m_file As String
		Private ReadOnly m_list As New List(Of RDONickName)
		Friend Sub New(file As String)
			m_file = file
			If IO.File.Exists(file) Then
				For Each a In IO.File.ReadAllLines(file).SelectMany(Function(l) ParseAddresses(l))
					m_list.Add(New RDONickName With {.Name = a(0), .SMTPAddress = a(1)})
				Next
			End If
		End Sub
		Public ReadOnly Property Count As Integer
			Get
				Return m_list.Count
			End Get
		End Property
		Default Public ReadOnly Property Item(index As Integer) As RDONickName
			Get
				Return m_list(index - 1)
			End Get
		End Property
		''' <summary>Value: an address, an RDORecipient or an RDOAddressEntry; an address already there is not added again.</summary>
		Public Function Add(Value As Object) As RDONickName
			Dim pair As String()
			If TypeOf Value Is RDORecipient Then
				pair = {DirectCast(Value, RDORecipient).Name, DirectCast(Value, RDORecipient).Address}
			ElseIf TypeOf Value Is RDOAddressEntry Then
				pair = {DirectCast(Value, RDOAddressEntry).Name, DirectCast(Value, RDOAddressEntry).Address}
			Else
				pair = ParseAddresses(CStr(Value)).FirstOrDefault()
			End If
			If pair Is Nothing OrElse pair(1) = "" Then Return Nothing
			Dim n = m_list.FirstOrDefault(Function(x) String.Equals(x.SMTPAddress, pair(1), StringComparison.OrdinalIgnoreCase))
			If n Is Nothing Then
				n = New RDONickName With {.Name = If(pair(0) = "", pair(1), pair(0)), .SMTPAddress = pair(1)}
				m_list.Add(n)
			End If
			Return n
		End Function
		Public Sub Save()
			IO.File.WriteAllLines(m_file, m_list.Select(Function(n) FormatAddress(n.Name, n.SMTPAddress)))
		End Sub
		Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return m_list.GetEnumerator()
		End Function
	End Class

	Public Class RDOStores
		Private ReadOnly m_session As RDOSession
		Friend Sub New(s As RDOSession)
			m_session = s
		End Sub
		Public ReadOnly Property Count As Integer
			Get
				Return If(m_session.LoggedOn, 1, 0)
			End Get
		End Property
		Default Public ReadOnly Property Item(index As Object) As RDOStore
			Get
				' The index is ignored and the default store is returned for any value, whereas
				' Redemption selects the store by index or name.
				Return DefaultStore
			End Get
		End Property
		Public ReadOnly Property DefaultStore As RDOStore
			Get
				Return New RDOStore(m_session)
			End Get
		End Property
	End Class

	Public Class RDOStore
		Private ReadOnly m_session As RDOSession
		Friend Sub New(s As RDOSession)
			m_session = s
		End Sub
		Public ReadOnly Property Name As String
			Get
				Return m_session.ProfileName
			End Get
		End Property
		Public ReadOnly Property StoreID As String
			Get
				Return m_session.StoreID
			End Get
		End Property
		Public ReadOnly Property RootFolder As RDOFolder2
			Get
				Return New RDOFolder2(m_session, "")
			End Get
		End Property
		Public Function GetFolderFromID(EntryID As String, Optional Flags As Object = Nothing) As RDOFolder2
			Return m_session.GetFolderFromID(EntryID)
		End Function
	End Class

	''' <summary>A mail folder: a directory under the store ("" is the root).</summary>
	Public Class RDOFolder
		Friend ReadOnly Session As RDOSession
		Friend ReadOnly Rel As String

		Friend Sub New(s As RDOSession, relPath As String)
			Session = s
			Rel = relPath
		End Sub

		Friend ReadOnly Property Dir As String
			Get
				Return DiskPath(Session.Root, Rel)
			End Get
		End Property
		Public ReadOnly Property Name As String
			Get
				Return If(Rel = "", Session.ProfileName, Rel.Substring(Rel.LastIndexOf("\"c) + 1))
			End Get
		End Property
		Public ReadOnly Property EntryID As String
			Get
				Return ToHex(If(Rel = "", "\", Rel))
			End Get
		End Property
		Public ReadOnly Property StoreID As String
			Get
				Return Session.StoreID
			End Get
		End Property
		Public ReadOnly Property FolderPath As String
			Get
				Return "\\" & Session.ProfileName & Rel
			End Get
		End Property
		Public ReadOnly Property FolderKind As rdoFolderKind
			Get
				' The result is never fkSearch, since this stub has no search folders.
				Return If(Rel = "", rdoFolderKind.fkRoot, rdoFolderKind.fkGeneric)
			End Get
		End Property
		Public ReadOnly Property Folders As RDOFolders
			Get
				Return New RDOFolders(Me)
			End Get
		End Property
		Public ReadOnly Property Items As RDOItems
			Get
				Return New RDOItems(Me)
			End Get
		End Property
	End Class

	Public Class RDOFolder2
		Inherits RDOFolder
		Friend Sub New(s As RDOSession, relPath As String)
			MyBase.New(s, relPath)
		End Sub
	End Class

	Public Class RDOFolders
		Implements IEnumerable
		Private ReadOnly m_parent As RDOFolder
		Friend Sub New(parent As RDOFolder)
			m_parent = parent
		End Sub
		Private Function List() As List(Of RDOFolder2)
			Return Directory.GetDirectories(m_parent.Dir).OrderBy(Function(d) d, StringComparer.OrdinalIgnoreCase) _
				.Select(Function(d) New RDOFolder2(m_parent.Session, m_parent.Rel & "\" & Path.GetFileName(d))).ToList()
		End Function
		Public ReadOnly Property Count As Integer
			Get
				Return List().Count
			End Get
		End Property
		''' <summary>By 1-based index or by name.</summary>
		Default Public ReadOnly Property Item(index As Object) As RDOFolder2
			Get
				If TypeOf index Is String Then Return List().FirstOrDefault(Function(f) String.Equals(f.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
				Return List()(CInt(index) - 1)
			End Get
		End Property
		Public Function Add(Name As String, Optional FolderType As Object = Nothing) As RDOFolder2
			' FolderType is ignored, so every new folder is a plain directory; Redemption creates
			' a folder of the requested type.
			Directory.CreateDirectory(Path.Combine(m_parent.Dir, Name))
			Return New RDOFolder2(m_parent.Session, m_parent.Rel & "\" & Name)
		End Function
		Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return List().GetEnumerator()
		End Function
	End Class

	''' <summary>A folder's messages, 1-based, in file name order.</summary>
	Public Class IRDOItems
		Implements IEnumerable
		Protected ReadOnly m_folder As RDOFolder
		Friend Sub New(folder As RDOFolder)
			m_folder = folder
		End Sub
		Private Function Files() As String()
			Dim f = Directory.GetFiles(m_folder.Dir, "*.eml")
			Array.Sort(f, StringComparer.Ordinal)
			Return f
		End Function
		Public ReadOnly Property Count As Integer
			Get
				Return Files().Length
			End Get
		End Property
		Default Public ReadOnly Property Item(index As Integer) As RDOMail
			Get
				Return New RDOMail2(m_folder.Session, m_folder, Files()(index - 1))
			End Get
		End Property
		''' <summary>A new, unsaved message that Save writes into this folder.</summary>
		Public Function Add(Optional Type As Object = Nothing) As RDOMail
			' Type is ignored, so the new item is always a mail message, while Redemption creates
			' the item type asked for.
			Return New RDOMail2(m_folder.Session, m_folder, Nothing)
		End Function
		Public ReadOnly Property MAPITable As MAPITable
			Get
				Return New MAPITable(m_folder)
			End Get
		End Property
		Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return Files().Select(Function(f) New RDOMail2(m_folder.Session, m_folder, f)).GetEnumerator()
		End Function
	End Class

	Public Class RDOItems
		Inherits IRDOItems
		Friend Sub New(folder As RDOFolder)
			MyBase.New(folder)
		End Sub
	End Class

	''' <summary>
	''' ExecSQL: loads the folder's messages into a DataTable and hands the WHERE and ORDER BY of
	''' "SELECT cols FROM Folder WHERE ... ORDER BY ..." to DataTable.Select after translating MAPI
	''' property tags to column names and 'yyyy/MM/dd HH:mm:ss' date literals to #...# literals.
	''' </summary>
	Public Class MAPITable
		Private ReadOnly m_folder As RDOFolder
		Friend Sub New(folder As RDOFolder)
			m_folder = folder
		End Sub

		Private Shared ReadOnly DateCols As String() = {"ReceivedTime", "SentOn", "CreationTime", "LastModificationTime", "FlagDueBy"}
		Private Shared ReadOnly IntCols As String() = {"UnRead", "FlagStatus", "Importance", "HasAttach", "LastVerbExecuted", "Size"}
		Private Shared ReadOnly TextCols As String() = {"EntryID", "Subject", "SenderName", "SenderEmailAddress", "SenderEntryID", "Recipients",
			"To", "CC", "BCC", "Body", "SentOnBehalfOfName", "SentOnBehalfOfEmailAddress", "Attachments", "Categories", "MessageClass"}

		Public Function ExecSQL(sql As String) As ADODB.Recordset
			Dim m = Regex.Match(sql, "^\s*SELECT\s+.*?\s+FROM\s+\w+\s*(?:WHERE(?<w>.*?))?(?:ORDER\s+BY(?<o>.*))?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
			If Not m.Success OrElse (m.Groups("w").Success AndAlso m.Groups("w").Value.Trim() = "") Then Throw New ArgumentException("Cannot read SQL: " & sql)
			Dim where = Regex.Replace(m.Groups("w").Value, """http://schemas\.microsoft\.com/mapi/proptag/0x([0-9A-Fa-f]+)""", AddressOf TagColumn)
			where = Regex.Replace(where, "\b(" & String.Join("|", DateCols) & ")\s*(<=|>=|<>|=|<|>)\s*'([^']*)'",
				Function(d) d.Groups(1).Value & " " & d.Groups(2).Value & " #" & ParseDate(d.Groups(3).Value.Replace("/", "-"), Date.MinValue).ToString("MM/dd/yyyy HH:mm:ss", Inv) & "#",
				RegexOptions.IgnoreCase)
			where = Regex.Replace(where, "(LIKE\s*')((?:[^']|'')*)'", Function(l) l.Groups(1).Value & Regex.Replace(l.Groups(2).Value, "[\[\]]", "[$0]") & "'", RegexOptions.IgnoreCase)
			Dim table = Load()
			Return New ADODB.Recordset(table.Select(where.Trim(), m.Groups("o").Value.Trim()))
		End Function

		Private Shared Function TagColumn(t As Match) As String
			' Only these two property tags are understood, and any other tag in the WHERE clause
			' throws here, whereas Redemption's ExecSQL accepts any property tag.
			Select Case Convert.ToInt32(t.Groups(1).Value, 16)
				Case &H10810003 : Return "LastVerbExecuted"
				Case &HE1B000B : Return "HasAttach"
				Case Else : Throw New ArgumentException("Unknown property tag 0x" & t.Groups(1).Value)
			End Select
		End Function

		Private Function Load() As DataTable
			Dim t As New DataTable With {.CaseSensitive = False, .Locale = Inv}
			For Each c In TextCols : t.Columns.Add(c, GetType(String)) : Next
			For Each c In DateCols : t.Columns.Add(c, GetType(Date)) : Next
			For Each c In IntCols : t.Columns.Add(c, GetType(Integer)) : Next
			For Each mail As RDOMail In m_folder.Items
				Dim recips = String.Join("; ", mail.Recipients.Cast(Of RDORecipient).Select(Function(r) FormatAddress(r.Name, r.Address)))
				Dim atts = String.Join("; ", mail.Attachments.Cast(Of RDOAttachment).Select(Function(a) a.FileName))
				Dim sender = mail.Sender
				t.Rows.Add(mail.EntryID, mail.Subject, mail.SenderName, mail.SenderEmailAddress, If(sender Is Nothing, "", sender.ID), recips,
						   mail.To, mail.CC, mail.BCC, mail.Body, mail.SentOnBehalfOfName, mail.SentOnBehalfOfEmailAddress, atts, mail.Categories, mail.MessageClass,
						   mail.ReceivedTime, mail.SentOn, mail.CreationTime, mail.LastModificationTime, mail.FlagDueBy,
						   If(mail.UnRead, 1, 0), mail.FlagStatus, mail.Importance, If(mail.Attachments.Count > 0, 1, 0), mail.LastVerbExecuted, mail.Size)
			Next
			Return t
		End Function
	End Class
End Namespace
