Option Strict Off
Imports System.Xml.Serialization

''' <summary>
''' A visual customization template, stored as XML in &lt;root&gt;Customize\&lt;TemplateName&gt;.XML
''' (read by ThGdip.DralanexVisualCustomizationGet). Colours are ARGB integers as text.
''' </summary>
<Serializable()>
Public Class ThDralanexConfigVisualTemplate
    ''' <summary>
    ''' TemplateName becomes the file name in SaveTemplate, so any character not allowed in a path
    ''' makes the save return False.
    ''' </summary>
    Public TemplateName As String = ""
    Public DefaultFont As String = ""
    Public SectionBackImage As Boolean
    Public ToolbarBackImage As Boolean
    Public ToolbarBackColor As String = ""
    Public ToolbarForeColor As String = ""
    Public ToolbarMainLogoShowStats As Boolean
    ''' <summary>
    ''' Each button list starts empty and is filled by the serializer from the file, so a missing
    ''' element gives an empty list.
    ''' </summary>
    Public ToolbarMainButtons As New List(Of String)
    Public ToolbarMainButtonsLayout As String = ""
    Public ToolbarMainButtonsDisplayStyle As String = ""
    Public ToolbarMainButtonsTextImageRelation As String = ""
    ''' <summary>
    ''' The button sizes default to 0 when the file lacks them.
    ''' </summary>
    Public ToolbarMainButtonsSize As Integer
    Public ToolbarMainButtonsFont As String = ""
    Public ToolbarThumbsButtons As New List(Of String)
    Public ToolbarThumbsButtonsLayout As String = ""
    Public ToolbarThumbsButtonsDisplayStyle As String = ""
    Public ToolbarThumbsButtonsTextImageRelation As String = ""
    Public ToolbarThumbsButtonsSize As Integer
    Public ToolbarThumbsButtonsFont As String = ""
    Public ToolbarDocumentButtons As New List(Of String)
    Public ToolbarDocumentButtonsLayout As String = ""
    Public ToolbarDocumentButtonsDisplayStyle As String = ""
    Public ToolbarDocumentButtonsTextImageRelation As String = ""
    Public ToolbarDocumentButtonsSize As Integer
    Public ToolbarDocumentButtonsFont As String = ""
    Public ButtonBackImage As Boolean
    Public ButtonBackColor As String = ""
    Public ButtonForeColor As String = ""
    Public ButtonFont As String = ""
    Public TitleBackImage As Boolean
    Public TitleBackColor As String = ""
    Public TitleForeColor As String = ""
    Public TitleFont As String = ""
    Public TextFont As String = ""
    Public FieldFont As String = ""

    ''' <summary>Writes the template to &lt;root&gt;Customize\&lt;TemplateName&gt;.XML.</summary>
    Public Function SaveTemplate(Optional ByRef errMsg As String = "") As Boolean
        ' Exceptions from creating the folder, opening the file or serialising all turn into False
        ' with a prefixed errMsg.
        Try
            ' The root is joined by plain concatenation, so it must already end in a path
            ' separator for Customize to land inside it.
            Dim folder As String = Functions.ckConfig.RootPathGet() & "Customize\"
            ' CreateDirectory also creates any missing parent folders.
            If Not System.IO.Directory.Exists(folder) Then System.IO.Directory.CreateDirectory(folder)
            Dim path As String = folder & TemplateName & ".XML"
            Dim serializer As New XmlSerializer(GetType(ThDralanexConfigVisualTemplate))
            ' FileMode.Create truncates an existing template of the same name and writes it in
            ' place, with no temporary file.
            Using fs As New System.IO.FileStream(path, System.IO.FileMode.Create, System.IO.FileAccess.Write)
                serializer.Serialize(fs, Me)
            End Using
            ' The final path is passed on only after the stream has been closed by the Using
            ' block.
            Functions.ckConfig.ConfigFileSerializationInvalidate(path)
            Return True
        Catch ex As Exception
            errMsg = "SaveTemplate: " & ex.Message
            Return False
        End Try
    End Function
End Class
