' Stand-in for Redemption's RDOSelectFoldersDialog and RDOSelectNamesDialog: plain Windows Forms
' dialogs over the store's folder tree and the addresses found on its messages.
Namespace Redemption
	Public Class RDOSelectFoldersDialog
		Private ReadOnly m_session As RDOSession
		Public Event OnSelectFolder(Folder As RDOFolder, ByRef EnableOkButton As Boolean)
		Public Event OnBeforeClose(ByRef Cancel As Boolean)
		Public Property AllowMultipleSelection As Boolean
		Public Property AllowSizing As Boolean = True
		Public Property Caption As String = "Select Folder"
		Public Property OkCaption As String = "OK"
		Public Property NewCaption As String = "New..."
		Public Property CancelCaption As String = "Cancel"
		Public Property LabelCaption As String = ""
		Public Property ShowParentFolders As Boolean = True
		''' <summary>
		''' Public folders are never listed, even when this is True, because only the store's own
		''' tree is walked, whereas Redemption then adds the public folder tree.
		''' </summary>
		Public Property ShowPublicFolders As Boolean
		Public Property ShowNewButton As Boolean
		''' <summary>
		''' The window is stored but never made the dialog's owner, whereas Redemption opens the
		''' dialog as a child of it.
		''' </summary>
		Public Property ParentWindow As Object
		Public Property Left As Integer
		Public Property Top As Integer
		Public Property Width As Integer = 400
		Public Property Height As Integer = 450
		Public Property SelectedFolder As RDOFolder
		Public ReadOnly Property SelectedEntryIds As New Strings

		Friend Sub New(s As RDOSession)
			m_session = s
		End Sub

		Private Sub AddNodes(nodes As TreeNodeCollection, folder As RDOFolder)
			Dim n = nodes.Add(folder.EntryID, folder.Name)
			n.Tag = folder
			n.Checked = SelectedEntryIds.Cast(Of String).Contains(folder.EntryID, StringComparer.OrdinalIgnoreCase)
			For Each child As RDOFolder In folder.Folders
				AddNodes(n.Nodes, child)
			Next
		End Sub

		Private Shared Iterator Function AllNodes(nodes As TreeNodeCollection) As IEnumerable(Of TreeNode)
			For Each n As TreeNode In nodes
				Yield n
				For Each c In AllNodes(n.Nodes)
					Yield c
				Next
			Next
		End Function

		''' <summary>True on OK: SelectedFolder (single) or SelectedEntryIds (ticked folders) hold the choice.</summary>
		Public Function Display(Optional Modal As Object = True) As Boolean
			Using f As New Form With {.Text = Caption, .Width = Width, .Height = Height, .MinimizeBox = False, .MaximizeBox = False,
					.FormBorderStyle = If(AllowSizing, FormBorderStyle.Sizable, FormBorderStyle.FixedDialog),
					.StartPosition = If(Left <> 0 AndAlso Top <> 0, FormStartPosition.Manual, FormStartPosition.CenterScreen)}
				If f.StartPosition = FormStartPosition.Manual Then f.Location = New Drawing.Point(Left, Top)
				Dim tree As New TreeView With {.Dock = DockStyle.Fill, .CheckBoxes = AllowMultipleSelection, .HideSelection = False}
				Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 34}
				Dim cancel As New Button With {.Text = CancelCaption, .DialogResult = DialogResult.Cancel}
				Dim ok As New Button With {.Text = OkCaption, .DialogResult = DialogResult.OK}
				Dim newButton As New Button With {.Text = NewCaption, .Visible = ShowNewButton}
				buttons.Controls.AddRange({cancel, ok, newButton})
				Dim label As New Label With {.Text = LabelCaption, .Dock = DockStyle.Top}
				label.Height = label.GetPreferredSize(New Drawing.Size(f.ClientSize.Width, 0)).Height ' every line of the prompt
				f.Controls.AddRange({tree, label, buttons})
				f.AcceptButton = ok
				f.CancelButton = cancel

				Dim root = New RDOStore(m_session).RootFolder
				If ShowParentFolders Then
					AddNodes(tree.Nodes, root)
				Else
					For Each c As RDOFolder In root.Folders : AddNodes(tree.Nodes, c) : Next
				End If
				tree.ExpandAll()
				Dim start = If(SelectedFolder, m_session.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)) ' opens on the Inbox when no folder is given
				If start IsNot Nothing Then
					tree.SelectedNode = AllNodes(tree.Nodes).FirstOrDefault(Function(n) DirectCast(n.Tag, RDOFolder).EntryID = start.EntryID)
				End If
				Dim picked = tree.SelectedNode ' kept here: Mono clears SelectedNode when the form closes
				AddHandler tree.AfterSelect, Sub(o, e)
					picked = e.Node
					Dim enable = True
					RaiseEvent OnSelectFolder(DirectCast(e.Node.Tag, RDOFolder), enable)
					ok.Enabled = enable
				End Sub
				AddHandler newButton.Click, Sub(o, e)
					Dim parent = If(tree.SelectedNode, tree.Nodes(0))
					Dim name = InputBox("Folder name:", NewCaption)
					If name.Trim() = "" Then Return
					Dim folder = DirectCast(parent.Tag, RDOFolder).Folders.Add(name.Trim())
					Dim n = parent.Nodes.Add(folder.EntryID, folder.Name)
					n.Tag = folder
					tree.SelectedNode = n
				End Sub
				AddHandler f.FormClosing, Sub(o, e)
					Dim cancelClose = False
					RaiseEvent OnBeforeClose(cancelClose)
					e.Cancel = cancelClose
				End Sub
				' The dialog always opens modally through ShowDialog whatever Modal holds, whereas
				' Redemption shows it modeless when Modal is False.
				Dim result = f.ShowDialog() = DialogResult.OK
				Left = f.Left : Top = f.Top : Width = f.Width : Height = f.Height
				If Not result Then Return False
				If AllowMultipleSelection Then
					SelectedEntryIds.Clear()
					For Each n In AllNodes(tree.Nodes).Where(Function(x) x.Checked)
						SelectedEntryIds.Add(DirectCast(n.Tag, RDOFolder).EntryID)
					Next
					If SelectedEntryIds.Count = 0 AndAlso picked IsNot Nothing Then SelectedEntryIds.Add(DirectCast(picked.Tag, RDOFolder).EntryID)
					If SelectedEntryIds.Count > 0 Then SelectedFolder = m_session.GetFolderFromID(SelectedEntryIds(1))
				Else
					If picked Is Nothing Then Return False
					SelectedFolder = DirectCast(picked.Tag, RDOFolder)
					SelectedEntryIds.Clear()
					SelectedEntryIds.Add(SelectedFolder.EntryID)
				End If
				Return True
			End Using
		End Function
	End Class

	Public Class RDOSelectNamesDialog
		Private ReadOnly m_session As RDOSession
		Public Property ActiveRecipientSelector As Integer = rdoMailRecipientType.olTo
		Public Property NumberOfRecipientSelectors As Integer = 3
		Public Property AllowMultipleSelection As Boolean = True
		Public Property ForceResolution As Boolean = True
		Public Property Caption As String = "Select Names"
		Public Property Recipients As RDORecipients

		Friend Sub New(s As RDOSession)
			m_session = s
			Recipients = New RDORecipients(s)
		End Sub

		Public Sub SetDefaultDisplayMode(Mode As Integer)
		End Sub

		''' <summary>True on OK: Recipients then holds the chosen names with their types.</summary>
		Public Function Display(Optional Modal As Object = True) As Boolean
			Dim picked = Recipients.Cast(Of RDORecipient).Select(Function(r) New RDORecipient(m_session, r.Name, r.Address) With {.Type = r.Type}).ToList()
			Dim known = m_session.KnownAddresses()
			Using f As New Form With {.Text = Caption, .Width = 620, .Height = 420, .StartPosition = FormStartPosition.CenterScreen}
				Dim book As New ListBox With {.Dock = DockStyle.Left, .Width = 280, .SelectionMode = If(AllowMultipleSelection, SelectionMode.MultiExtended, SelectionMode.One)}
				book.Items.AddRange(known.Select(Function(a) FormatAddress(a(0), a(1))).ToArray())
				Dim typed As New TextBox With {.Dock = DockStyle.Top}
				Dim chosen As New ListBox With {.Dock = DockStyle.Fill}
				Dim middle As New FlowLayoutPanel With {.Dock = DockStyle.Left, .Width = 90, .FlowDirection = FlowDirection.TopDown}
				Dim bottom As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 34}
				Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
				Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
				Dim remove As New Button With {.Text = "Remove"}
				bottom.Controls.AddRange({cancel, ok, remove})
				Dim label = Function(t As Integer) {"From", "To", "Cc", "Bcc"}(t) & ":"
				Dim refresh = Sub()
					chosen.Items.Clear()
					chosen.Items.AddRange(picked.Select(Function(r) label(r.Type) & " " & FormatAddress(r.Name, r.Address)).ToArray())
				End Sub
				Dim types = If(NumberOfRecipientSelectors <= 1, {ActiveRecipientSelector}, {1, 2, 3}.Take(NumberOfRecipientSelectors).ToArray())
				For Each t In types
					Dim thisType = t
					Dim b As New Button With {.Text = label(t) & " ->"}
					AddHandler b.Click, Sub(o, e)
						For Each i As Integer In book.SelectedIndices
							picked.Add(New RDORecipient(m_session, known(i)(0), known(i)(1)) With {.Type = thisType})
						Next
						If typed.Text.Trim() <> "" Then
							Dim r = New RDORecipients(m_session).Add(typed.Text.Trim())
							If Not r.Resolve() AndAlso ForceResolution Then
								MessageBox.Show("Could not resolve '" & typed.Text & "'.", Caption)
								Return
							End If
							r.Type = thisType
							picked.Add(r)
							typed.Text = ""
						End If
						book.ClearSelected()
						refresh()
					End Sub
					middle.Controls.Add(b)
				Next
				AddHandler remove.Click, Sub(o, e)
					If chosen.SelectedIndex >= 0 Then picked.RemoveAt(chosen.SelectedIndex)
					refresh()
				End Sub
				f.Controls.AddRange({chosen, typed, middle, book, bottom})
				f.AcceptButton = ok
				f.CancelButton = cancel
				refresh()
				If f.ShowDialog() <> DialogResult.OK Then Return False
			End Using
			Recipients = New RDORecipients(m_session)
			For Each r In picked
				r.Resolve() ' a name handed in without its address is resolved as a typed one is
				' Every recipient is added with address type SMTP, whatever its address, whereas
				' Redemption keeps each entry's own address type, such as EX for Exchange users.
				Recipients.AddEx(r.Name, r.Address, "SMTP", r.Type)
			Next
			Return True
		End Function
	End Class
End Namespace
