' Keeps an ordered collection of CRDOFolder entries and persists it through the VB application
' settings store under the "TimedEmailOrganizer" section, as two independent sets chosen by a
' flag, "Outgoing" or "Incoming". SaveForNextTime writes a count key followed by four numbered
' keys per folder, and LoadFromLastTime reads the same keys back, so both must agree on key names.
' Each public member traps its own errors, shows a message box naming itself, and returns a
' fallback instead of raising.
Option Explicit On


Public Class CRDOFolders
    Private m_rdoFolders As Collection = New Collection
    ''' <summary>
    ''' Appends the saved folders to whatever the collection already holds without clearing it, so a
    ''' second call adds them again; returns False after an error message.
    ''' </summary>
    Public Function LoadFromLastTime(Optional ByVal OutgoingSetWanted As Boolean = True) As Boolean
        Dim bSuccess As Boolean = False
        On Error GoTo TypeErr
        Dim strSet As String
        Dim strEntryId As String
        Dim strFullPathName As String
        Dim strName As String
        Dim strStoreId As String
        If OutgoingSetWanted Then
            strSet = "Outgoing"
        Else
            strSet = "Incoming"
        End If
        ' The stored count arrives as a string and is converted implicitly; the "0" default gives
        ' zero iterations when nothing was saved, and a non-numeric value jumps to TypeErr.
        Dim iNumSaved As Integer = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "SavedFolderCount" & strSet, "0")
        Dim iFolder As Integer
        Dim myRDOFolder As CRDOFolder
        For iFolder = 1 To iNumSaved
            myRDOFolder = New CRDOFolder
            ' Keys join prefix, set and position, e.g. folder 2 of the outgoing set reads
            ' "SavedFolderEntryIdOutgoing2"; a missing key yields an empty string.
            strEntryId = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "SavedFolderEntryId" & strSet & iFolder, "")
            strStoreId = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "SavedFolderStoreId" & strSet & iFolder, "")
            strName = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "SavedFolderName" & strSet & iFolder, "")
            strFullPathName = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "SavedFolderFullPathName" & strSet & iFolder, "")
            myRDOFolder.EntryId = strEntryId
            myRDOFolder.StoreId = strStoreId
            myRDOFolder.Name = strName
            myRDOFolder.FullPathName = strFullPathName
            m_rdoFolders.Add(myRDOFolder)
            myRDOFolder = Nothing
        Next
        Return True
TypeErr:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, CType(0, MsgBoxResult), _
            "TimedEmailOrganizer.CRDOFolders.LoadFromLastTime")
        Return bSuccess
    End Function
    Public Function SaveForNextTime(Optional ByVal OutgoingSetWanted As Boolean = True) As Boolean
        Dim bSuccess As Boolean = False
        On Error GoTo TypeErr
        Dim strSet As String
        Dim strEntryId As String
        Dim strFullPathName As String
        Dim strName As String
        Dim strStoreId As String
        If OutgoingSetWanted Then
            strSet = "Outgoing"
        Else
            strSet = "Incoming"
        End If
        ' The count is written first; keys numbered above it from an earlier, larger save stay in
        ' the store but are never read, since loading stops at this count.
        Dim iMax As Integer = m_rdoFolders.Count
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "SavedFolderCount" & strSet, iMax)
        Dim iFolder As Integer
        Dim myRDOFolder As CRDOFolder
        For iFolder = 1 To iMax
            myRDOFolder = m_rdoFolders.Item(iFolder)
            strEntryId = myRDOFolder.EntryId
            strStoreId = myRDOFolder.StoreId
            strName = myRDOFolder.Name
            strFullPathName = myRDOFolder.FullPathName
            SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "SavedFolderEntryId" & strSet & iFolder, strEntryId)
            SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "SavedFolderStoreId" & strSet & iFolder, strStoreId)
            SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "SavedFolderName" & strSet & iFolder, strName)
            SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "SavedFolderFullPathName" & strSet & iFolder, strFullPathName)
            myRDOFolder = Nothing
        Next
        Return True
TypeErr:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, CType(0, MsgBoxResult), _
            "TimedEmailOrganizer.CRDOFolders.SaveForNextTime")
        Return bSuccess
    End Function
    ''' <summary>
    ''' Joins folder names in order, e.g. names A and B give "A; B"; an empty collection gives "",
    ''' and on error the empty initial value is returned rather than a partial list.
    ''' </summary>
    Public Function AsAList(Optional ByVal delimiter As String = "; ") As String
        On Error GoTo TypeErr
        AsAList = ""
        Dim i As Integer
        Dim strList As String = ""
        For i = 1 To m_rdoFolders.Count
            If i > 1 Then
                strList = strList & delimiter
            End If
            Dim myRDOFolder As CRDOFolder = m_rdoFolders.Item(i)
            strList = strList & myRDOFolder.Name
            myRDOFolder = Nothing
        Next
        Return strList
TypeErr:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, _
            "TimedEmailOrganizer.CRDOFolders.AsAList")
        Return AsAList
    End Function
    ''' <summary>
    ''' Matches on EntryId only and skips stored folders whose EntryId is empty, so a folder without
    ''' an id is never reported found; iDebug records how far the loop got for the error message.
    ''' </summary>
    Public Function Find(ByVal myRDOFolder As CRDOFolder) As Boolean
        On Error GoTo TypeErr
        Dim iDebug As Integer = 2
        Find = False
        Dim i As Integer
        For i = 1 To m_rdoFolders.Count
            Dim oUseThis As CRDOFolder = m_rdoFolders.Item(i)
            iDebug = 4
            If oUseThis.EntryId <> "" Then
                iDebug = 6
                If oUseThis.EntryId = myRDOFolder.EntryId Then
                    Find = True
                    Exit For
                End If

            End If
            oUseThis = Nothing
        Next
        Exit Function
TypeErr:
        YSUtil_MsgBox("Error occurred at line " & iDebug & ". Reason: " & Err.Description, MsgBoxResult.Ok, _
            "TimedEmailOrganizer.CRDOFolders.Find")
        Return Find
    End Function
    ''' <summary>
    ''' On error the message is shown and 0 is returned.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            On Error GoTo TypeErr
            Count = m_rdoFolders.Count
            Exit Property
TypeErr:
            YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, _
                "TimedEmailOrganizer.CRDOFolders.Count")
        End Get
    End Property
    ''' <summary>
    ''' Index is 1-based; an out-of-range index shows the message and yields Nothing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As CRDOFolder
        Get
            On Error GoTo TypeErr
            Item = m_rdoFolders.Item(index)
            Exit Property
TypeErr:
            YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, _
                "TimedEmailOrganizer.CRDOFolders.Item")
        End Get
    End Property
    ''' <summary>
    ''' No duplicate check is made here; Find can be used first to test by EntryId.
    ''' </summary>
    Public Function Add(ByVal myRDOFolder As CRDOFolder) As Boolean
        Add = False
        On Error GoTo TypeErr
        m_rdoFolders.Add(myRDOFolder)
        Return True
TypeErr:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, _
            "TimedEmailOrganizer.CRDOFolders.Add")
        Return Add
    End Function
End Class
