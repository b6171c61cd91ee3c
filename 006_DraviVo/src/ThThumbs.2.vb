Option Compare Text

Imports DralanexOCR
Imports System.ComponentModel.TypeConverter
Imports System.Threading.Thread
Imports System.IO


Partial Public Class ThThumbs
    Inherits System.Windows.Forms.UserControl

    ' Events
    Public Event BatchLoadInvalid As BatchLoadInvalidEventHandler
    Public Event ThThumbsKeyUp As ThThumbsKeyUpEventHandler
    Public Event CurrentDocumentChanged As CurrentDocumentChangedEventHandler
    Public Event ThumbsDocumentViewChange As ThumbsDocumentViewChangeEventHandler
    Public Event ShowCriteriaChanged As ShowCriteriaChangedEventHandler 'For update paired information properly


    Public WithEvents oThCurrentDocument As ThDocument


    Public Property ShowCriteria As String
        Get
            '---------------------------------------
            'Date Created: 
            'Date Modified:
            'Purpose: This property contains the document Show Criterias like: OmmitRejected, Outstanding, NotAccepted, Accepted, NotRejected
            'Parameters: _ShowCriteria
            'Wish List: N/A
            '---------------------------------------
            Return _ShowCriteria
        End Get
        Set(value As String)
            '---------------------------------------
            'Date Created: 2/16/12
            'Date Modified:
            'Purpose: We get the events of change of criterea here and then fire up change and labels. Then load the batch accordingly
            'Parameters: _ShowCriteria
            'Wish List: N/A
            '---------------------------------------
            If value = "ByDocs" Then value = ""
            ' "ByDocs" is mapped to empty before this check, so switching between "ByDocs" and ""
            ' raises no event. Option Compare Text makes the check case-insensitive, so "bydocs"
            ' is mapped too.
            If value = _ShowCriteria Then Exit Property
            _ShowCriteria = value
            RaiseEvent ShowCriteriaChanged(value)
        End Set
    End Property
    Public Property bIsValidatingAllBatch() As Boolean
        Get
            Return _bIsValidatingAllBatch
        End Get
        Set(ByVal value As boolean)
            _bIsValidatingAllBatch = value
        End Set
    End Property
    Public Property bAllowThumbsViewChange() As Boolean
        Get
            Return _bAllowThumbsViewChange
        End Get
        Set(ByVal value As boolean)
            _bAllowThumbsViewChange = value
        End Set
    End Property
    Public Property bAllowDocumentViewChange() As Boolean
        Get
            Return _bAllowDocumentViewChange
        End Get
        Set(ByVal value As boolean)
            _bAllowDocumentViewChange = value
        End Set
    End Property
    Public Property bShowDocumentMaximized() As Boolean
        Get
            Return _bShowDocumentMaximized
        End Get
        Set(ByVal value As boolean)
            '---------------------------------------
            'Date Created: 5/6/11 - Adhoc VB 640 Batch context operation takes long time
            'Date Modified:
            'Purpose: Based on the value - bShowDocumentMaximized the scThumbsContainer panel1 or 2 is collapsed and the oThDocumentViewer is visible
            'Parameters: bShowDocumentMaximized is setted true if it is called from uiValidation_AllBatchValidationStart 
            'Wish List: N/A
            '---------------------------------------
            If value = True Then
                scThumbsContainer.Panel1Collapsed = True
                scThumbsContainer.Panel2Collapsed = False
                oThDocumentViewer.Visible = True
            Else
                oThDocumentViewer.Visible = False
                scThumbsContainer.Panel1Collapsed = False
                scThumbsContainer.Panel2Collapsed = True
            End If
            _bShowDocumentMaximized = value
        End Set
    End Property
    Public Property ThumbsSplitterDistance() As Decimal
        Get
            Return _ThumbsSplitterDistance
        End Get
        Set(ByVal value As Decimal)
            Try
                ' Str puts a leading space before a positive number, so 45 becomes " 45", the two
                ' digits "45" are taken and divided by 100 to give 0.45. A three-digit value keeps
                ' only its first two digits: 150 gives 0.15, which the clamp below raises to 0.2.
                ' A single digit such as 5 makes Substring throw, so it is divided by 100 in the
                ' catch and then clamped to 0.2.
                If value > 1 Then value = Str(value).Substring(1, 2) / 100
            Catch ex As Exception
                value = value / 100
            End Try
            ' This check runs before clamping, so 0.1 against a stored 0.2 gets past it and still
            ' saves 0.2 and redraws.
            If value = _ThumbsSplitterDistance Then Exit Property

            ' The stored fraction is always kept between 0.2 and 0.8.
            If Convert.ToDouble(value) < 0.2 Then
                value = 0.2D
            ElseIf Convert.ToDouble(value) > 0.8 Then
                value = 0.8D
            End If

            _ThumbsSplitterDistance = value

            If WorkSet IsNot Nothing AndAlso oThStats IsNot Nothing Then
                'Setting this variable causes this property to be written twice in the userpref table. 'Fixed. Now when there is two concurrent write to a table, its catched. So no worries about that.
                If bAllowThumbsViewChange AndAlso bResizingControls = False Then
                    oThStats.UserPreferenceAddDecimal(WorkSet, "ThumbSplitterDistance", value)
                End If
            End If
            ' The layout is redrawn even when no preference is written.
            PrepareControlUi(Nothing, Nothing)
        End Set
    End Property
    Public Property ThumbsDocumentView() As ThumbsDocumentView
        Get
            Return _ThumbsDocumentView
        End Get
        Set(ByVal value As ThumbsDocumentView)
            ' Only a real change saves the preference, redraws the layout and raises the event.
            ' The event fires last, so handlers see the layout that has already been rebuilt.
            If _ThumbsDocumentView <> value Then
                _ThumbsDocumentView = value
                If WorkSet IsNot Nothing AndAlso oThStats IsNot Nothing AndAlso bAllowThumbsViewChange Then
                    ' The view is stored as its integer enum value in text form.
                    oThStats.UserPreferenceAdd(WorkSet, "ThumbsDocumentView", CStr(CInt(value)))
                End If
                PrepareControlUi(Nothing, Nothing)
                RaiseEvent ThumbsDocumentViewChange(value)
            Else
                Exit Property
            End If
        End Set
    End Property
    ''' <summary>
    ''' DocumentViewerSplitterDistance
    ''' </summary>
    ''' <value>Decimal</value>
    Public Property DocumentViewerSplitterDistance() As Decimal
        Get
            Return oThDocumentViewer.DocumentViewerSplitterDistance

        End Get
        Set(ByVal value As Decimal)

            If value = oThDocumentViewer.DocumentViewerSplitterDistance Then Exit Property
            oThDocumentViewer.DocumentViewerSplitterDistance = value

        End Set
    End Property
    Public Property DocumentViewerFieldPaneView() As ThDocumentViewerFieldPaneView
        Get
            Return oThDocumentViewer.DocumentViewerFieldPaneView
        End Get
        Set(ByVal value As ThDocumentViewerFieldPaneView)
            If value = oThDocumentViewer.DocumentViewerFieldPaneView Then Exit Property
            oThDocumentViewer.DocumentViewerFieldPaneView = value
        End Set
    End Property


    Public Property TempPath() As String
        'Working files on this directory will not be shown as pending files on progress
        Get
            Return _TempPath
        End Get
        Set(value As String)
            If _TempPath <> value Then
                ' If the folder cannot be created, the exception leaves the setter before the path
                ' is stored.
                If System.IO.Directory.Exists(value) = False Then System.IO.Directory.CreateDirectory(value)

                _TempPath = value

                'Make sure there is a backslash at the end of the string.
                If _TempPath.Last <> "\" Then _TempPath &= "\"
            End If
        End Set
    End Property
    Public Property WorkingPath() As String
        Get
            Return _WorkingPath
        End Get
        Set(ByVal value As String)
            If _WorkingPath <> value Then
                ' If the folder cannot be created, the exception leaves the setter before the path
                ' is stored.
                If System.IO.Directory.Exists(value) = False Then System.IO.Directory.CreateDirectory(value)

                _WorkingPath = value

                'Make sure there is a backslash at the end of the string.
                If _WorkingPath.Last <> "\" Then _WorkingPath &= "\"
            End If
        End Set
    End Property
    Public Property WorkSet() As String
        Get
            Return _WorkSet
        End Get
        Set(ByVal value As String)
            ' A WorkSet is ignored until WorkingPath is set, and an empty value never clears the
            ' current WorkSet.
            If _WorkingPath <> "" Then
                If _WorkSet <> value AndAlso value <> "" Then
                    ' This relies on WorkingPath always ending in a backslash, so that the WorkSet
                    ' becomes a subfolder of it.
                    If System.IO.Directory.Exists(_WorkingPath & value) = False Then System.IO.Directory.CreateDirectory(_WorkingPath & value)

                    _WorkSet = ""

                    _WorkSet = value

                    RefreshTotalPending(value)
                    UserPrefSplitter(value)

                    FramePrepare(False)
                    PrepareControlUi(Nothing, Nothing)
                    BatchName = ""
                End If
            End If
        End Set
    End Property
End Class
