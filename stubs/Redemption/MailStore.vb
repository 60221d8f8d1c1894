' Stand-in for the MAPI message store behind Redemption (and ADODB.Recordset, which ExecSQL returns).
' The store is a folder on disk named by the TEO_MAILSTORE environment variable; its name is the
' profile name. Each mail folder is a subfolder, each message one .eml file: "Name: value" header
' lines (CRLF), a blank line, the plain-text body. Standard headers: From, To, Cc, Bcc, Subject, Date.
' MAPI properties without a standard header are kept in these X- headers:
'   X-Received-Time, X-Creation-Time, X-Last-Modification-Time, X-Flag-Due-By, X-Reminder-Time
'                                      (dates, "yyyy-MM-dd HH:mm:ss", local time)
'   X-Unread: 1 | 0                    X-Flag-Status: 0 none, 1 complete, 2 marked
'   X-Importance: 0 low, 1 normal, 2 high
'   X-Categories: name; name           X-Last-Verb-Executed: 102 reply, 103 reply all, 104 forward
'   X-Sent-On-Behalf-Of: Name <address>
'   X-Attachment: file name            (one line per attachment)
'   X-User-Property: Name=Value        (one line per user property)
'   X-Message-Class: IPM.Note          (default)
' Nicknames.txt in the store folder holds the auto-complete list (RDOSession.GetNicknames).
' Entry ids are the hex of the path relative to the store ("\Inbox\Sub", "\Inbox\x.eml"), so every
' process sees the same ids; the store id is the hex of the profile name.
Imports System.Text
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Redemption
	Friend Module MailStore
		Friend ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
		Friend ReadOnly NoDate As Date = New Date(4501, 1, 1)

		Friend Function ToHex(s As String) As String
			Return BitConverter.ToString(Encoding.UTF8.GetBytes(s)).Replace("-", "")
		End Function

		Friend Function FromHex(h As String) As String
			Try
				If String.IsNullOrEmpty(h) OrElse h.Length Mod 2 = 1 Then Return Nothing
				Dim b(h.Length \ 2 - 1) As Byte
				For i = 0 To b.Length - 1
					b(i) = Convert.ToByte(h.Substring(i * 2, 2), 16)
				Next
				Return Encoding.UTF8.GetString(b)
			Catch
				Return Nothing
			End Try
		End Function

		Friend Function DiskPath(root As String, rel As String) As String
			Return Path.Combine(root, rel.TrimStart("\"c).Replace("\"c, Path.DirectorySeparatorChar))
		End Function

		''' <summary>Reads a message file into header pairs and body.</summary>
		Friend Sub ReadEml(file As String, headers As List(Of String()), ByRef body As String)
			Dim text = IO.File.ReadAllText(file).Replace(vbCrLf, vbLf)
			Dim split = text.IndexOf(vbLf & vbLf)
			Dim head = If(split < 0, text, text.Substring(0, split))
			body = If(split < 0, "", text.Substring(split + 2)).Replace(vbLf, vbCrLf)
			For Each line In head.Split(ChrW(10))
				If line = "" Then Continue For
				If (line(0) = " "c OrElse line(0) = vbTab) AndAlso headers.Count > 0 Then
					headers(headers.Count - 1)(1) &= " " & line.Trim()
				Else
					Dim c = line.IndexOf(":"c)
					If c > 0 Then headers.Add({line.Substring(0, c).Trim(), line.Substring(c + 1).Trim()})
				End If
			Next
		End Sub

		Friend Sub WriteEml(file As String, headers As List(Of String()), body As String)
			Dim sb As New StringBuilder
			For Each h In headers
				sb.Append(h(0)).Append(": ").Append(h(1)).Append(vbCrLf)
			Next
			sb.Append(vbCrLf).Append((If(body, "")).Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf))
			IO.File.WriteAllText(file, sb.ToString())
		End Sub

		''' <summary>Splits "Name &lt;a@b&gt;, c@d" into {name, address} pairs.</summary>
		Friend Function ParseAddresses(list As String) As List(Of String())
			Dim result As New List(Of String())
			For Each m As Match In Regex.Matches(If(list, ""), "\s*(""[^""]*""|[^,;""]+)+")
				Dim s = m.Value.Trim()
				If s = "" Then Continue For
				Dim a = Regex.Match(s, "^(.*)<([^>]*)>\s*$")
				If a.Success Then
					Dim name = a.Groups(1).Value.Trim().Trim(""""c)
					result.Add({If(name = "", a.Groups(2).Value.Trim(), name), a.Groups(2).Value.Trim()})
				ElseIf s.Contains("@") Then
					result.Add({s, s})
				Else
					result.Add({s.Trim(""""c), ""})
				End If
			Next
			Return result
		End Function

		Friend Function FormatAddress(name As String, address As String) As String
			If address = "" Then Return name
			If name = "" OrElse name = address Then Return address
			Return """" & name & """ <" & address & ">"
		End Function

		Friend Function ParseDate(s As String, fallback As Date) As Date
			If String.IsNullOrEmpty(s) Then Return fallback
			Dim d As Date
			If Date.TryParseExact(s, "yyyy-MM-dd HH:mm:ss", Inv, DateTimeStyles.None, d) Then Return d
			Dim dto As DateTimeOffset
			Dim t = Regex.Replace(s.Trim(), "\s*\(.*\)$", "")
			t = Regex.Replace(t, "([+-]\d\d)(\d\d)$", "$1:$2")
			If DateTimeOffset.TryParse(t, Inv, DateTimeStyles.AllowWhiteSpaces, dto) Then Return dto.LocalDateTime
			If Date.TryParse(s, Inv, DateTimeStyles.None, d) Then Return d
			Return fallback
		End Function

		Friend Function FormatDate(d As Date) As String
			Return d.ToString("yyyy-MM-dd HH:mm:ss", Inv)
		End Function

		Friend Function FormatRfcDate(d As Date) As String
			Dim off = TimeZoneInfo.Local.GetUtcOffset(d)
			Return d.ToString("ddd, dd MMM yyyy HH:mm:ss ", Inv) & If(off < TimeSpan.Zero, "-", "+") & off.Duration().ToString("hhmm")
		End Function

		''' <summary>A file name not yet used in the folder.</summary>
		Friend Function NewFileName(dir As String, Optional wanted As String = Nothing) As String
			If wanted IsNot Nothing AndAlso Not IO.File.Exists(Path.Combine(dir, wanted)) Then Return wanted
			Dim n = Date.Now.ToString("yyyyMMdd-HHmmss-fff", Inv)
			Dim i = 0
			Do While IO.File.Exists(Path.Combine(dir, n & If(i = 0, "", "-" & i) & ".eml"))
				i += 1
			Loop
			Return n & If(i = 0, "", "-" & i) & ".eml"
		End Function
	End Module
End Namespace

Namespace ADODB
	''' <summary>The rows ExecSQL found, walked with a cursor as ADO does.</summary>
	Public Class Recordset
		Private ReadOnly m_rows As DataRow()
		Private m_pos As Integer

		Friend Sub New(rows As DataRow())
			m_rows = rows
		End Sub

		Public ReadOnly Property RecordCount As Integer
			Get
				Return m_rows.Length
			End Get
		End Property
		Public Sub MoveLast()
			m_pos = m_rows.Length - 1
		End Sub
		Public Sub MovePrevious()
			m_pos -= 1
		End Sub
		Public ReadOnly Property Fields As Fields
			Get
				Return New Fields(m_rows(m_pos))
			End Get
		End Property
	End Class

	Public Class Fields
		Private ReadOnly m_row As DataRow
		Friend Sub New(row As DataRow)
			m_row = row
		End Sub
		Default Public ReadOnly Property Item(index As Object) As Field
			Get
				Dim col = If(TypeOf index Is String, m_row.Table.Columns(CStr(index)), m_row.Table.Columns(CInt(index)))
				If col Is Nothing Then Throw New ArgumentException("Item cannot be found in the collection: " & CStr(index))
				Return New Field(col.ColumnName, m_row(col))
			End Get
		End Property
	End Class

	Public Class Field
		Public ReadOnly Property Name As String
		Public ReadOnly Property Value As Object
		Friend Sub New(n As String, v As Object)
			Name = n
			Value = v
		End Sub
	End Class
End Namespace
