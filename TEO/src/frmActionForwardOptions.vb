' A dialog for editing the recipients that a timed rule's action forwards to. The caller sets
' RDOSession and TimedRule before showing the form. Load lists the rule's stored To, CC and BCC
' names and disables OK. Select Recipients opens the address book prefilled with those lists; a
' confirmed pick is kept in m_rdoRecipients and enables OK. OK then splits that pick by recipient
' type and writes the three lists back to the rule's action, while Cancel closes without touching
' the rule.
Imports System.ComponentModel
Imports TEOShared.SharedGlobals
Imports Redemption

Public Class frmActionForwardOptions

    ''' <summary>
    ''' Used to open the address book and to resolve stored address entry IDs. It must be set before
    ''' Select Recipients is clicked, otherwise the first use raises an error that the handler
    ''' reports.
    ''' </summary>
    Private m_rdoSession As RDOSession
    ''' <summary>
    ''' The rule whose action lists are read on load and replaced on OK. It must be set before the
    ''' form loads, because Load reads its Action straight away.
    ''' </summary>
    Private m_timedRule As TEOShared.CTimedRule
    ''' <summary>
    ''' Holds the latest address book selection. It stays Nothing until the user confirms a pick,
    ''' and each new confirmed pick replaces it; a cancelled one leaves it as it was.
    ''' </summary>
    Private m_rdoRecipients As TEOShared.CRDORecipients

    Property RDOSession As Redemption.RDOSession
        Get
            RDOSession = m_rdoSession
        End Get
        Set(RDOSessionValue As Redemption.RDOSession)
            m_rdoSession = RDOSessionValue
        End Set
    End Property


    Property TimedRule As TEOShared.CTimedRule
        Get
            TimedRule = m_timedRule
        End Get
        Set(TimedRuleValue As TEOShared.CTimedRule)
            m_timedRule = TimedRuleValue
        End Set
    End Property

    ''' <summary>
    ''' Runs the address book and, only on a confirmed pick, stores it and enables OK. Because Load
    ''' disables OK, this is the path that makes OK usable.
    ''' </summary>
    Private Sub cmdSelectRecipients_Click(sender As Object, e As EventArgs) Handles cmdSelectRecipients.Click
        On Error GoTo ErrorHandler

        Dim rdoRecipients As TEOShared.CRDORecipients
        rdoRecipients = GetRecipients()

        ' Nothing means the user cancelled or an error occurred, so an earlier confirmed pick and
        ' OK keep their current state.
        If rdoRecipients Is Nothing Then GoTo CleanUp

        m_rdoRecipients = rdoRecipients
        cmdOk.Enabled = True

CleanUp:
        Exit Sub

ErrorHandler:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.frmActionForwardOptions.cmdSelectRecipients.Click")
        GoTo CleanUp
    End Sub

    ''' <summary>
    ''' Closes without changing the rule, so any confirmed pick held in m_rdoRecipients is discarded
    ''' with the form.
    ''' </summary>
    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Sorts the confirmed pick into new To, CC and BCC lists by each recipient's type and assigns
    ''' them to the rule's action. For example, a pick of A (To) and B (BCC) gives ForwardTo [A],
    ''' ForwardCC empty and ForwardBCC [B]. A recipient with any other type goes into no list.
    ''' </summary>
    Private Sub cmdOk_Click(sender As Object, e As EventArgs) Handles cmdOk.Click
        On Error GoTo ErrorHandler

        Dim i As Integer
        Dim rdoRecipient As TEOShared.CRDORecipient
        Dim rdoRecipientsTo As TEOShared.CRDORecipients = New TEOShared.CRDORecipients
        Dim rdoRecipientsCC As TEOShared.CRDORecipients = New TEOShared.CRDORecipients
        Dim rdoRecipientsBCC As TEOShared.CRDORecipients = New TEOShared.CRDORecipients

        ' With no confirmed pick, the rule is left as it is and the form just closes.
        If m_rdoRecipients IsNot Nothing Then
            ' The recipient collection is indexed from 1 to Count, so an empty pick skips the loop
            ' and clears all three lists.
            For i = 1 To m_rdoRecipients.Count
                rdoRecipient = m_rdoRecipients.Item(i)
                If rdoRecipient.RecipType = rdoMailRecipientType.olTo Then
                    rdoRecipientsTo.Add(rdoRecipient)
                ElseIf rdoRecipient.RecipType = rdoMailRecipientType.olCC Then
                    rdoRecipientsCC.Add(rdoRecipient)
                ElseIf rdoRecipient.RecipType = rdoMailRecipientType.olBCC Then
                    rdoRecipientsBCC.Add(rdoRecipient)
                End If
                rdoRecipient = Nothing
            Next i

            ' The address book returns the whole selection, so a type left empty there clears
            ' the rule's list for that type.
            m_timedRule.Action.ForwardTo = rdoRecipientsTo

            m_timedRule.Action.ForwardCC = rdoRecipientsCC

            m_timedRule.Action.ForwardBCC = rdoRecipientsBCC
        End If

        rdoRecipientsTo = Nothing
        rdoRecipientsCC = Nothing
        rdoRecipientsBCC = Nothing
        ' The form closes only when no error occurred; on an error the handler shows a message and
        ' the form stays open.
        Me.Close()

