''' <summary>
''' Splits a raw address string of the form "Name &lt;address&gt;" into a display name and an
''' address when RawAddress is set. The two parts can then be read or overwritten on their own, and
''' doing so leaves the stored raw string unchanged.
''' </summary>
Public Class CEMailAddress
    Private m_rawEMailAddress As String
    Private m_name As String
    Private m_address As String

    Public Property RawAddress() As String
        Get
            RawAddress = m_rawEMailAddress
        End Get
        Set(ByVal Value As String)
            Dim bracketPos As Integer
            m_rawEMailAddress = Value
            bracketPos = Value.IndexOf("<")
            ' Example: "Ann <x>" gives name "Ann" and address "x". A "<" at index 0 gives an empty
            ' name and the whole value, brackets included, as the address.
            If bracketPos > 0 Then
                m_name = Value.Substring(0, bracketPos).TrimEnd()
                m_address = Value.Substring(bracketPos + 1)
                ' Every ">" is removed, not only the closing one.
                m_address = m_address.Replace(">", "")
            Else
                m_name = ""
                m_address = Value
            End If
        End Set
    End Property

    Public Property name() As String
        Get
            name = m_name
        End Get
        Set(ByVal Value As String)
            m_name = Value
        End Set
    End Property

    Public Property address() As String
        Get
            address = m_address
        End Get
        Set(ByVal Value As String)
            m_address = Value
        End Set
    End Property
End Class
