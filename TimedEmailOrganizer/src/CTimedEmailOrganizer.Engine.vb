Imports Redemption
Imports TEOShared

Partial Public Class CTimedEmailOrganizer

    ''' <summary>
    ''' The host's engine object handed to YSStartup. It is called late-bound: olApp,
    ''' YSAddButtonExplorer, YSAddButtonInspector and YSSubscribeToItemEvent.
    ''' </summary>
    Private m_engine As Object

    ''' <summary>
    ''' A message sent through RDO by Send and File bypasses Outlook's own sending, so its
    ''' recipients are not added to the autocomplete list. When AddressEntryAdjustmentWanted is
    ''' set (see EnsureDefaultSettings), each recipient is added here.
    ''' </summary>
    Private Sub PerformAutoCompleteAddition(rdoMail As RDOMail)
        On Error GoTo ErrorHandler

        If Not CBool(GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "AddressEntryAdjustmentWanted", "False")) Then
            Exit Sub
        End If

        Dim nickNames As RDONickNames = m_rdoSession.GetNicknames()
        Dim recipients As RDORecipients = rdoMail.Recipients
        Dim iRecipient As Integer
        For iRecipient = 1 To recipients.Count
            nickNames.Add(recipients.Item(iRecipient))
            WriteToLog("PerformAutoCompleteAddition", "Added to autocomplete: " & recipients.Item(iRecipient).Address)
        Next iRecipient
        nickNames.Save()
        recipients = Nothing
        nickNames = Nothing

        Exit Sub

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.PerformAutoCompleteAddition")
    End Sub

End Class
