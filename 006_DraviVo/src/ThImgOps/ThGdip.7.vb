' Compares two two-dimensional numeric arrays by how many points fall below average in nested
' corner regions, and converts such arrays to and from delimited text.
' ImgOpsCompareColorDistribution first calls ImgOpsCompareRegionDistribution to get each array's
' mean over the template points, then counts points against those means. The other helpers are
' independent of it: reading a file as Base64, loading an object through the configuration
' serializer, and opening SQL Server, Oracle and ODBC connections to fill a DataSet. Each database
' "ConnectAndGet" method opens a connection through its GetConection partner, runs the query
' through its GetRecordSet partner and releases the connection in Finally. Arrays arrive as
' Object, so indexing and comparisons are late-bound.
Option Compare Text

Imports MelnoRo
Imports MelnoRo.Datos
Imports MelnoRo.Localizations

Imports System
Imports System.Drawing
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.Net.Mail
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D
Imports System.Runtime.Serialization.Formatters.Binary

Imports System.ComponentModel.Design
Imports System.Drawing.ImageConverter
Imports System.Data.SqlClient
Imports System.Data.OracleClient
Imports System.Data.Odbc
Imports System.Reflection.Emit
Imports System.Windows.Forms.PropertyGrid

Imports MelnoRo.Localizations.ckLocalizations
Imports System.Net.Mime.MediaTypeNames
Imports OpenPop.Mime.Header
Imports OpenPop.Mime

