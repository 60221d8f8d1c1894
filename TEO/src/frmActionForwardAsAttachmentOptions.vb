' Lets the user edit a timed rule's forward-as-attachment action: the To, CC and BCC recipients
' plus the subject and body. The caller must set RDOSession and TimedRule before the form loads,
' because Load reads the rule's action and the recipient dialog uses the session. Load copies the
' saved values into the text boxes. The recipient button opens the Redemption select-names dialog,
' prefilled from the rule, and keeps the confirmed selection in m_rdoRecipients. OK splits that
' selection by recipient type and writes it to the action together with the subject and body;
' Cancel closes without touching the rule.
Imports TEOShared

Public Class frmActionForwardAsAttachmentOptions

    ''' <summary>
    ''' Session used to open the select-names dialog and to look up stored address entry IDs; it
    ''' must be set before the recipient button is used.
    ''' </summary>
    Private m_rdoSession As Redemption.RDOSession

    Public Property RDOSession() As Redemption.RDOSession
        Get
            RDOSession = m_rdoSession
        End Get
        Set(ByVal value As Redemption.RDOSession)
            m_rdoSession = value
        End Set
    End Property

    ''' <summary>
    ''' Rule whose Action is read on Load and written on OK; it must be set before the form loads.
    ''' </summary>
    Private m_timedRule As CTimedRule
    ''' <summary>
    ''' Last selection confirmed in the names dialog, or Nothing if none has been confirmed; OK
    ''' replaces the rule's recipient lists only when this is set.
    ''' </summary>
    Private m_rdoRecipients As CRDORecipients
    ''' <summary>
    ''' True while Load fills the text boxes, so their TextChanged handlers do not enable OK for
    ''' values that came from the rule.
    ''' </summary>
    Private m_initializing As Boolean

    Public Property TimedRule() As CTimedRule
        Get
            TimedRule = m_timedRule
        End Get
        Set(ByVal value As CTimedRule)
            m_timedRule = value
        End Set
    End Property

    ''' <summary>
    ''' Opens the names dialog through GetRecipients, which also rewrites the three recipient text
    ''' boxes when the user confirms.
    ''' </summary>
    Private Sub cmdSelectRecipients_Click(sender As Object, e As EventArgs) Handles cmdSelectRecipients.Click
        Dim rdoRecipients As CRDORecipients = GetRecipients()
        ' Nothing means the names dialog was cancelled or failed, so an earlier confirmed selection
        ' and OK keep their current state.
        If rdoRecipients IsNot Nothing Then
            m_rdoRecipients = rdoRecipients
            cmdOk.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Editing the subject enables OK, except while Load is filling the box.
    ''' </summary>
    Private Sub txtSubject_TextChanged(sender As Object, e As EventArgs) Handles txtSubject.TextChanged
        If Not m_initializing Then cmdOk.Enabled = True
    End Sub

    Private Sub txtBody_TextChanged(sender As Object, e As EventArgs) Handles txtBody.TextChanged
        If Not m_initializing Then cmdOk.Enabled = True
    End Sub

    ''' <summary>
    ''' Closing here skips cmdOk_Click, so the rule keeps its earlier values.
    ''' </summary>
    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Writes the form's values into the rule's action and closes the form.
    ''' </summary>
    Private Sub cmdOk_Click(sender As Object, e As EventArgs) Handles cmdOk.Click
        On Error GoTo ProcError

        Dim iRecip As Integer
        Dim rdoRecip As CRDORecipient
        Dim rdoToRecips As New CRDORecipients
        Dim rdoCCRecips As New CRDORecipients
        Dim rdoBCCRecips As New CRDORecipients

        ' If the dialog was never confirmed, the action keeps the recipient lists that Load
        ' displayed.
        If m_rdoRecipients IsNot Nothing Then
            For iRecip = 1 To m_rdoRecipients.Count
                rdoRecip = m_rdoRecipients.Item(iRecip)
                ' A recipient whose type is not To, CC or BCC goes into none of the three lists
                ' and is dropped.
                Select Case rdoRecip.RecipType
                    Case Redemption.rdoMailRecipientType.olTo
                        rdoToRecips.Add(rdoRecip)
                    Case Redemption.rdoMailRecipientType.olCC
                        rdoCCRecips.Add(rdoRecip)
                    Case Redemption.rdoMailRecipientType.olBCC
                        rdoBCCRecips.Add(rdoRecip)
                End Select
                rdoRecip = Nothing
            Next iRecip

            ' The dialog returns the whole selection, so a recipient type with no picked entries
            ' clears the rule's list for that type.
            m_timedRule.Action.ForwardAsAttachmentTo = rdoToRecips

            m_timedRule.Action.ForwardAsAttachmentCC = rdoCCRecips

            m_timedRule.Action.ForwardAsAttachmentBCC = rdoBCCRecips

        End If
        rdoToRecips = Nothing
        rdoCCRecips = Nothing
        rdoBCCRecips = Nothing

        ' Subject and body are written on every OK, whether or not they were edited.
        m_timedRule.Action.ForwardAsAttachmentSubject = txtSubject.Text
        m_timedRule.Action.ForwardAsAttachmentBody = txtBody.Text

        Me.Close()
        Exit Sub

