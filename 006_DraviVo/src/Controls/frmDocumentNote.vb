Option Strict Off

''' <summary>
''' Notes of a document (ThDocument.Notes): the list of notes, and a box to write a new one, which is added with
''' the user's name and the date when "Add" is pressed. Opened modally by ThDocumentViewer.
''' </summary>
Public Class frmDocumentNote
    Inherits Form

    ''' <summary>
    ''' Set once in the constructor; every list refresh and every added note go through this
    ''' document's Notes.
    ''' </summary>
    Private ReadOnly _document As ThDocument
    Private ReadOnly lvNotes As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}
    Private ReadOnly txtTitle As New TextBox With {.Dock = DockStyle.Top}
    Private ReadOnly txtBody As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly btnAdd As New Button With {.Text = "Add", .Dock = DockStyle.Right}
    ''' <summary>
    ''' Its DialogResult OK ends the modal ShowDialog call when pressed, with no Click handler
    ''' needed.
    ''' </summary>
    Private ReadOnly btnClose As New Button With {.Text = "Close", .Dock = DockStyle.Right, .DialogResult = DialogResult.OK}

    Public Sub New(oDocument As ThDocument)
        _document = oDocument
        Text = "Notes"
        Width = 560 : Height = 420
        StartPosition = FormStartPosition.CenterParent
        lvNotes.Columns.Add("Date", 120) : lvNotes.Columns.Add("Author", 100) : lvNotes.Columns.Add("Title", 120) : lvNotes.Columns.Add("Note", 200)
        Dim pnlNew As New Panel With {.Dock = DockStyle.Bottom, .Height = 120}
        Dim pnlButtons As New Panel With {.Dock = DockStyle.Bottom, .Height = 28}
        ' Docking is laid out from the last-added control backwards. btnClose takes the far right
        ' with btnAdd to its left, pnlButtons ends at the very bottom with pnlNew above it,
        ' txtTitle tops pnlNew over txtBody, and lvNotes fills what remains.
        pnlButtons.Controls.AddRange({btnAdd, btnClose})
        pnlNew.Controls.Add(txtBody)
        pnlNew.Controls.Add(txtTitle)
        Controls.Add(lvNotes)
        Controls.Add(pnlNew)
        Controls.Add(pnlButtons)
        ' Enter in the single-line title box closes the dialog rather than adding a note; adding
        ' needs a click on Add.
        AcceptButton = btnClose
        AddHandler btnAdd.Click, AddressOf AddNote
        NotesShow()
    End Sub

    Private Sub NotesShow()
        lvNotes.Items.Clear()
        If _document Is Nothing OrElse _document.Notes Is Nothing Then Return
        For Each oNote As ThNote In _document.Notes
            ' The values follow the column order set in the constructor: date, author, title,
            ' note.
            lvNotes.Items.Add(New ListViewItem({oNote.NoteDate, oNote.NoteAuthor, oNote.NoteTitle, oNote.NoteBody}))
        Next
    End Sub

    Private Sub AddNote(sender As Object, e As EventArgs)
        ' A body of only spaces is ignored; the title may stay empty.
        If _document Is Nothing OrElse txtBody.Text.Trim() = "" Then Return
        _document.Notes.Add(New ThNote With {.NoteTitle = txtTitle.Text, .NoteBody = txtBody.Text,
                            .NoteAuthor = UserIdentity.Current.GetUserName(), .NoteDate = Now.ToString("yyyy-MM-dd HH:mm")})
        ' Marks the document as changed; the note is only added to the in-memory Notes list here.
        _document.DocumentChanged = True
        txtTitle.Clear() : txtBody.Clear()
        ' The whole list is rebuilt, so the new note appears last, in Notes order.
        NotesShow()
    End Sub
End Class
