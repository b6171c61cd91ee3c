Imports System.Drawing

''' <summary>The batches the capture and release tests work on, and their pages.</summary>
Friend Module Batches
    ''' <summary>Workset WS1 (an Invoice field, PDF output) of the root with the given settings, and a new batch B1 of it.</summary>
    Function NewBatch(root As String, settings As String) As ThBatch
        System.IO.File.WriteAllText(root & "Batches/WS1.xml",
            "<WorkSet><rb_SaveAsPDF>True</rb_SaveAsPDF>" & settings &
            "<WorkSetFields><Field txt_FieldName=""Invoice"" cmb_FieldScope=""Document"" cmb_FieldType=""Text"" cmb_FieldAccess=""Optional""" &
            " txt_FieldMask="""" txt_FieldMinSize=""0"" txt_FieldMaxSize=""0"" txt_FieldValueList="""" /></WorkSetFields></WorkSet>")
        Dim b As New ThBatch()
        Dim err = ""
        Assert.True(b.BatchStartup("WS1", "", "B1", err), err)
        Return b
    End Function

    ''' <summary>A page image (PNG) written to the given file.</summary>
    Function PageFile(file As String) As String
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Using bmp As New Bitmap(40, 60)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                g.FillRectangle(Brushes.Black, 5, 5, 30, 10)
            End Using
            bmp.Save(file, Imaging.ImageFormat.Png)
        End Using
        Return file
    End Function

    ''' <summary>Behind the licence check: a document with the page read from the file and its Invoice value.</summary>
    Function AddDocument(b As ThBatch, file As String, invoice As String) As ThDocument
        Dim doc As ThDocument = Nothing
        Dim err = ""
        Assert.True(b.DocumentAdd(doc, err), err)
        Dim imgs As New List(Of Bitmap) From {New Bitmap(file)}
        Assert.True(doc.PagesInsertFromImages(imgs, doc.Pages.Count + 1, err, True), err)
        imgs(0).Dispose()
        doc.FieldSetValue("Invoice", invoice, 0, False, "", "")
        Return doc
    End Function
End Module