' The form stays open after an error, and any action properties already assigned keep their new
' values.
ProcError:
        SharedGlobals.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.frmActionForwardAsAttachmentOptions.cmdOk")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Shows the rule's saved recipients as "; "-joined display names, fills the subject and body,
    ''' and disables OK until the user changes something.
    ''' </summary>
    Private Sub frmActionForwardAsAttachmentOptions_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        On Error GoTo ProcError
        Dim lineNumber As Integer = 2
        Dim recipients As CRDORecipients
        Dim oRecip As CRDORecipient
        Dim iRecip As Integer
        Dim displayNames As String
        Dim action As CTimedRuleAction

        m_initializing = True

        action = m_timedRule.Action

        ' get the ForwardAsAttachmentTo recipients
        displayNames = ""
        recipients = action.ForwardAsAttachmentTo
        ' The recipient collections are indexed from 1 to Count, so an empty list skips the loop
        ' and leaves the box empty.
        For iRecip = 1 To recipients.Count
            ' lineNumber marks how far Load got for the error message: 2, 4 or 6 for the To, CC or BCC
            ' list plus 10 per recipient read, so failing on the third To recipient reports 32.
            lineNumber = lineNumber + 10
            oRecip = recipients(iRecip)
            ' The separator is added only before the second and later names, so two recipients "A"
            ' and "B" show as "A; B".
            If iRecip > 1 Then displayNames = displayNames & "; "
            displayNames = displayNames & oRecip.DisplayName
            oRecip = Nothing
        Next iRecip

        Me.txtActionForwardEmailTo.Text = displayNames

        recipients = Nothing

        ' get the ForwardAsAttachmentCC recipients
        lineNumber = 4
        displayNames = ""

        recipients = action.ForwardAsAttachmentCC
        For iRecip = 1 To recipients.Count
            lineNumber = lineNumber + 10
            oRecip = recipients(iRecip)
            If iRecip > 1 Then displayNames = displayNames & "; "
            displayNames = displayNames & oRecip.DisplayName
            oRecip = Nothing
        Next iRecip

        Me.txtActionForwardEmailCC.Text = displayNames

        recipients = Nothing

        ' get the ForwardAsAttachmentBCC recipients
        lineNumber = 6
        displayNames = ""
        recipients = action.ForwardAsAttachmentBCC
        For iRecip = 1 To recipients.Count
            lineNumber = lineNumber + 10
            oRecip = recipients(iRecip)
            If iRecip > 1 Then displayNames = displayNames & "; "
            displayNames = displayNames & oRecip.DisplayName
            oRecip = Nothing
        Next iRecip

        Me.txtActionForwardEmailBCC.Text = displayNames

        recipients = Nothing

        txtSubject.Text = m_timedRule.Action.ForwardAsAttachmentSubject

        txtBody.Text = m_timedRule.Action.ForwardAsAttachmentBody

        ' OK is disabled after the subject and body are set; TextChanged cannot enable it because
        ' m_initializing is still True.
        cmdOk.Enabled = False

        m_initializing = False

        Exit Sub

