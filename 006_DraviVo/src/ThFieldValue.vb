''' <summary>
''' Three plain data holders with no behaviour of their own, all built only from strings apart from
''' one object slot. ThFieldValue pairs a field name and value with where the value came from: a
''' source string, a coordinates string, and an untyped ObjectBag. Because it is marked
''' serializable, binary serialization also walks whatever is placed in ObjectBag.
''' ThFieldValueDefinition pairs a name and value with a definition string, and is filled only
''' through its constructor. ThNote holds a note's title, date, author and body as public string
''' fields.
''' </summary>
<Serializable()> _
Public Class ThFieldValue
    Private _FieldName As String
    Private _FieldValue As String
    Private _FieldSource As String
    Private _FieldSourceCoordinates As String
    ''' <summary>
    ''' Typed as Object so any value can ride along with the field. For binary serialization of a
    ''' ThFieldValue to succeed, the stored object must itself be serializable.
    ''' </summary>
    Private _ObjectBag As Object

    Public Property FieldName() As String
        Get
            Return _FieldName
        End Get
        Set(ByVal Value As String)
            _FieldName = Value
        End Set
    End Property
    Public Property FieldValue() As String
        Get
            Return _FieldValue
        End Get
        Set(ByVal Value As String)
            _FieldValue = Value
        End Set
    End Property
    Public Property FieldSource() As String
        Get
            Return _FieldSource
        End Get
        Set(ByVal Value As String)
            _FieldSource = Value
        End Set
    End Property
    ''' <summary>
    ''' Free-form string; nothing here checks or parses its format.
    ''' </summary>
    Public Property FieldSourceCoordinates() As String
        Get
            Return _FieldSourceCoordinates
        End Get
        Set(ByVal Value As String)
            _FieldSourceCoordinates = Value
        End Set
    End Property
    Public Property ObjectBag() As Object
        Get
            Return _ObjectBag
        End Get
        Set(ByVal Value As Object)
            _ObjectBag = Value
        End Set
    End Property
End Class

Public Class ThFieldValueDefinition
    Private _FieldName As String
    Private _FieldValue As String
    Private _FieldDefinition As String

    Public Property FieldName() As String
        Get
            Return _FieldName
        End Get
        Set(ByVal Value As String)
            _FieldName = Value
        End Set
    End Property
    Public Property FieldValue() As String
        Get
            Return _FieldValue
        End Get
        Set(ByVal Value As String)
            _FieldValue = Value
        End Set
    End Property
    Public Property FieldDefinition() As String
        Get
            Return _FieldDefinition
        End Get
        Set(ByVal Value As String)
            _FieldDefinition = Value
        End Set
    End Property

    ''' <summary>
    ''' The only constructor, so name and value must always be passed. An omitted definition becomes
    ''' an empty string rather than Nothing.
    ''' </summary>
    Public Sub New(ByVal sFieldName As String, ByVal sFieldValue As String, Optional ByVal sFieldDefinition As String = "")
        FieldName = sFieldName
        FieldValue = sFieldValue
        FieldDefinition = sFieldDefinition
    End Sub
End Class

Public Class ThNote
    Public NoteTitle As String
    ''' <summary>
    ''' Kept as text, so no date parsing or validation happens on assignment.
    ''' </summary>
    Public NoteDate As String
    Public NoteAuthor As String
    Public NoteBody As String
End Class
