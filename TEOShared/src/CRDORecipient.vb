''' <summary>
''' Holds one recipient's display name, e-mail address, address type, address entry id and recipient
''' type as plain properties. DisplayName and EmailAddress are trimmed both when set and when read,
''' so surrounding spaces never reach callers and comparisons such as CRDORecipients.FindByName see
''' trimmed text; Trim also turns Nothing into an empty string. The other three properties store
''' their values unchanged.
''' </summary>
Public Class CRDORecipient
    Private m_displayName As String
    Private m_emailAddress As String
    Private m_recipAddressType As String
    Private m_addressEntryId As String
    Private m_recipType As Integer
    Public Property DisplayName() As String
        Get
            Return Trim(m_displayName)
        End Get
        Set(ByVal Value As String)
            m_displayName = Trim(Value)
        End Set
    End Property
    Public Property EmailAddress() As String
        Get
            Return Trim(m_emailAddress)
        End Get
        Set(ByVal Value As String)
            m_emailAddress = Trim(Value)
        End Set
    End Property
    Public Property RecipAddressType() As String
        Get
            Return m_recipAddressType
        End Get
        Set(ByVal Value As String)
            m_recipAddressType = Value
        End Set
    End Property
    Public Property AddressEntryId() As String
        Get
            Return m_addressEntryId
        End Get
        Set(ByVal Value As String)
            m_addressEntryId = Value
        End Set
    End Property
    Public Property RecipType() As Integer
        Get
            Return m_recipType
        End Get
        Set(ByVal Value As Integer)
            m_recipType = Value
        End Set
    End Property
End Class