CleanUp:
        Exit Sub

ErrorHandler:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.frmActionForwardOptions.cmdOk")
        GoTo CleanUp

    End Sub

    ''' <summary>
    ''' Shows each stored list as display names joined by "; ", so a To list of A and B reads "A;
    ''' B". OK stays disabled until a new pick is confirmed.
    ''' </summary>
    Private Sub frmActionForwardOptions_Load(sender As Object, e As EventArgs) Handles Me.Load
        On Error GoTo ErrorHandler

        Dim i As Integer
        Dim recipients As TEOShared.CRDORecipients
        Dim rdoRecipient As TEOShared.CRDORecipient
        Dim displayNames As String
        Dim action As TEOShared.CTimedRuleAction
        ' lineNumber only labels where an error happened in the message. In each loop it grows by
        ' 10 per recipient, so starting from 2, a failure on the second To recipient reports 22.
        Dim lineNumber As Integer = 2

        action = m_timedRule.Action
        displayNames = ""

        '** Retrieve ForwardTo addresses
        recipients = action.ForwardTo
        For i = 1 To recipients.Count
            lineNumber += 10
            rdoRecipient = recipients.Item(i)
            If i > 1 Then displayNames = displayNames & "; "
            displayNames = displayNames & rdoRecipient.DisplayName
            rdoRecipient = Nothing
        Next i
        txtActionForwardEmailTo.Text = displayNames

        recipients = Nothing

        '** Retrieve ForwardCC addresses
        lineNumber = 4
        displayNames = ""
        recipients = action.ForwardCC
        For i = 1 To recipients.Count
            lineNumber += 10
            rdoRecipient = recipients.Item(i)
            If i > 1 Then displayNames = displayNames & "; "
            displayNames = displayNames & rdoRecipient.DisplayName
            rdoRecipient = Nothing
        Next i
        txtActionForwardEmailCC.Text = displayNames

        recipients = Nothing

        '** Retrieve ForwardBCC addresses
        lineNumber = 6
        displayNames = ""
        recipients = action.ForwardBCC
        For i = 1 To recipients.Count
            lineNumber += 10
            rdoRecipient = recipients.Item(i)
            If i > 1 Then displayNames = displayNames & "; "
            displayNames = displayNames & rdoRecipient.DisplayName
            rdoRecipient = Nothing
        Next i
        txtActionForwardEmailBCC.Text = displayNames

        recipients = Nothing

        cmdOk.Enabled = False

CleanUp:
        Exit Sub

