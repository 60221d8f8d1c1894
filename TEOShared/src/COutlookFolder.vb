Imports Microsoft.Office.Interop

'''<summary>
''' Summary description for OutlookFilter.
''' </summary>
Partial Public Class COutlookFolder

#Region "Properties"

	Private m_aName As String
	Private m_fullPathName As String

#End Region

End Class
