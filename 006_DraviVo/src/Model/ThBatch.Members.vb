Option Strict Off

Partial Public Class ThBatch
    ''' <summary>When the batch was created (kept in BatchDefinition.xml; the publish report measures from it).</summary>
    Public BatchDateCreation As Date
    ''' <summary>Format pages are converted to when added (Nothing: kept as captured).</summary>
    Public PageConvertFormat As String
End Class