ErrorHandler:
        Call YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.frmActionForwardOptions.Load")
        GoTo CleanUp

    End Sub

    ''' <summary>
    ''' Opens the address book prefilled with the rule's current lists. On confirm, it builds a new
    ''' recipient list from the dialog's whole selection and rewrites the three text boxes to match.
    ''' </summary>
    Private Function GetRecipients() As TEOShared.CRDORecipients
        On Error GoTo ErrorHandler

        Dim i As Integer
        Dim rdoSelectNamesDialog As Redemption.RDOSelectNamesDialog
        Dim rdoAddressEntry As Redemption.RDOAddressEntry
        Dim action As TEOShared.CTimedRuleAction
        Dim recipients As TEOShared.CRDORecipients
        Dim recipient As TEOShared.CRDORecipient
        Dim outlookRecipient As Redemption.RDORecipient
        Dim outlookRecipients As Redemption.RDORecipients
        Dim lineNumber As Integer = 2

        ' Set first so that a cancel, or any error that jumps to the handler, returns Nothing,
        ' which the caller treats as "keep the previous state".
        GetRecipients = Nothing
        outlookRecipients = Nothing

        lineNumber = 4
        rdoSelectNamesDialog = m_rdoSession.GetSelectNamesDialog


        lineNumber = 6
        ' Three selectors give the dialog separate To, CC and BCC boxes, with To active when it
        ' opens.
        rdoSelectNamesDialog.ActiveRecipientSelector = rdoMailRecipientType.olTo
        rdoSelectNamesDialog.NumberOfRecipientSelectors = 3

        lineNumber = 8
        rdoSelectNamesDialog.AllowMultipleSelection = True

        rdoSelectNamesDialog.SetDefaultDisplayMode(rdoDefaultSelectNamesDisplayMode.olDefaultMail)
        rdoSelectNamesDialog.ForceResolution = False

        lineNumber = 10
        action = m_timedRule.Action

        ' Recipients added to this collection are assigned back to the dialog before Display, so
        ' the stored lists appear already filled in.
        outlookRecipients = rdoSelectNamesDialog.Recipients

        lineNumber = 12
        recipients = action.ForwardTo
        For i = 1 To recipients.Count
            outlookRecipient = Nothing
            recipient = recipients.Item(i)

            lineNumber = 14
            ' Each stored recipient is added by the first identifier that works: the address entry
            ' ID if the session returns an entry for it, else the display name, else the email
            ' address. A recipient with none of these is skipped. For example, a recipient whose
            ' ID yields no entry but whose name is "A" is added as "A".
            If recipient.AddressEntryId <> "" Then
                rdoAddressEntry = m_rdoSession.GetAddressEntryFromID(recipient.AddressEntryId)
                If rdoAddressEntry IsNot Nothing Then
                    outlookRecipient = outlookRecipients.Add(rdoAddressEntry)
                    outlookRecipient.Type = rdoMailRecipientType.olTo
                End If
            End If

            lineNumber = 16
            If outlookRecipient Is Nothing Then
                If recipient.DisplayName <> "" Then
                    outlookRecipient = outlookRecipients.Add(recipient.DisplayName)
                    outlookRecipient.Type = rdoMailRecipientType.olTo
                End If
            End If

            lineNumber = 18
            If outlookRecipient Is Nothing Then
                If recipient.EmailAddress <> "" Then
                    outlookRecipient = outlookRecipients.Add(recipient.EmailAddress)
                    outlookRecipient.Type = rdoMailRecipientType.olTo
                End If
            End If

            recipient = Nothing
        Next i

        recipients = Nothing

        lineNumber = 20
        ' CC recipients go through the same three-step fallback as To, typed as CC.
        recipients = action.ForwardCC
        For i = 1 To recipients.Count
            outlookRecipient = Nothing
            recipient = recipients.Item(i)

            lineNumber = 22
            If recipient.AddressEntryId <> "" Then
                rdoAddressEntry = m_rdoSession.GetAddressEntryFromID(recipient.AddressEntryId)
                If rdoAddressEntry IsNot Nothing Then
                    outlookRecipient = outlookRecipients.Add(rdoAddressEntry)
                    outlookRecipient.Type = rdoMailRecipientType.olCC
                End If
            End If

            lineNumber = 24
            If outlookRecipient Is Nothing Then
                If recipient.DisplayName <> "" Then
                    outlookRecipient = outlookRecipients.Add(recipient.DisplayName)
                    outlookRecipient.Type = rdoMailRecipientType.olCC
                End If
            End If

            lineNumber = 26
            If outlookRecipient Is Nothing Then
                If recipient.EmailAddress <> "" Then
                    outlookRecipient = outlookRecipients.Add(recipient.EmailAddress)
                    outlookRecipient.Type = rdoMailRecipientType.olCC
                End If
            End If

            recipient = Nothing
        Next i

        recipients = Nothing

        lineNumber = 28
        ' BCC recipients go through the same fallback, typed as BCC.
        recipients = action.ForwardBCC
        For i = 1 To recipients.Count
            outlookRecipient = Nothing
            recipient = recipients.Item(i)

            lineNumber = 30
            If recipient.AddressEntryId <> "" Then
                rdoAddressEntry = m_rdoSession.GetAddressEntryFromID(recipient.AddressEntryId)
                If rdoAddressEntry IsNot Nothing Then
                    outlookRecipient = outlookRecipients.Add(rdoAddressEntry)
                    outlookRecipient.Type = rdoMailRecipientType.olBCC
                End If
            End If

            lineNumber = 32
            If outlookRecipient Is Nothing Then
                If recipient.DisplayName <> "" Then
                    outlookRecipient = outlookRecipients.Add(recipient.DisplayName)
                    outlookRecipient.Type = rdoMailRecipientType.olBCC
                End If
            End If

            lineNumber = 34
            If outlookRecipient Is Nothing Then
                If recipient.EmailAddress <> "" Then
                    outlookRecipient = outlookRecipients.Add(recipient.EmailAddress)
                    outlookRecipient.Type = rdoMailRecipientType.olBCC
                End If
            End If

            recipient = Nothing
        Next i

        recipients = Nothing

        '** The process for selecting and adding any additional required recipients will be done here.
        lineNumber = 36
        rdoSelectNamesDialog.Recipients = outlookRecipients

        lineNumber = 38
        ' Only a True result from Display builds a result. Otherwise the function returns the
        ' Nothing set at its start, and the text boxes keep their old text.
        If rdoSelectNamesDialog.Display Then
            lineNumber = 40
            recipients = Nothing
            recipients = New TEOShared.CRDORecipients
            outlookRecipients = Nothing
            ' The dialog's collection holds the final selection, including the prefilled
            ' recipients, so the result replaces the stored lists rather than adding to them.
            outlookRecipients = rdoSelectNamesDialog.Recipients
            ' The boxes are cleared and rebuilt from the selection, so they show the new pick even
            ' before OK writes it to the rule.
            txtActionForwardEmailTo.Text = ""
            txtActionForwardEmailCC.Text = ""
            txtActionForwardEmailBCC.Text = ""
            For i = 1 To outlookRecipients.Count
                lineNumber = 42
                outlookRecipient = outlookRecipients.Item(i)
                recipient = New TEOShared.CRDORecipient
                recipient.DisplayName = outlookRecipient.Name
                recipient.RecipType = outlookRecipient.Type
                lineNumber = 44
                ' With no Address, only the address entry can supply the email, address type and
                ' ID. If it is also missing, the recipient keeps only its name and type.
                If outlookRecipient.Address = "" Then
                    If outlookRecipient.AddressEntry IsNot Nothing Then
                        rdoAddressEntry = outlookRecipient.AddressEntry
                        recipient.EmailAddress = rdoAddressEntry.Address
                        recipient.RecipAddressType = rdoAddressEntry.Type
                        recipient.AddressEntryId = rdoAddressEntry.ID
                        rdoAddressEntry = Nothing
                    End If
                Else
                    lineNumber = 46
                    ' An SMTP address is preferred and labelled SMTP. Otherwise the raw address is
                    ' kept and labelled EX.
                    If outlookRecipient.SMTPAddress <> "" Then
                        recipient.EmailAddress = outlookRecipient.SMTPAddress
                        recipient.RecipAddressType = "SMTP"
                    ElseIf outlookRecipient.Address <> "" Then
                        recipient.EmailAddress = outlookRecipient.Address
                        recipient.RecipAddressType = "EX"
                    End If

                    ' When an address entry exists, its address and type override the values set
                    ' just above, and its ID is kept for the next prefill.
                    If outlookRecipient.AddressEntry IsNot Nothing Then
                        rdoAddressEntry = outlookRecipient.AddressEntry
                        recipient.EmailAddress = rdoAddressEntry.Address
                        recipient.RecipAddressType = rdoAddressEntry.Type
                        recipient.AddressEntryId = rdoAddressEntry.ID
                        rdoAddressEntry = Nothing
                    End If
                End If

                lineNumber = 48
                ' A "; " separator is added only when the box already has text, so To picks A then
                ' B read "A; B". A recipient of any other type is shown in no box but is still
                ' added to the result.
                If recipient.RecipType = rdoMailRecipientType.olTo Then
                    If txtActionForwardEmailTo.Text <> "" Then
                        txtActionForwardEmailTo.Text = txtActionForwardEmailTo.Text & "; "
                    End If
                    txtActionForwardEmailTo.Text = txtActionForwardEmailTo.Text & recipient.DisplayName
                ElseIf recipient.RecipType = rdoMailRecipientType.olCC Then
                    If txtActionForwardEmailCC.Text <> "" Then
                        txtActionForwardEmailCC.Text = txtActionForwardEmailCC.Text & "; "
                    End If
                    txtActionForwardEmailCC.Text = txtActionForwardEmailCC.Text & recipient.DisplayName
                ElseIf recipient.RecipType = rdoMailRecipientType.olBCC Then
                    If txtActionForwardEmailBCC.Text <> "" Then
                        txtActionForwardEmailBCC.Text = txtActionForwardEmailBCC.Text & "; "
                    End If
                    txtActionForwardEmailBCC.Text = txtActionForwardEmailBCC.Text & recipient.DisplayName
                End If

                lineNumber = 50
                ' The result keeps every selected recipient with its type, which OK later uses to
                ' split the list into To, CC and BCC.
                recipients.Add(recipient)
                recipient = Nothing
                outlookRecipient = Nothing
            Next i
            GetRecipients = recipients
        End If

        outlookRecipients = Nothing
        rdoSelectNamesDialog = Nothing

CleanUp:
        Exit Function

ErrorHandler:
        ' The message reports the last lineNumber tag reached, for example 16 when the error
        ' happens in the To display-name fallback.
        Call YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.frmActionForwardOptions.GetRecipients")
        GoTo CleanUp
    End Function

End Class
