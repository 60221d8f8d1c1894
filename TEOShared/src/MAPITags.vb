''' <summary>
''' MAPI property tags (property id in the high word, property type in the low word) that the
''' rules read through "http://schemas.microsoft.com/mapi/proptag/0x..." names.
''' </summary>
Public Enum MAPITags As Integer
	PR_HASATTACH = &HE1B000B
	PR_LAST_VERB_EXECUTED = &H10810003
End Enum
