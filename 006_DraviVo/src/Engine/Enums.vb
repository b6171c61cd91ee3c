Option Strict Off

''' <summary>How ThPageViewer sizes the page.</summary>
Public Enum ZoomType
    ZoomFit
    ZoomFitWidth
    ZoomFitHeight
    ZoomReal
    ZoomCustom
End Enum

''' <summary>Where and when ThThumbs shows the document viewer.</summary>
Public Enum ThumbsDocumentView
    DonShowDocument
    ShowDocumentRight
    ShowDocumentLeft
    ShowDocumentDown
    ShowDocumentUp
    ShowDocumentOnClick
    ShowDocumentOnClickShowPreview
    ShowDocumentOnDoubleClick
    ShowDocumentOnPageSelected
    ShowDocumentFramesOnPageSelected
    Right = ShowDocumentRight
    Down = ShowDocumentDown
    Hide = DonShowDocument
End Enum

''' <summary>Position of the field pane in ThDocumentViewer.</summary>
Public Enum ThDocumentViewerFieldPaneView
    NoFieldPanel
    FieldPanelRight
    FieldPanelLeft
    FieldPanelDown
    FieldPanelUp
End Enum

''' <summary>How DllLibSharepoint signs in to SharePoint.</summary>
Public Enum ThSharepointConnectionMode
    Integrated
    Forms
    LoginForms = Forms
    Credentials
    Network = Credentials
    OAuth2
    RecordCenter
End Enum

''' <summary>Annotation kept with a field value set by the capture (ThDocument.FieldSetValue).</summary>
Public Enum enuFieldSetAnnotation
    None
    Warning
    [Error]
End Enum

''' <summary>Levels and targets of the old log calls (ThGdip.DralanexTrackLog: 1 error, 3 warning, 5 information).</summary>
Public Enum ThEnumTlLevl
    tlError = 1
    tlWarning = 3
    tlInformation = 5
End Enum
Public Enum ThEnumTlTarget
    tlLogFile = 1
    tlEventLog = 2
End Enum

Namespace Global.BTS
    Public Class BTSEventLogger
        Public Enum TypeOfEvent
            MD_STANDARD = 1
            TYPE_INFO = 5
        End Enum
    End Class
End Namespace

Namespace Global.MelnoRo
    Public Class CaptikaLog
        Public Enum eTipo
            [ERROR] = 1
            PROCESO = 5
        End Enum
        Public Enum eNivel
            CRITICO = 1
            ADVERTENCIA = 3
            INFORMATIVO = 5
        End Enum
    End Class
End Namespace

Namespace Global.MelnoRo.Functions
    ''' <summary>Log levels of ckConfig.TrackLog (1 error, 3 warning, 5 information).</summary>
    Public Enum TrackTypes
        ErrorLog = 1
        ApplicationEventWarn = 3
        ApplicationEventInfo = 5
    End Enum
End Namespace

''' <summary>Log state of ThGdip's SQL helpers (ThGdip.DralanexTrackLog sLogState).</summary>
Public Enum eLogVerbose
    Err = 1
    Warn = 3
    Info = 5
End Enum