Namespace ThImgOps

    Partial Public Class ThGdip




        ''' <summary>
        ''' Calculates the average value of the image points that lie in the template zones
        ''' </summary>
        ''' <param name="oImage1">Objects of the first image</param>
        ''' <param name="oImage2">Objects of the second image</param>
        ''' <param name="templateFingerprintsZones">Fingerprint template</param>
        ''' <param name="value1">Returns the average of the first image</param>
        ''' <param name="value2">Returns the average of the second image</param>
        Private Shared Function ImgOpsCompareRegionDistribution(ByVal oImage1 As Object, ByVal oImage2 As Object, ByVal templateFingerprintsZones As Object, ByRef value1 As Integer, ByRef value2 As Integer) As Boolean

            ' These count the template points that enter each mean. A zero count makes the
            ' function return False, so the division below never runs on zero.
            Dim matchZones1 As Integer = 0
            Dim matchZones2 As Integer = 0
            Dim minValue As Integer

            ' The loops run up to each upper bound, so the last row and last column also
            ' count. minValue stays 0, so only values above zero enter the mean. A template point
            ' is included only when its value is exactly 1.
            For i As Object = 0 To oImage1.GetUpperBound(0)
                For j As Object = 0 To oImage1.GetUpperBound(1)
                    If oImage1(i, j) > minValue And templateFingerprintsZones(i, j) = 1 Then
                        ' value1 is ByRef and is added to rather than reset, so it must come in as
                        ' 0. ImgOpsCompareColorDistribution passes fresh zeroed locals.
                        value1 += oImage1(i, j)
                        matchZones1 += 1
                    End If
                Next

            Next

            If matchZones1 = 0 Then Return False
            ' CInt rounds to the nearest integer, with ties going to the even one. A sum of 25
            ' over 10 points gives 2.5, stored as 2; a sum of 35 over 10 gives 3.5, stored as 4.
            value1 = CInt(value1 / matchZones1)

            ' The second image is walked by its own bounds, but the template is indexed with the
            ' same (i, j), so the template must cover both arrays.
            For i As Object = 0 To oImage2.GetUpperBound(0)
                For j As Object = 0 To oImage2.GetUpperBound(1)
                    If oImage2(i, j) > minValue And templateFingerprintsZones(i, j) = 1 Then
                        value2 += oImage2(i, j)
                        matchZones2 += 1
                    End If
                Next

            Next

            ' When this returns False, value1 already holds the first image's mean.
            If matchZones2 = 0 Then Return False
            value2 = CInt(value2 / matchZones2)
            Return True
        End Function

        ''' <summary>
        ''' Calculates the color distribution of the images in segmented fingerprints
        ''' </summary>
        ''' <param name="fingerPrint1">Objects of the first image to template</param>
        ''' <param name="fingerPrint2">Objects of the second image to template</param>
        ''' <param name="templateFingerprintsZones">Fingerprint template</param>
        ''' <param name="colorDistributionToleranceLevel">media weight tolerance</param>
        ''' <returns>Returns difference of calculated media</returns>
        Public Shared Function ImgOpsCompareColorDistribution(ByVal fingerPrint1 As Object, ByVal fingerPrint2 As Object,
                                                      ByVal templateFingerprintsZones As Object, ByVal colorDistributionToleranceLevel As Decimal) As Decimal

            ' These receive the two means by reference. They must still be zero at the call
            ' because the region method adds to them.
            Dim value1 As Integer
            Dim value2 As Integer
            ' mediaWeight keeps the largest per-region difference seen so far and starts at 0.
            Dim mediaWeight As Decimal
            ' These count template points above each mean. They are the denominators of all four
            ' ratios for that image.
            Dim lowerQuadrantLeft As Integer = 0
            Dim lowerQuadrantRight As Integer = 0
            Try

                ' A tolerance of zero or less skips all work. The function then ends without a
                ' Return, so VB gives the Decimal default 0. The same 0 comes back when either
                ' image has no positive template point or when the Catch runs.
                If colorDistributionToleranceLevel > 0 Then
                    ' There are four ratios per image, one per region, indexed 0 to 3. They stay 0
                    ' for an image that has no point above its mean.
                    Dim fingerprintsZonesImg1(3) As Decimal
                    Dim fingerprintsZonesImg2(3) As Decimal
                    Dim midQuadrantLeft As Integer = 0
                    Dim midQuadrantRight As Integer = 0
                    Dim highQuadrantLeft As Integer = 0
                    Dim highQuadrantRight As Integer = 0
                    Dim halfQuadrantLeft As Integer = 0
                    Dim halfQuadrantRight As Integer = 0
                    Dim outerQuadrantLeft As Integer = 0
                    Dim outerQuadrantRight As Integer = 0
                    ' Both means must exist before any counting. Otherwise the If is skipped and
                    ' the result is the default 0.
                    If ImgOpsCompareRegionDistribution(fingerPrint1, fingerPrint2, templateFingerprintsZones, value1, value2) Then
                        For i As Object = 0 To fingerPrint1.GetUpperBound(0)
                            For j As Object = 0 To fingerPrint1.GetUpperBound(1)
                                ' Unlike the mean, these counts include template points whose
                                ' value is zero. Such zeros lie below any positive mean and so
                                ' count as below-average.
                                If templateFingerprintsZones(i, j) = 1 Then

                                    ' A point exactly equal to its mean enters neither the above
                                    ' count nor any below count.
                                    If fingerPrint1(i, j) > value1 Then lowerQuadrantLeft += 1
                                    If fingerPrint2(i, j) > value2 Then lowerQuadrantRight += 1
                                    ' The regions are nested corner rectangles starting at (0,0),
                                    ' tested in order, so each point lands in the first one that
                                    ' holds both its row and column. For a 9-by-9 array the upper
                                    ' bound is 8. Then (8-1)/4 = 1.75 puts indexes 0..1 in the
                                    ' first region, (8-1)/3 ≈ 2.33 adds index 2, and (8-1)/2 = 3.5
                                    ' adds index 3; everything else is outer. The bounds come from
                                    ' fingerPrint1 only, so fingerPrint2 must be at least as
                                    ' large, or the Catch leads to 0.
                                    If (i <= (fingerPrint1.GetUpperBound(0) - 1) / 4) And j <= (fingerPrint1.GetUpperBound(1) - 1) / 4 Then
                                        If fingerPrint1(i, j) < value1 Then midQuadrantLeft += 1
                                        If fingerPrint2(i, j) < value2 Then midQuadrantRight += 1
                                    ElseIf (i <= (fingerPrint1.GetUpperBound(0) - 1) / 3) And j <= (fingerPrint1.GetUpperBound(1) - 1) / 3 Then
                                        If fingerPrint1(i, j) < value1 Then highQuadrantLeft += 1
                                        If fingerPrint2(i, j) < value2 Then highQuadrantRight += 1
                                    ElseIf (i <= (fingerPrint1.GetUpperBound(0) - 1) / 2) And j <= (fingerPrint1.GetUpperBound(1) - 1) / 2 Then
                                        If fingerPrint1(i, j) < value1 Then
                                            halfQuadrantLeft += 1
                                        End If

                                        If fingerPrint2(i, j) < value2 Then
                                            halfQuadrantRight += 1
                                        End If
                                    Else
                                        If fingerPrint1(i, j) < value1 Then
                                            outerQuadrantLeft += 1
                                        End If

                                        If fingerPrint2(i, j) < value2 Then
                                            outerQuadrantRight += 1
                                        End If
                                    End If
                                End If
                            Next
                        Next

                        If lowerQuadrantLeft > 0 Then
                            ' Each ratio is the region's below-mean count divided by all
                            ' above-mean points of the image, so it can exceed 1. For example, 3
                            ' below in the first region with 12 above gives 0.25.
                            fingerprintsZonesImg1(0) = midQuadrantLeft / lowerQuadrantLeft
                            fingerprintsZonesImg1(1) = highQuadrantLeft / lowerQuadrantLeft
                            fingerprintsZonesImg1(2) = halfQuadrantLeft / lowerQuadrantLeft
                            fingerprintsZonesImg1(3) = outerQuadrantLeft / lowerQuadrantLeft
                        End If

                        If lowerQuadrantRight > 0 Then
                            fingerprintsZonesImg2(0) = midQuadrantRight / lowerQuadrantRight
                            fingerprintsZonesImg2(1) = highQuadrantRight / lowerQuadrantRight
                            fingerprintsZonesImg2(2) = halfQuadrantRight / lowerQuadrantRight
                            fingerprintsZonesImg2(3) = outerQuadrantRight / lowerQuadrantRight
                        End If

                        ' The four regions are walked in order. The first difference above the
                        ' tolerance is returned at once; otherwise the largest difference is
                        ' returned. With tolerance 0.15 and differences 0.05, 0.20, 0.30, 0, the
                        ' result is 0.20 from region 1, not 0.30.
                        For i As Integer = 0 To fingerprintsZonesImg1.GetUpperBound(0)

                            If Math.Abs(fingerprintsZonesImg1(i) - fingerprintsZonesImg2(i)) > colorDistributionToleranceLevel Then
                                Return Math.Abs(fingerprintsZonesImg1(i) - fingerprintsZonesImg2(i))
                            Else
                                If mediaWeight < Math.Abs(fingerprintsZonesImg1(i) - fingerprintsZonesImg2(i)) Then mediaWeight = Math.Abs(fingerprintsZonesImg1(i) - fingerprintsZonesImg2(i))

                            End If
                        Next

                        Return mediaWeight

                    End If
                End If

            Catch ex As Exception
                ' After logging, control reaches End Function and the default 0 is returned. A
                ' result of 0 can therefore come from an error as well as from identical ratios.
                DralanexTrackLog("DRALANEX", "ThGdip.CompareColorDistribution", 1, 1, ex.Message)
            End Try

        End Function

        ''' <summary>
        ''' converts the data in an object array to a string
        ''' </summary>
        ''' <param name="dataArray">The objects array</param>
        ''' <returns>returns a string</returns>
        Public Shared Function ImgOpsArrayToString(ByVal dataArray As Object) As String
            Try
                ' A Nothing array returns an empty string directly rather than through the logged
                ' exception path.
                If dataArray Is Nothing Then Return ""
                Dim text As String = ""
                ' Bounds are inclusive here, as in the comparison loops. Rows end with "|" and
                ' values are joined with ",", so {{1,2},{3,4}} gives "1,2|3,4|" before the last
                ' "|" is cut. An array that is not two-dimensional throws here and yields "".
                For i As Object = 0 To dataArray.GetUpperBound(0) Step 1
                    For j As Object = 0 To dataArray.GetUpperBound(1) Step 1
                        ' The first value in a row gets no separator. Every value is written with
                        ' VB's default conversion to String.
                        text &= IIf(j = 0, "", ",") & dataArray(i, j)
                    Next
                    text = text & "|"
                Next
                ' This drops the final "|". An array with no rows leaves text empty, so
                ' Substring(0, -1) throws into the Catch and "" is returned.
                Return text.Substring(0, text.Length - 1)
            Catch ex As Exception
                DralanexTrackLog("DRALANEX", "ThGdip.Array2String", 1, 1, ex.Message)
                Return ""
            End Try
        End Function


        ''' <summary>
        ''' Converts the data contained in a string to an integer array
        ''' </summary>
        ''' <param name="stringArray">Data string to convert</param>
        ''' <returns>Returns an int array</returns>
        Public Shared Function ImgOpsStringToArray(ByVal stringArray As String) As Object
            Try
                ' An empty string throws here because Last has no element, and a null string fails
                ' as well; both reach the Catch and return Nothing. A trailing "|" is removed so
                ' it does not create an empty last row.
                If stringArray.Last = "|" Then stringArray = stringArray.Substring(0, stringArray.Length - 1)
                Dim rowsData As String() = Split(stringArray, "|", , CompareMethod.Text)
                ' The column count comes from the first row only. For "1,2,3|4,5" the array is 2
                ' by 3, with getArray(1,2) left at 0. A row longer than the first throws, and the
                ' method yields Nothing.
                Dim data As String() = Split(rowsData(0), ",", , CompareMethod.Text)
                Dim getArray(,) As Integer
                ' ReDim Preserve on an array not yet allocated simply allocates it. The arguments
                ' are upper bounds, so 2 rows and 3 columns give (1, 2).
                ReDim Preserve getArray(rowsData.GetUpperBound(0), data.GetUpperBound(0))
                For i As Integer = 0 To rowsData.GetUpperBound(0) Step 1
                    data = Split(rowsData(i), ",", , CompareMethod.Text)
                    For j As Integer = 0 To data.GetUpperBound(0) Step 1
                        ' Each text field is converted implicitly to Integer. A non-numeric or
                        ' empty field throws, and the method returns Nothing.
                        getArray(i, j) = data(j)
                    Next
                Next
                Return getArray
            Catch ex As Exception
                DralanexTrackLog("DRALANEX", "ThGdip.String2Array", 1, 1, ex.Message)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Converts data information from a file to base64 string
        ''' </summary>
        ''' <param name="filePath">File to convert</param>
        ''' <returns>Returns converted string</returns>
        Public Shared Function ConversionsFileToBase64(ByVal filePath As String) As String
            Try
                ' The whole file is read into memory at once. Any I/O failure is logged and
                ' returns "", which is also the result for an empty file.
                Return Convert.ToBase64String(File.ReadAllBytes(filePath))
            Catch ex As Exception
                DralanexTrackLog("DRALANEX", "ThGdip.File2Base65", 1, 1, ex.Message)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Creates an object from xml data
        ''' </summary>
        ''' <param name="pathFileName">Absolute path file name</param>
        ''' <param name="oObject">Object to serialization</param>
        ''' <param name="errMsg">Error message</param>
        ''' <returns>Return true or false</returns>
        Public Shared Function ImgOpsCreateObjectFromXml(ByVal pathFileName As String, ByRef oObject As Object, ByRef errMsg As String) As Boolean
            Try
                ' The work and its Boolean result come from the configuration serializer. This
                ' wrapper only turns an exception into errMsg and False.
                Return Functions.ckConfig.ConfigFileSerializationGet(pathFileName, "XML", oObject, errMsg, True)
            Catch ex As Exception
                ' errMsg joins the localized text, the path and the exception message on separate
                ' lines.
                errMsg = ckLocalizations.ImgOps_CreateXML & vbNewLine & "FilePath: " & pathFileName & vbNewLine & "Err:" & ex.Message
                Call Functions.ckConfig.TrackEx(ex, 1, errMsg, "ImgOpsCreateObjectFromXml", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\GeneralClasses\ThImgOps.vb")
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Create a connection to SQL Server databases
        ''' </summary>
        ''' <param name="connectionString">Cadena de conexión a utilizar</param>
        ''' <returns>Return connection object</returns>
        ''' <remarks>ThOperations_SQL_GetConection</remarks>
        Public Shared Function SqlGetConection(ByVal connectionString As String, ByRef oConnection As SqlConnection, ByRef errDes As String) As Boolean
            Try
                ' StartsWith is a .NET call, so it is case-sensitive whatever Option Compare says.
                ' The prefix is 10 characters long, so Substring(10) keeps the rest, trimmed,
                ' which is passed to getObject. The connection string loaded that way is decrypted
                ' before use.
                If connectionString.StartsWith("[SecFile]:") Then

                    Dim oSecFileDatabase As Functions.Security.SecFileDatabase = New Functions.Security.SecFileDatabase
                    oSecFileDatabase.getObject(connectionString.Substring(10).Trim, True)
                    connectionString = oSecFileDatabase.ConectionString
                    connectionString = Functions.Security.Secrets.DecryptSecFileCbc(connectionString, Nothing)

                End If
                ' On success the connection is handed back open, and the caller owns closing it.
                ' If Open throws, oConnection may already hold the unopened object.
                oConnection = New SqlConnection(connectionString)
                oConnection.Open()
                Return True
            Catch ex As Exception
                ' errDes carries the message for the caller, while TrackEx records the exception
                ' itself.
                errDes = "SqlGetConection: " & ex.Message
                Call Functions.ckConfig.TrackEx(ex, 1, "", "SqlGetConection", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\GeneralClasses\ThImgOps.vb")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Connect and return recordset
        ''' </summary>
        ''' <param name="connectionString">connection string</param>
        ''' <param name="sqlString">Query to active</param>
        ''' <param name="oDataSet">DataSet whith find information</param>
        ''' <param name="errDes">Return errro description</param>
        ''' <returns>Return true or false</returns>
        Public Shared Function SqlConnectAndGetRecordSet(ByVal connectionString As String, ByVal sqlString As String, ByRef oDataSet As DataSet, ByRef errDes As String) As Boolean
            ' The connection is declared outside Try so Finally can close it on every path,
            ' including a failed query.
            Dim msqlConnection As SqlConnection = Nothing
            Try
                ' When the connection cannot be opened, the If is skipped. The function then ends
                ' with VB's default False, with errDes already set by SqlGetConection.
                If SqlGetConection(connectionString, msqlConnection, errDes) Then
                    ' SqlGetRecordSet catches only SqlException. Any other exception from it
                    ' reaches the Catch below.
                    If SqlGetRecordSet(msqlConnection, sqlString, oDataSet, errDes) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Catch ex As Exception
                errDes = "SQL_ConnectAndGetRecordSet: " & ex.Message
                Return False
            Finally
                If msqlConnection IsNot Nothing Then msqlConnection.Close()
            End Try
        End Function

        ''' <summary>
        ''' Get the recordset in SQL Server databases
        ''' </summary>
        ''' <param name="sqlString">SQL query string</param>
        ''' <returns>Return RecordSet Object</returns>
        ''' <remarks>ThOperations_SQL_GetRecordSet</remarks>
        Public Shared Function SqlGetRecordSet(ByVal oConnection As SqlConnection, ByVal sqlString As String, ByRef oDataSet As DataSet, ByRef errDes As String) As Boolean
            Dim sqlCommand_ As SqlCommand
            Dim dataAdapter As SqlDataAdapter
            Try
                sqlCommand_ = New SqlCommand(sqlString)
                sqlCommand_.CommandType = CommandType.Text
                sqlCommand_.Connection = oConnection
                dataAdapter = New SqlDataAdapter
                dataAdapter.SelectCommand = sqlCommand_
                ' oDataSet is replaced before Fill, so after a failure the caller holds a new
                ' DataSet, not the one it passed in. Fill leaves an already open connection open.
                oDataSet = New DataSet
                dataAdapter.ToString()
                dataAdapter.Fill(oDataSet)
                Return True

            Catch ex As SqlClient.SqlException
                ' The message includes the executed SQL text, so the failing query shows up in
                ' errDes.
                errDes = "SQL_GetRecordSet: " & vbNewLine &
                        vbNewLine &
                        "Executed SQL: " & sqlString & vbNewLine &
                        "Error: " & IIf(ex.Message = "", ex.Message, ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Create a connection to oracle databases
        ''' </summary>
        ''' <param name="connectionString">string</param>
        ''' <returns>Return object connection</returns>
        Public Shared Function OracleGetConection(ByVal connectionString As String, ByRef msqlConnection As OracleClient.OracleConnection, ByRef errDes As String) As Boolean
            Try
                ' The connection is assigned before Open, so the caller receives the object even
                ' when opening fails.
                msqlConnection = New OracleClient.OracleConnection(connectionString)
                msqlConnection.Open()
                ' If Open returns without the state being Open, or if it throws, the function
                ' reaches End Function and returns VB's default False.
                If msqlConnection.State = ConnectionState.Open Then
                    Return True
                End If
            Catch ex As Exception
                errDes = "SQL_GetConection: " & ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Connect and return recordset
        ''' </summary>
        ''' <param name="connectionString">connection string</param>
        ''' <param name="sqlString">Query to active</param>
        ''' <param name="oDataSet">Dataset whith find information</param>
        ''' <param name="errDes">Return erros description</param>
        ''' <returns>Return true or false</returns>
        Public Shared Function OracleConnectAndGetRecordSet(ByVal connectionString As String, ByVal sqlString As String, ByRef oDataSet As DataSet, ByRef errDes As String) As Boolean
            ' This first object is replaced through the ByRef argument of OracleGetConection.
            ' Finally disposes whichever object the variable holds at the end.
            Dim oConnection As New System.Data.OracleClient.OracleConnection
            Try
                ' If either step fails, both Returns are skipped. The function returns the default
                ' False, with errDes set by the failing step.
                If OracleGetConection(connectionString, oConnection, errDes) Then
                    If OracleGetRecordSet(oConnection, sqlString, oDataSet, errDes) Then
                        ' The connection is closed on success and disposed in Finally on every
                        ' path.
                        oConnection.Close()
                        Return True
                    End If
                End If
            Catch ex As Exception
                errDes = "SQL_ConnectAndGetRecordSet: " & ex.Message
                Return False
            Finally
                If oConnection IsNot Nothing Then oConnection.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Get The Recordset on Oracle
        ''' </summary>
        ''' <returns>the query recordset(Dataset)</returns>
        ''' <remarks>ThOperations_SQL_GetRecordSet</remarks>
        Public Shared Function OracleGetRecordSet(ByVal oConnection As OracleClient.OracleConnection, ByVal sqlString As String, ByRef oDataSet As DataSet, ByRef errDes As String) As Boolean
            Try
                Dim oAdapter As New OracleClient.OracleDataAdapter
                ' The command is bound to the given connection, which this method does not close.
                oAdapter.SelectCommand = New OracleClient.OracleCommand(sqlString, oConnection)
                oDataSet = New DataSet
                oAdapter.Fill(oDataSet)
                Return True
            Catch ex As Exception
                errDes = "SQL_GetRecordSet: " & ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Create a connection to ODBC databases
        ''' </summary>
        ''' <param name="connectionString">Cadena de conexión</param>
        ''' <returns>Return connection object</returns>
        ''' <remarks>ThOperations_SQL_GetConection</remarks>
        Public Shared Function OdbcGetConection(ByVal connectionString As String, ByRef oConnection As OdbcConnection, ByRef errDes As String) As Boolean
            Try
                ' The connection is returned open, and the caller owns closing it, as
                ' OdbcConnectAndGetRecordSet does in its Finally.
                oConnection = New OdbcConnection(connectionString)
                oConnection.Open()
                Return True
            Catch ex As Exception
                errDes = "ODBC_GetConection: " & ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Connect and return recordset
        ''' </summary>
        ''' <param name="connectionString">connection string</param>
        ''' <param name="sqlString">Query to active</param>
        ''' <param name="oDataSet">Dataset whith find information</param>
        ''' <param name="errDes">Return erros description</param>
        ''' <returns>Return true or false</returns>
        Public Shared Function OdbcConnectAndGetRecordSet(ByVal connectionString As String, ByVal sqlString As String, ByRef oDataSet As DataSet, ByRef errDes As String) As Boolean
            Dim odbcConnection As OdbcConnection = Nothing
            Try
                ' This follows the SQL Server version. A failed open ends with the default False,
                ' and a connection that was created is closed in Finally.
                If OdbcGetConection(connectionString, odbcConnection, errDes) Then
                    If OdbcGetRecordSet(odbcConnection, sqlString, oDataSet, errDes) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Catch ex As Exception
                errDes = "SQL_ConnectAndGetRecordSet: " & ex.Message
                Return False
            Finally
                If odbcConnection IsNot Nothing Then odbcConnection.Close()
            End Try
        End Function

        ''' <summary>
        ''' Get the recordset in Odbc databases
        ''' </summary>
        ''' <param name="sqlString">SQL string</param>
        ''' <returns>return the query recordset(Dataset)</returns>
        ''' <remarks>ThOperations_SQL_GetRecordSet</remarks>
        Public Shared Function OdbcGetRecordSet(ByVal oConnection As OdbcConnection, ByVal sqlString As String, ByRef oDataSet As DataSet, ByRef errDes As String) As Boolean
            Dim sqlCommand_ As OdbcCommand
            Dim dataAdapter As OdbcDataAdapter
            Try
                sqlCommand_ = New OdbcCommand(sqlString)
                sqlCommand_.CommandType = CommandType.Text
                sqlCommand_.Connection = oConnection
                dataAdapter = New OdbcDataAdapter
                dataAdapter.SelectCommand = sqlCommand_
                oDataSet = New DataSet
                ' Unlike SqlGetRecordSet, this catches every exception type, and errDes does not
                ' include the executed SQL.
                dataAdapter.Fill(oDataSet)
                Return True
            Catch ex As Exception
                errDes = "SQL_GetRecordSet: " & ex.Message
                Return False
            End Try
        End Function

    End Class
End Namespace