ProcError:
        SharedGlobals.YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.frmActionForwardAsAttachmentOptions.Load")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Shows the names dialog prefilled with the rule's saved recipients. On confirm it returns a
    ''' new list built from the full selection and rewrites the three text boxes; on cancel or error
    ''' it returns Nothing.
    ''' </summary>
    Private Function GetRecipients() As CRDORecipients
        On Error GoTo ProcError

        Dim retval As CRDORecipients = Nothing
        Dim rdoSelDlg As Redemption.RDOSelectNamesDialog
        Dim rdoRecip As Redemption.RDORecipient = Nothing
        Dim rdoRecips As Redemption.RDORecipients = Nothing
        Dim rdoAddrEntry As Redemption.RDOAddressEntry
        Dim oRecipOut As CRDORecipient
        Dim iRecip As Integer
        Dim action As CTimedRuleAction
        Dim recipients As CRDORecipients

        rdoSelDlg = m_rdoSession.GetSelectNamesDialog

        ' Three selectors give the dialog To, CC and BCC wells. With ForceResolution off, names
        ' that do not resolve can still be accepted.
        rdoSelDlg.ActiveRecipientSelector = Redemption.rdoMailRecipientType.olTo
        rdoSelDlg.NumberOfRecipientSelectors = 3
        rdoSelDlg.AllowMultipleSelection = True
        rdoSelDlg.SetDefaultDisplayMode(Redemption.rdoDefaultSelectNamesDisplayMode.olDefaultMail)
        rdoSelDlg.ForceResolution = False
        ' seed the control with the current set of recipients

        ' get the recipients for the delivering to

        action = m_timedRule.Action

        ' The dialog's own collection is filled here and then assigned back to the dialog before
        ' Display.
        rdoRecips = rdoSelDlg.Recipients

        ' Prefilling reads the rule's saved lists, which change only in cmdOk_Click, so opening
        ' the dialog again after an unsaved pick starts from the saved recipients.
        recipients = action.ForwardAsAttachmentTo
        For iRecip = 1 To recipients.Count
            rdoRecip = Nothing
            oRecipOut = recipients(iRecip)
            ' A stored address entry ID is tried first, so the dialog shows the resolved address
            ' book entry.
            If oRecipOut.AddressEntryId <> "" Then
                rdoAddrEntry = m_rdoSession.GetAddressEntryFromID(oRecipOut.AddressEntryId)
                If rdoAddrEntry IsNot Nothing Then
                    rdoRecip = rdoRecips.Add(rdoAddrEntry)
                    rdoRecip.Type = Redemption.rdoMailRecipientType.olTo
                End If
            End If
            ' if the above did not return a recipient, try using the available information
            If rdoRecip Is Nothing Then
                ' The display name is preferred over the e-mail address. An entry with no ID
                ' match, no name and no address is not added.
                If oRecipOut.DisplayName <> "" Then
                    rdoRecip = rdoRecips.Add(oRecipOut.DisplayName)
                    rdoRecip.Type = Redemption.rdoMailRecipientType.olTo
                ElseIf oRecipOut.EmailAddress <> "" Then
                    rdoRecip = rdoRecips.Add(oRecipOut.EmailAddress)
                    rdoRecip.Type = Redemption.rdoMailRecipientType.olTo
                End If
            End If

            oRecipOut = Nothing
        Next iRecip

        recipients = Nothing

        ' get the recipients for the CCing to

        recipients = action.ForwardAsAttachmentCC
        ' Same prefill order as the To loop: entry ID, then display name, then e-mail address,
        ' each typed as CC.
        For iRecip = 1 To recipients.Count
            rdoRecip = Nothing
            oRecipOut = recipients(iRecip)
            If oRecipOut.AddressEntryId <> "" Then
                rdoAddrEntry = m_rdoSession.GetAddressEntryFromID(oRecipOut.AddressEntryId)
                If rdoAddrEntry IsNot Nothing Then
                    rdoRecip = rdoRecips.Add(rdoAddrEntry)
                    rdoRecip.Type = Redemption.rdoMailRecipientType.olCC
                End If
            End If
            ' if the above did not return a recipient, try using the available information
            If rdoRecip Is Nothing Then
                If oRecipOut.DisplayName <> "" Then
                    rdoRecip = rdoRecips.Add(oRecipOut.DisplayName)
                    rdoRecip.Type = Redemption.rdoMailRecipientType.olCC
                ElseIf oRecipOut.EmailAddress <> "" Then
                    rdoRecip = rdoRecips.Add(oRecipOut.EmailAddress)
                    rdoRecip.Type = Redemption.rdoMailRecipientType.olCC
                End If
            End If

            oRecipOut = Nothing
        Next iRecip

        recipients = Nothing

        ' get the recipients for the BCCing to

        recipients = action.ForwardAsAttachmentBCC
        ' Same prefill order again, with each recipient typed as BCC.
        For iRecip = 1 To recipients.Count
            rdoRecip = Nothing
            oRecipOut = recipients(iRecip)
            If oRecipOut.AddressEntryId <> "" Then
                rdoAddrEntry = m_rdoSession.GetAddressEntryFromID(oRecipOut.AddressEntryId)
                If rdoAddrEntry IsNot Nothing Then
                    rdoRecip = rdoRecips.Add(rdoAddrEntry)
                    rdoRecip.Type = Redemption.rdoMailRecipientType.olBCC
                End If
            End If
            ' if the above did not return a recipient, try using the available information
            If rdoRecip Is Nothing Then
                If oRecipOut.DisplayName <> "" Then
                    rdoRecip = rdoRecips.Add(oRecipOut.DisplayName)
                    rdoRecip.Type = Redemption.rdoMailRecipientType.olBCC
                ElseIf oRecipOut.EmailAddress <> "" Then
                    rdoRecip = rdoRecips.Add(oRecipOut.EmailAddress)
                    rdoRecip.Type = Redemption.rdoMailRecipientType.olBCC
                End If
            End If

            oRecipOut = Nothing
        Next iRecip

        recipients = Nothing

        rdoSelDlg.Recipients = rdoRecips

        ' Display returns True only when the user confirms. Otherwise retval stays Nothing and the
        ' text boxes are left unchanged.
        If rdoSelDlg.Display Then
            recipients = Nothing
            recipients = New CRDORecipients
            rdoRecips = Nothing
            rdoRecips = rdoSelDlg.Recipients
            ' the dialog returns the full selection, so rebuild the text from scratch
            txtActionForwardEmailTo.Text = ""
            txtActionForwardEmailCC.Text = ""
            txtActionForwardEmailBCC.Text = ""
            For iRecip = 1 To rdoRecips.Count
                rdoRecip = rdoRecips.Item(iRecip)
                ' Each chosen recipient is copied into a CRDORecipient that keeps the name, type,
                ' address, address type and entry ID needed to prefill the dialog next time.
                oRecipOut = New CRDORecipient
                With oRecipOut
                    .DisplayName = rdoRecip.Name
                    .RecipType = rdoRecip.Type
                    ' A recipient with no address takes its address, type and ID from its address
                    ' entry; without an entry, it keeps only its name and type.
                    If rdoRecip.Address = "" Then
                        If rdoRecip.AddressEntry IsNot Nothing Then
                            rdoAddrEntry = rdoRecip.AddressEntry
                            .EmailAddress = rdoAddrEntry.Address
                            .RecipAddressType = rdoAddrEntry.Type
                            .AddressEntryId = rdoAddrEntry.ID
                            rdoAddrEntry = Nothing
                        End If
                    Else
                        ' An SMTP address is labelled "SMTP". Otherwise the raw address is
                        ' labelled "EX", although an address entry below can still replace both.
                        If rdoRecip.SMTPAddress <> "" Then
                            .EmailAddress = rdoRecip.SMTPAddress
                            .RecipAddressType = "SMTP"
                        ElseIf rdoRecip.Address <> "" Then
                            .EmailAddress = rdoRecip.Address
                            .RecipAddressType = "EX"
                        End If
                        ' When an address entry exists its address and type replace the values
                        ' chosen just above, and its ID is kept for the next prefill.
                        If rdoRecip.AddressEntry IsNot Nothing Then
                            rdoAddrEntry = rdoRecip.AddressEntry
                            .EmailAddress = rdoAddrEntry.Address
                            .RecipAddressType = rdoAddrEntry.Type
                            .AddressEntryId = rdoAddrEntry.ID
                            rdoAddrEntry = Nothing
                        End If
                    End If
                    ' Names are appended per type with "; " between them, the same format Load
                    ' produces.
                    If .RecipType = Redemption.rdoMailRecipientType.olTo Then
                        If txtActionForwardEmailTo.Text <> "" Then
                            txtActionForwardEmailTo.Text =
                                txtActionForwardEmailTo.Text & "; "
                        End If
                        txtActionForwardEmailTo.Text =
                            txtActionForwardEmailTo.Text & .DisplayName
                    ElseIf .RecipType = Redemption.rdoMailRecipientType.olCC Then
                        If txtActionForwardEmailCC.Text <> "" Then
                            txtActionForwardEmailCC.Text =
                                txtActionForwardEmailCC.Text & "; "
                        End If
                        txtActionForwardEmailCC.Text =
                            txtActionForwardEmailCC.Text & .DisplayName
                    ElseIf .RecipType = Redemption.rdoMailRecipientType.olBCC Then
                        If txtActionForwardEmailBCC.Text <> "" Then
                            txtActionForwardEmailBCC.Text =
                                txtActionForwardEmailBCC.Text & "; "
                        End If
                        txtActionForwardEmailBCC.Text =
                            txtActionForwardEmailBCC.Text & .DisplayName
                    End If
                    ' Every selected recipient is added to the result, including one of a type
                    ' outside To, CC and BCC that appears in no text box.
                    recipients.Add(oRecipOut)
                End With
                oRecipOut = Nothing
                rdoRecip = Nothing
            Next iRecip
            retval = recipients
        End If

        rdoRecips = Nothing
        rdoSelDlg = Nothing

        ' Returns before the error label is reached on the normal path.
        Return retval

ProcError:
        ' After an error retval is Nothing unless the confirmed list was already assigned, so the
        ' caller treats most failures like a cancel.
        SharedGlobals.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.frmActionForwardAsAttachmentOptions.GetRecipients")
        Return retval
    End Function

End Class
