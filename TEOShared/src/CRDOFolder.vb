Imports Microsoft.Office.Interop
Imports System.IO
Imports System.Reflection
Imports Redemption

Public Class CRDOFolder
	Private m_name As String
	Private m_fullPathName As String

	Private m_entryId As String
	Private m_storeId As String

	Public Property Name() As String
		Get
			Name = Trim(m_name)
		End Get
		Set(ByVal Value As String)
			m_name = Trim(Value)
		End Set
	End Property

	Public Property FullPathName() As String
		Get
			FullPathName = Trim(m_fullPathName)
		End Get
		Set(ByVal Value As String)

			Dim lastPos As Integer

			m_fullPathName = Trim(Value)

			'Find the place where the full path meets the name
			lastPos = m_fullPathName.LastIndexOf("\")
			If lastPos > 0 Then
				'set the name based upon whatever the last string of the full path is
				m_name = m_fullPathName.Substring(lastPos + 1)
			End If

		End Set
	End Property

	Public Property EntryId() As String
		Get
			EntryId = m_entryId
		End Get
		Set(ByVal Value As String)
			m_entryId = Value
		End Set
	End Property

	Public Property StoreId() As String
		Get
			StoreId = m_storeId
		End Get
		Set(ByVal Value As String)
			m_storeId = Value
		End Set
	End Property

#Region "Fetching functions and Procedures"

	''' <summary>Fetches an Outlook folder</summary>
	''' <param name="myRDOSession" type="RDOSession">Outlook session</param>
	''' <returns>Redemption.RDOFolder</returns>
	Public Function FetchRDOFolder(ByVal myRDOSession As Redemption.RDOSession) As Redemption.RDOFolder

		On Error Resume Next

		' Retrieve a Folder object from its EntryID.
		Dim lineNumber As Integer
		Dim rdoFolderFromID As Redemption.RDOFolder
		Dim rdoFolder2 As Redemption.RDOFolder2
		lineNumber = 2
		'Try GetFolderFromID
		rdoFolderFromID = Nothing
		If m_entryId <> "" Then
			rdoFolderFromID = myRDOSession.GetFolderFromID(m_entryId)
		End If
		lineNumber = 4
		If rdoFolderFromID Is Nothing Then
			If (m_entryId <> "") And (m_storeId <> "") Then
				' Retrieve a Folder object from its EntryID and StoreID.
				rdoFolderFromID = myRDOSession.GetFolderFromID(m_entryId, m_storeId)
			End If
		End If
		lineNumber = 6
		If rdoFolderFromID Is Nothing Then
			If m_fullPathName <> "" Then
				rdoFolderFromID = myRDOSession.GetFolderFromPath(m_fullPathName)
			End If
		End If
		lineNumber = 8
		If rdoFolderFromID Is Nothing Then
			If m_name = "Inbox" Then
				rdoFolderFromID = myRDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
			ElseIf m_name = "Sent Items" Then
				rdoFolderFromID = myRDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderSentMail)
			ElseIf m_name = "Deleted Items" Then
				rdoFolderFromID = myRDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDeletedItems)
			End If
		End If

		If Not rdoFolderFromID Is Nothing Then
			lineNumber = 10
			If m_entryId = "" Then m_entryId = rdoFolderFromID.EntryID
			lineNumber = 12
			If m_storeId = "" Then m_storeId = rdoFolderFromID.StoreID
			lineNumber = 14
			If m_name = "" Then m_name = rdoFolderFromID.Name
			lineNumber = 16
			If m_fullPathName = "" Then
				rdoFolder2 = rdoFolderFromID
				m_fullPathName = rdoFolder2.FolderPath
			End If
		End If
		lineNumber = 18
		' If you've got the pointer to the folder, return it back to the calling program.
		FetchRDOFolder = rdoFolderFromID
	End Function

#End Region

End Class
