' Stand-in for the Outlook object model (Microsoft.Office.Interop.Outlook): Application, NameSpace,
' MAPIFolder, Items, MailItem, Inspector, Explorer and the Ol* enums the code names, over the same
' on-disk store as the Redemption stand-in (each object wraps the Redemption object, its MAPIOBJECT).
Imports Redemption

Namespace Microsoft.Office.Interop.Outlook
	Public Enum OlDefaultFolders
		olFolderDeletedItems = 3
		olFolderOutbox = 4
		olFolderSentMail = 5
		olFolderInbox = 6
		olFolderDrafts = 16
	End Enum
	Public Enum OlObjectClass
		olMail = 43
		olMeetingRequest = 53
	End Enum
	Public Enum OlBodyFormat
		olFormatUnspecified = 0
		olFormatPlain = 1
		olFormatHTML = 2
		olFormatRichText = 3
	End Enum
	Public Enum OlMailRecipientType
		olOriginator = 0
		olTo = 1
		olCC = 2
		olBCC = 3
	End Enum
	Public Enum OlInspectorClose
		olSave = 0
		olDiscard = 1
		olPromptForSave = 2
	End Enum
	Public Enum OlFlagStatus
		olNoFlag = 0
		olFlagComplete = 1
		olFlagMarked = 2
	End Enum

	''' <summary>Outlook logged on to the store named by TEO_MAILSTORE.</summary>
	Public Class Application
		Private ReadOnly m_namespace As [NameSpace]
		Private ReadOnly m_explorer As New Explorer
		Friend ReadOnly OpenInspectors As New List(Of Inspector)

		Public Sub New()
			Dim session As New RDOSession
			session.Logon()
			m_namespace = New [NameSpace](Me, session)
		End Sub
		Public Function GetNamespace(Type As String) As [NameSpace]
			' The Type argument is ignored and the same namespace is always returned, whereas
			' Outlook accepts only "MAPI" and raises an error for any other value.
			Return m_namespace
		End Function
		Public Function ActiveExplorer() As Explorer
			Return m_explorer
		End Function
		''' <summary>The inspector last displayed or activated and not yet closed.</summary>
		Public Function ActiveInspector() As Inspector
			Return OpenInspectors.LastOrDefault()
		End Function
	End Class

	Public Class [NameSpace]
		Friend ReadOnly App As Application
		Private ReadOnly m_session As RDOSession
		Friend Sub New(app As Application, session As RDOSession)
			Me.App = app
			m_session = session
		End Sub
		''' <summary>The RDOSession; assigning it to RDOSession.MAPIOBJECT shares the logon.</summary>
		Public ReadOnly Property MAPIOBJECT As Object
			Get
				Return m_session
			End Get
		End Property
		Public Function GetDefaultFolder(FolderType As OlDefaultFolders) As MAPIFolder
			Return New MAPIFolder(Me, m_session.GetDefaultFolder(CType(FolderType, rdoDefaultFolders)))
		End Function
		Public Function GetFolderFromID(EntryIDFolder As String, Optional EntryIDStore As Object = Nothing) As MAPIFolder
			' The store ID is ignored and an unknown ID gives Nothing, whereas Outlook raises an
			' error when no folder matches.
			Dim f = m_session.GetFolderFromID(EntryIDFolder)
			Return If(f Is Nothing, Nothing, New MAPIFolder(Me, f))
		End Function
	End Class

	Public Class MAPIFolder
		Private ReadOnly m_ns As [NameSpace]
		Private ReadOnly m_folder As RDOFolder
		Friend Sub New(ns As [NameSpace], folder As RDOFolder)
			m_ns = ns
			m_folder = folder
		End Sub
		Public ReadOnly Property MAPIOBJECT As Object
			Get
				Return m_folder
			End Get
		End Property
		Public ReadOnly Property EntryID As String
			Get
				Return m_folder.EntryID
			End Get
		End Property
		Public ReadOnly Property StoreID As String
			Get
				Return m_folder.StoreID
			End Get
		End Property
		Public ReadOnly Property Name As String
			Get
				Return m_folder.Name
			End Get
		End Property
		''' <summary>The folder's messages as they are on disk now.</summary>
		Public ReadOnly Property Items As Items
			Get
				' Each read builds a fresh list from the store, so an Items object does not follow
				' messages added or removed later, unlike Outlook's live Items collection.
				Return New Items(m_folder.Items.Cast(Of RDOMail).Select(Function(m) New MailItem(m_ns, m)).ToList())
			End Get
		End Property
	End Class

	Public Class Items
		Implements IEnumerable
		Private ReadOnly m_list As List(Of MailItem)
		Friend Sub New(list As List(Of MailItem))
			m_list = list
		End Sub
		Public ReadOnly Property Count As Integer
			Get
				Return m_list.Count
			End Get
		End Property
		Default Public ReadOnly Property Item(index As Integer) As MailItem
			Get
				Return m_list(index - 1)
			End Get
		End Property
		Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return m_list.GetEnumerator()
		End Function
	End Class

	Public Class MailItem
		Private ReadOnly m_ns As [NameSpace]
		Private ReadOnly m_mail As RDOMail
		Private m_dirty As Boolean
		Private m_inspector As Inspector
		Friend Sub New(ns As [NameSpace], mail As RDOMail)
			m_ns = ns
			m_mail = mail
		End Sub
		''' <summary>The RDOMail (RDOSession.GetRDOObjectFromOutlookObject returns it).</summary>
		Public ReadOnly Property MAPIOBJECT As Object
			Get
				Return m_mail
			End Get
		End Property
		Public ReadOnly Property [Class] As OlObjectClass
			Get
				' Every message class other than IPM.Schedule.Meeting* counts as olMail, and
				' meeting responses count as requests, whereas Outlook gives reports, responses
				' and other kinds their own class values.
				Return If(m_mail.MessageClass.StartsWith("IPM.Schedule.Meeting", StringComparison.OrdinalIgnoreCase), OlObjectClass.olMeetingRequest, OlObjectClass.olMail)
			End Get
		End Property
		Public ReadOnly Property EntryID As String
			Get
				Return m_mail.EntryID
			End Get
		End Property
		Public Property Subject As String
			Get
				Return m_mail.Subject
			End Get
			Set(value As String)
				m_mail.Subject = value
				m_dirty = True
			End Set
		End Property
		Public Property Body As String
			Get
				Return m_mail.Body
			End Get
			Set(value As String)
				m_mail.Body = value
				m_dirty = True
			End Set
		End Property
		''' <summary>False for a new item or one changed through this object since it was loaded or saved.</summary>
		Public ReadOnly Property Saved As Boolean
			Get
				Return Not m_dirty AndAlso m_mail.EntryID <> ""
			End Get
		End Property
		Public Sub Save()
			m_mail.Save()
			m_dirty = False
		End Sub
		Public Function GetInspector() As Inspector
			If m_inspector Is Nothing Then m_inspector = New Inspector(m_ns.App, Me)
			Return m_inspector
		End Function
		''' <summary>Opens the item's inspector, which ActiveInspector then returns.</summary>
		Public Sub Display(Optional Modal As Object = False)
			GetInspector().Activate()
		End Sub
		''' <summary>Saves as SaveMode says (olPromptForSave asks only when not Saved), then closes the inspector.</summary>
		Public Sub Close(SaveMode As OlInspectorClose)
			If Not Saved Then
				If SaveMode = OlInspectorClose.olSave Then Save()
				If SaveMode = OlInspectorClose.olPromptForSave Then
					Select Case MsgBox("Do you want to save changes?", MsgBoxStyle.YesNoCancel, Subject)
						Case MsgBoxResult.Yes : Save()
						Case MsgBoxResult.Cancel : Return
					End Select
				End If
			End If
			If m_inspector IsNot Nothing Then m_inspector.Closed()
		End Sub
	End Class

	Public Class Inspector
		Private ReadOnly m_app As Application
		Private ReadOnly m_item As MailItem
		Public Event Close()
		Friend Sub New(app As Application, item As MailItem)
			m_app = app
			m_item = item
		End Sub
		Public ReadOnly Property CurrentItem As Object
			Get
				Return m_item
			End Get
		End Property
		''' <summary>Makes this the inspector ActiveInspector returns.</summary>
		Public Sub Activate()
			m_app.OpenInspectors.Remove(Me)
			m_app.OpenInspectors.Add(Me)
		End Sub
		Friend Sub Closed()
			If Not m_app.OpenInspectors.Remove(Me) Then Return
			RaiseEvent Close()
		End Sub
	End Class

	Public Class Explorer
	End Class
End Namespace
