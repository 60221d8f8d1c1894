Option Explicit On
Imports TEOShared
Imports TEOShared.SharedGlobals
Imports Microsoft.Win32

Partial Public Class frmEditTimedRule
	Inherits System.Windows.Forms.Form

	Public Delegate Sub AllDoneEventHandler(ByVal results As MsgBoxResult)
	Private Function GetRecipients(ByRef myRDORecipients As CRDORecipients, ByVal ruleACE As String) As Boolean
		On Error GoTo GetRecipientsError

		GetRecipients = False

		Dim i As Integer
		Dim oRDORecipient As CRDORecipient
		Dim oRDOSelectNamesDialog As Redemption.RDOSelectNamesDialog
		Dim oRDORecipient2 As Redemption.RDORecipient
		Dim oRDORecipients As Redemption.RDORecipients = Nothing
		Dim recipAddressEntry As Redemption.RDOAddressEntry

		oRDOSelectNamesDialog = m_rdoSession.GetSelectNamesDialog

		If ruleACE = "ConditionFrom" Then
			oRDOSelectNamesDialog.ActiveRecipientSelector = Redemption.rdoMailRecipientType.olOriginator
			oRDOSelectNamesDialog.NumberOfRecipientSelectors = 1
		ElseIf ruleACE = "ConditionToOrCC" Then
			oRDOSelectNamesDialog.ActiveRecipientSelector = Redemption.rdoMailRecipientType.olTo
			oRDOSelectNamesDialog.NumberOfRecipientSelectors = 2
		ElseIf ruleACE = "ConditionSentOnBehalfOf" Then
			oRDOSelectNamesDialog.ActiveRecipientSelector = Redemption.rdoMailRecipientType.olTo
			oRDOSelectNamesDialog.NumberOfRecipientSelectors = 2
		ElseIf ruleACE = "ActionSendTo" Then
			oRDOSelectNamesDialog.ActiveRecipientSelector = Redemption.rdoMailRecipientType.olTo
			oRDOSelectNamesDialog.NumberOfRecipientSelectors = 2
		End If
		oRDOSelectNamesDialog.AllowMultipleSelection = True
		oRDOSelectNamesDialog.SetDefaultDisplayMode(Redemption.rdoDefaultSelectNamesDisplayMode.olDefaultMail)

		'Disable resolution in case of it is not an email
		oRDOSelectNamesDialog.ForceResolution = False

		oRDORecipients = oRDOSelectNamesDialog.Recipients

		' Seed the dialog with the current list. For each recipient, try the stored address entry
		' ID first, then the display name, then the email address. Each is tried only if the one
		' before added nothing, so no recipient is added twice.
		For i = 1 To myRDORecipients.Count
			oRDORecipient2 = Nothing
			oRDORecipient = myRDORecipients.Item(i)
			If oRDORecipient.AddressEntryId <> "" Then
				recipAddressEntry = m_rdoSession.GetAddressEntryFromID(oRDORecipient.AddressEntryId)
				If recipAddressEntry IsNot Nothing Then
					oRDORecipient2 = oRDORecipients.Add(recipAddressEntry)
				End If
			End If
			If oRDORecipient2 Is Nothing Then
				If oRDORecipient.DisplayName <> "" Then
					oRDORecipient2 = oRDORecipients.Add(oRDORecipient.DisplayName)
				End If
			End If
			If oRDORecipient2 Is Nothing Then
				If oRDORecipient.EmailAddress <> "" Then
					oRDORecipient2 = oRDORecipients.Add(oRDORecipient.EmailAddress)
				End If
			End If
			oRDORecipient = Nothing
		Next i

		oRDOSelectNamesDialog.Recipients = oRDORecipients
		' Display returns True only when the user confirms. On cancel, myRDORecipients is left
		' untouched.
		GetRecipients = oRDOSelectNamesDialog.Display
		If GetRecipients = True Then
			'recipients were selected
			myRDORecipients = Nothing
			' The caller's ByRef list is replaced by a new one that holds only what is now in the
			' dialog.
			myRDORecipients = New CRDORecipients
			oRDORecipients = Nothing
			oRDORecipients = oRDOSelectNamesDialog.Recipients
			For i = 1 To oRDORecipients.Count
				oRDORecipient2 = oRDORecipients.Item(i)
				oRDORecipient = New CRDORecipient
				oRDORecipient.DisplayName = oRDORecipient2.Name
				' With no typed address, all details come from the address entry, including its
				' ID.
				If oRDORecipient2.Address = "" Then
					If oRDORecipient2.AddressEntry IsNot Nothing Then
						recipAddressEntry = oRDORecipient2.AddressEntry
						oRDORecipient.EmailAddress = recipAddressEntry.Address
						oRDORecipient.RecipAddressType = recipAddressEntry.Type
						oRDORecipient.AddressEntryId = recipAddressEntry.ID
						recipAddressEntry = Nothing
					End If
				Else
					If oRDORecipient2.Address <> "" Then
						oRDORecipient.EmailAddress = oRDORecipient2.Address
						oRDORecipient.RecipAddressType = "SMTP"
					End If
					' An address entry, if present, overrides the SMTP values above.
					' AddressEntryId is not set in this branch.
					If oRDORecipient2.AddressEntry IsNot Nothing Then
						recipAddressEntry = oRDORecipient2.AddressEntry
						oRDORecipient.EmailAddress = recipAddressEntry.Address
						oRDORecipient.RecipAddressType = recipAddressEntry.Type
						recipAddressEntry = Nothing
					End If
				End If
				myRDORecipients.Add(oRDORecipient)
				oRDORecipient = Nothing
				oRDORecipient2 = Nothing
			Next
		Else
			'user cancelled
		End If

		oRDORecipients = Nothing
		oRDOSelectNamesDialog = Nothing

		Exit Function

' Any error shows a message and returns. The result is False if the error happens before Display.
GetRecipientsError:
		YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.frmRuleEdit.GetRecipients")
		Exit Function

	End Function

	Private Function FetchNonDefaultStoreRDOFolder(ByVal theEntryId As String) As Redemption.RDOFolder

		' GetFolderFromID raises an error in stores that do not hold the ID. Resume Next plus
		' Err.Clear lets the loop go on to the next store.
		On Error Resume Next

		FetchNonDefaultStoreRDOFolder = Nothing

		Dim myRDOStores As Redemption.RDOStores = m_rdoSession.Stores
		Dim myRDOStore As Redemption.RDOStore
		Dim myRDOFolder As Redemption.RDOFolder
		Dim i As Integer

		' Every store is searched in session order, the default one included. The first match
		' wins; Nothing is returned if no store has the ID.
		For i = 1 To myRDOStores.Count
			myRDOStore = myRDOStores.Item(i)
			myRDOFolder = myRDOStore.GetFolderFromID(theEntryId)
			Err.Clear()
			If myRDOFolder IsNot Nothing Then
				'found
				FetchNonDefaultStoreRDOFolder = myRDOFolder
				WriteToLog("FetchNonDefaultStoreRDOFolder", "Found non default folder in store: " & myRDOStore.Name)
				myRDOStore = Nothing
				Exit For
			End If
			myRDOStore = Nothing
		Next

		myRDOStores = Nothing

	End Function

End Class
