' Keeps an ordered, 1-based collection of CRDORecipient objects with index-based access and
' removal, a search by display name, and a joined list of names. Each public member traps its own
' errors, shows a message box naming itself, and returns a fallback such as False, 0, Nothing or
' an empty string.
Option Explicit On

Imports System.Collections.Generic

Public Class CRDORecipients
    Private m_rdoRecipients As New Collection
    ''' <summary>
    ''' Joins display names in order, e.g. "Ann" and "Bob" give "Ann; Bob"; on error the empty
    ''' initial value is returned.
    ''' </summary>
    Public Function AsAList(Optional ByVal delimiter As String = "; ") As String
        On Error GoTo TypeErr
        AsAList = ""
        Dim i As Integer
        Dim strList As String = ""
        For i = 1 To m_rdoRecipients.Count
            If i > 1 Then
                strList = strList & delimiter
            End If
            Dim myRDORecipient As CRDORecipient = m_rdoRecipients.Item(i)
            strList = strList & myRDORecipient.DisplayName
            myRDORecipient = Nothing
        Next
        Return strList
TypeErr:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, _
            "TimedEmailOrganizer.CRDORecipients.AsAList")
        Return AsAList
    End Function

    ''' <summary>
    ''' Compares each trimmed DisplayName with the argument ignoring case under the current culture;
    ''' the argument itself is not trimmed, so " bob" does not match "Bob".
    ''' </summary>
    Public Function FindByName(ByVal myDisplayName As String) As Boolean
        On Error GoTo TypeErr
        Dim i As Integer
        FindByName = False
        For i = 1 To m_rdoRecipients.Count
            Dim oUseThis As CRDORecipient = m_rdoRecipients.Item(i)
            If (oUseThis.DisplayName.Equals(myDisplayName, StringComparison.CurrentCultureIgnoreCase)) Then
                Return True
            End If
            oUseThis = Nothing
        Next
        Exit Function
TypeErr:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, _
            "TimedEmailOrganizer.CRDORecipients.FindByName")
        Return FindByName
    End Function
    Public ReadOnly Property Count() As Integer
        Get
            On Error GoTo TypeErr
            Count = m_rdoRecipients.Count
            Exit Property
TypeErr:
            YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, _
                "TimedEmailOrganizer.CRDORecipients.Count")
        End Get
    End Property
    ''' <summary>
    ''' Index is 1-based; a bad index yields Nothing after the message.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As CRDORecipient
        Get
            On Error GoTo TypeErr
            Item = m_rdoRecipients.Item(index)
            Exit Property
TypeErr:
            YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, _
                "TimedEmailOrganizer.CRDORecipients.Item")
        End Get
    End Property
    Public Function Add(ByVal myRDORecipient As CRDORecipient) As Boolean
        Add = False
        On Error GoTo TypeErr
        m_rdoRecipients.Add(myRDORecipient)
        Return True
TypeErr:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, _
            "TimedEmailOrganizer.CRDORecipients.Add")
        Return Add
    End Function
    ''' <summary>
    ''' Removes by 1-based position, shifting later items down one; an out-of-range index shows the
    ''' message and returns False.
    ''' </summary>
    Public Function Remove(ByVal index As Integer) As Boolean
        Remove = False
        On Error GoTo TypeErr
        m_rdoRecipients.Remove(index)
        Return True
TypeErr:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, _
            "TimedEmailOrganizer.CRDORecipients.Remove")
        Return Remove
    End Function
End Class
