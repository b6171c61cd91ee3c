' A user control that runs a configured SQL command through SqlGenericConnectAndGetRecordSet and
' shows the first table of the result in a ListView, with toolbar buttons to refresh and to export
' to Excel. Data goes from MonitorExec (query) to UIUpdateInterface (rebuild columns and rows) to
' MonitorPlaceObjects (size columns, lay out grid and chart panels). Refreshes come from the
' button or from a background thread started by MonitorExecAsync, which hands results to the UI
' thread through BeginInvoke. The flags bIsUpdating and bIsRebuilding stop a second refresh or
' rebuild from starting during one, and bAsyncStopThread, set in ReleaseObject, ends the polling
' loop. Option Compare Text makes string comparisons here, such as the Select Case on
' sMonitorStepShow, case-insensitive.
Option Compare Text

Imports System.Data.SqlClient
Imports System.IO

Imports Functions
Imports DraviVo.ThImgOps
Imports System.ComponentModel

Partial Public Class ThMonitorStep
#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso de código
    ''' <summary>
    ''' Polling thread, created by MonitorExecAsync and interrupted and dropped by ReleaseObject.
    ''' </summary>
    Dim trdAsyncMonitor As System.Threading.Thread
    ''' <summary>
    ''' Read by the polling loop before each query, after each query and after each sleep.
    ''' </summary>
    Dim bAsyncStopThread As Boolean
    ''' <summary>
    ''' MonitorExec returns False at once while this is set, so two synchronous refreshes never
    ''' overlap.
    ''' </summary>
    Public bIsUpdating As Boolean = False
    ''' <summary>
    ''' Guards UIUpdateInterface against reentry, which can happen because it calls
    ''' Application.DoEvents while adding rows.
    ''' </summary>
    Private bIsRebuilding As Boolean = False
    ''' <summary>
    ''' Header texts in display order; after a rebuild with data this includes the trailing empty
    ''' header.
    ''' </summary>
    Public ReadOnly Property sDataColumns As List(Of String)
        Get
            Dim colHeader As ColumnHeader
            Dim vc As New List(Of String)
            For Each colHeader In oListView.Columns
                vc.Add(colHeader.Text)
            Next
            Return vc
        End Get
    End Property
    Public Function SetFont(ByVal sNewFont As String)
        FontGetFromString(oListView.Font, sNewFont)
    End Function
    Public Function SetBackground(ByVal sNewBackground As String)
        Try
            ' The name is relative to the Workbenches folder under the configured root; an empty
            ' name or a missing file clears the background instead.
            If sNewBackground <> "" AndAlso File.Exists(ckConfig.RootPathGet & "\Workbenches\" & sNewBackground) Then
                ' The new image is loaded before the old one is disposed, so a failed load jumps
                ' to Catch and leaves the current background in place.
                Dim oNewImage As Image = ImgOpsGetReadOnlyBitmapFromFile(ckConfig.RootPathGet & "\Workbenches\" & sNewBackground, "FromStream")
                If oListView.BackgroundImage IsNot Nothing Then oListView.BackgroundImage.Dispose()
                oListView.BackgroundImage = oNewImage
                oListView.BackgroundImageLayout = ImageLayout.Stretch
            Else
                If oListView.BackgroundImage IsNot Nothing Then oListView.BackgroundImage.Dispose()
                oListView.BackgroundImage = Nothing
            End If
        Catch ex As Exception
            'If this exception is thrown the infamous Parameter is Incorrect Exception was thrown and the Designer corrupted could not be initialize so his VS related.
        End Try
    End Function
    ''' <summary>
    ''' Colours arrive as text and are converted to an ARGB integer for Color.FromArgb; a
    ''' non-numeric string throws out of this method for the first two assignments, and only the
    ''' list's back colour is caught.
    ''' </summary>
    Public Function SetColors(ByVal BackColor As String, ByVal ForeColor As String)
        oListView.ForeColor = Color.FromArgb(ForeColor)
        Me.BackColor = Color.FromArgb(BackColor)
        Try
            oListView.BackColor = Color.FromArgb(BackColor)
        Catch ex As Exception
            'If this exception is thrown the infamous Parameter is Incorrect Exception was thrown and the Designer corrupted could not be initialize so his VS related.
        End Try
    End Function

    ''' <summary>
    ''' Returns False with errMsg set when any step throws, and in that case oListView is set to
    ''' Nothing; GC.Collect runs either way.
    ''' </summary>
    Public Function ReleaseObject(ByRef errMsg As String) As Boolean
        Try
            ' Interrupt wakes the thread if it is in Thread.Sleep by raising
            ' ThreadInterruptedException there, which its empty Catch swallows, ending the loop.
            If trdAsyncMonitor IsNot Nothing Then trdAsyncMonitor.Interrupt()
            trdAsyncMonitor = Nothing
            If Me.BackgroundImage IsNot Nothing Then Me.BackgroundImage.Dispose()
            If oListView.BackgroundImage IsNot Nothing Then oListView.BackgroundImage.Dispose()
            oListView.Dispose()
            ' The thread also checks this flag, so it stops at its next check even when it was not
            ' sleeping at the moment of Interrupt.
            bAsyncStopThread = True
            Return True
        Catch ex As Exception
            errMsg = "ThMonitorStep.Release: " & ex.Message
            oListView = Nothing
            Return False
        Finally
            GC.Collect()
        End Try

    End Function

    Private Sub ExportExcel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        MonitorExportToExcel()
    End Sub

    Private Sub MonitorRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim errMsg As String = ""
        MonitorExec(errMsg)
    End Sub

    Public Event ItemClicked(ByVal oItemClicked As ListViewItem)
    Public Event ItemSelectionChanged(ByVal oItemSelected As ListViewItem)
    Public Event ItemChecked(ByVal oItemClicked As ListViewItem)

    Public ItemName As String = "NewMonitorStep"

    ''' <summary>
    ''' Seconds between polls; the loop only queries when this is above 15, so at 15 or less the
    ''' thread only sleeps.
    ''' </summary>
    Public iMonitorRefreshInterval As Integer = 15
    ''' <summary>
    ''' Read by MonitorPlaceObjects: "Grid"/"Grilla" shows only the grid, "Chart"/"Gráfico" only the
    ''' chart, anything else both side by side.
    ''' </summary>
    Public sMonitorStepShow = "Grid" 'Grid o Chart va a ser el grafico por default A DESARROLLAR
    Public sMonitorStepSQLCommand As String = ""
    Public sMonitorStepSQLConnectionType = ""
    Public sMonitorStepSQLConnectionString As String = ""
    Public bMonitorScriptingEnabled As Boolean = False


    ''' <summary>
    ''' Each pass with an interval above 15 queries into a fresh DataSet and posts it to the UI
    ''' thread on success; any exception, including the abort, ends the loop silently. Example:
    ''' interval 30 queries, then sleeps 30000 ms.
    ''' </summary>
    Private Sub MonitorExecAsyncThread()
        Dim sSqlString As String
        Try
            Do
                If iMonitorRefreshInterval > 15 Then
                    'Liberamos el procesamiento para que la GUI este libre para recibir mensajes
                    Application.DoEvents()
                    sSqlString = ""
                    Dim oDataSource As New DataSet
                    If bAsyncStopThread Then Threading.Thread.CurrentThread.Abort()
                    ' Uses the query-only overload, which does not consult bIsUpdating; the list
                    ' rebuild is then guarded only by bIsRebuilding.
                    If MonitorExec(oDataSource, sSqlString) Then
                        If bAsyncStopThread Then Threading.Thread.CurrentThread.Abort() Else UIUpdateInterfaceInvoke(oDataSource)
                    End If
                End If
                Threading.Thread.Sleep(iMonitorRefreshInterval * 1000)
                If bAsyncStopThread Then Threading.Thread.CurrentThread.Abort()
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Public Delegate Sub SetStateCallback(oDataSet As DataSet)
    ''' <summary>
    ''' BeginInvoke queues UIUpdateInterface on the control's owning thread and returns without
    ''' waiting; failures such as a missing window handle are swallowed.
    ''' </summary>
    Private Sub UIUpdateInterfaceInvoke(ByVal oDataSet As DataSet)
        Try
            Dim d As New SetStateCallback(AddressOf UIUpdateInterface)
            BeginInvoke(d, New Object() {oDataSet})
        Catch
        End Try

    End Sub
    ''' <summary>
    ''' Builds one header per data column plus an empty trailing header, then one item per row with
    ''' column 0 as item text and the rest as sub-items. Example: columns Id, Name and 3 rows give
    ''' headers Id, Name, "" and 3 items with 2 texts each.
    ''' </summary>
    Public Sub UIUpdateInterface(oDataSet As DataSet)
        If bIsRebuilding Then Exit Sub
        bIsRebuilding = True
        Try
            ' Hidden while rebuilding so the DoEvents calls do not paint a half-filled list;
            ' Finally shows it again.
            Me.Visible = False
            Me.SuspendLayout()
            oListView.Columns.Clear()
            oListView.Items.Clear()
            oListView.FullRowSelect = True
            If oDataSet.Tables.Count = 0 OrElse oDataSet.Tables(0).Rows.Count = 0 Then
                oListView.Visible = False
                ' Exit Sub still runs Finally, which resets bIsRebuilding, but MonitorPlaceObjects
                ' is skipped.
                Exit Sub
            Else
                oListView.Visible = True
            End If
            Dim lvItem As ListViewItem
            Dim i, j As Integer
            For i = 0 To oDataSet.Tables(0).Columns.Count - 1
                oListView.Columns.Add(oDataSet.Tables(0).Columns(i).ColumnName)
            Next
            ' The empty header marks the end of the data columns: MonitorPlaceObjects stops
            ' summing widths there and MonitorExportToExcel stops exporting.
            oListView.Columns.Add("")
            For i = 0 To oDataSet.Tables(0).Rows.Count - 1
                lvItem = oListView.Items.Add(oDataSet.Tables(0).Rows(i).Item(oDataSet.Tables(0).Columns(0).ColumnName).ToString)
                For j = 1 To oDataSet.Tables(0).Columns.Count - 1
                    lvItem.SubItems.Add(oDataSet.Tables(0).Rows(i).Item(oDataSet.Tables(0).Columns(j).ColumnName).ToString)
                Next
                ' Lets queued messages run between rows; a nested call to this method returns at
                ' once because of bIsRebuilding.
                Application.DoEvents()
            Next
            MonitorPlaceObjects()
        Catch ex As Exception
            TrackEx(ex)
        Finally
            Me.Visible = True
            Me.ResumeLayout()
            bIsRebuilding = False
        End Try
    End Sub

    ''' <summary>
    ''' Each call starts a new thread and overwrites the reference to any earlier one without
    ''' stopping it; IsBackground lets the process exit without waiting.
    ''' </summary>
    Public Function MonitorExecAsync()
        trdAsyncMonitor = New System.Threading.Thread(AddressOf MonitorExecAsyncThread)
        trdAsyncMonitor.IsBackground = True
        trdAsyncMonitor.Start()
    End Function

    ''' <summary>
    ''' With the toolbar hidden both panels fill the control; when shown they are undocked and
    ''' positioned by MonitorPlaceObjects.
    ''' </summary>
    Public Function MonitorShowHideToolbar(Optional ByVal bShowHide As Boolean = True)
        tsMonitorToolbar.Visible = bShowHide
        If bShowHide = False Then
            PanelChart.Dock = DockStyle.Fill
            PanelGrid.Dock = DockStyle.Fill
        Else
            PanelChart.Dock = DockStyle.None
            PanelGrid.Dock = DockStyle.None
        End If
    End Function

    ''' <summary>
    ''' Returns False when the query fails, with errMsg set by SqlGenericConnectAndGetRecordSet;
    ''' after an exception it is logged and the function ends without Return, so it yields False.
    ''' </summary>
    Public Function MonitorExec(ByRef oDataset As DataSet, Optional ByRef errMsg As String = "") As Boolean
        Try
            Try
                txtMonitorName.Text = ItemName
            Catch ex As Exception
            End Try
            ' Cleaned as a copy so the ByRef call never alters sMonitorStepSQLCommand.
            Dim sNewCommand As String = sMonitorStepSQLCommand
            MonitorCleanString(sNewCommand)
            If Not SqlGenericConnectAndGetRecordSet(sMonitorStepSQLConnectionType, sMonitorStepSQLConnectionString, sNewCommand, oDataset, errMsg) Then Return False
            Return True
        Catch ex As Exception
            TrackEx(ex)
        End Try
    End Function
    ''' <summary>
    ''' Runs the query and the rebuild on the calling thread; returns False when a refresh is
    ''' already running, the query fails or an exception occurs.
    ''' </summary>
    Public Function MonitorExec(Optional ByRef errMsg As String = "") As Boolean
        Dim odtSource As DataSet
        ' Checked outside the Try so a rejected call does not reach Finally and clear the flag
        ' owned by the running refresh.
        If bIsUpdating Then Return False
        Try

            bIsUpdating = True
            If MonitorExec(odtSource, errMsg) Then
                UIUpdateInterface(odtSource)
                Return True
            End If
        Catch ex As Exception
            errMsg = "MonitorExec: " & ex.Message
        Finally
            bIsUpdating = False
        End Try
    End Function

    Public Function MonitorCleanString(ByRef SQLString As String) As Boolean
        Dim Tags As New List(Of String)
    End Function

    ''' <summary>
    ''' Writes the list (column headers in row 1, then one row per item) to an Excel file the user chooses.
    ''' Returns False when the dialog is cancelled or the file cannot be written.
    ''' </summary>
    Public Function MonitorExportToExcel() As Boolean
        Dim errMsg As String = ""
        SaveFileDialog1.Filter = "Excel (*.xlsx)|*.xlsx"
        SaveFileDialog1.FileName = ItemName & ".xlsx"
        If SaveFileDialog1.ShowDialog() <> DialogResult.OK Then Return False
        Dim cells As New Dictionary(Of String, String)
        For c = 0 To oListView.Columns.Count - 1
            ' The trailing header with empty text (UIUpdateInterface) holds no data.
            If oListView.Columns(c).Text = "" Then Exit For
            ' For c below 26 the letter runs A to Z; from 26 a prefix Chr(64 + c \ 26) is added,
            ' so c = 26 gives AA and c = 52 gives BA.
            Dim col As String = If(c >= 26, Chr(64 + c \ 26), "") & Chr(65 + c Mod 26)
            cells(col & "1") = oListView.Columns(c).Text
            For r = 0 To oListView.Items.Count - 1
                ' Row 1 holds headers, so item r goes to row r + 2; item 1 in column B is key
                ' "B3".
                cells(col & (r + 2)) = oListView.Items(r).SubItems(c).Text
            Next
        Next
        ' The file is created first, then ExcelTextReplace writes the cell dictionary using the
        ' same path as source and target; either failure shows errMsg.
        If ckOpenXML.ExcelCreateDocument(SaveFileDialog1.FileName, errMsg) AndAlso ckOpenXML.ExcelTextReplace(SaveFileDialog1.FileName, SaveFileDialog1.FileName, cells, errMsg) Then Return True
        ShowMsg("MonitorExportToExcel: " & errMsg)
        Return False
    End Function

    ''' <summary>
    ''' Sizes columns to their content, sums widths up to the empty trailer, then places the panels
    ''' under the toolbar per sMonitorStepShow; exceptions are swallowed.
    ''' </summary>
    Public Function MonitorPlaceObjects() As Boolean
        Try
            'Autosize the columns of the ListView
            Dim iTotalWidth As Integer
            For Each colh As ColumnHeader In oListView.Columns()
                ' Resized before the Exit For, so the empty trailing column is sized but not
                ' counted.
                colh.AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
                If colh.Text = "" Then Exit For
                iTotalWidth += colh.Width
            Next
            Select Case sMonitorStepShow
                Case "Gráfico", "Chart"
                    PanelChart.Visible = True
                    PanelGrid.Visible = False
                    PanelChart.Top = tsMonitorToolbar.Height
                    PanelChart.Left = 0
                    PanelChart.Width = Me.Width
                    ' Math.Abs keeps the height non-negative when the control is shorter than the
                    ' toolbar.
                    PanelChart.Height = Math.Abs(Me.Height - tsMonitorToolbar.Height)
                Case "Grilla", "Grid"
                    PanelChart.Visible = False
                    PanelGrid.Visible = True
                    PanelGrid.Top = tsMonitorToolbar.Height
                    PanelGrid.Left = 0
                    PanelGrid.Width = Me.Width
                    PanelGrid.Height = Math.Abs(Me.Height - tsMonitorToolbar.Height)
                Case Else
                    PanelChart.Visible = True
                    PanelGrid.Visible = True
                    PanelGrid.Top = tsMonitorToolbar.Height
                    PanelGrid.Left = 0
                    PanelGrid.Height = Math.Abs(Me.Height - tsMonitorToolbar.Height)
                    ' Example: columns total 500 in an 800-wide control give a 520 grid and a 280
                    ' chart at left 520; in a 400-wide control the grid gets 320 and the chart 80.
                    If Me.Width < iTotalWidth + 20 Then
                        PanelGrid.Width = Me.Width * 0.8
                    Else
                        PanelGrid.Width = iTotalWidth + 20
                    End If
                    PanelChart.Top = tsMonitorToolbar.Height
                    PanelChart.Left = PanelGrid.Width
                    PanelChart.Width = Math.Abs(PanelGrid.Width - Me.Width)
                    PanelChart.Height = Math.Abs(Me.Height - tsMonitorToolbar.Height)
            End Select
            Me.Refresh()
        Catch ex As Exception
        End Try
    End Function
    Public Function GridHideColumn(ByVal ColumnIndex As Integer) As Boolean
        ' Only the header is removed, so later header indices shift down by one; GridShowColumn
        ' inserts a header at a given index.
        oListView.Columns.RemoveAt(ColumnIndex)
    End Function

    Public Function GridShowColumn(ByVal ColumnIndex As Integer, ByVal ColumnName As String) As Boolean
        oListView.Columns.Insert(ColumnIndex, ColumnName)
    End Function

    Public Function GetSelectedListItemValue(ByVal iSubitem As Integer) As String
        ' Throws when nothing is selected; callers need a selection first.
        Return oListView.SelectedItems.Item(0).SubItems(iSubitem).Text
    End Function
    Public Function GetSelectedListItemObject() As ListViewItem
        Return oListView.SelectedItems.Item(0)
    End Function
    Public Function GetSelectedListObject() As ListView
        Return oListView
    End Function

    ''' <summary>
    ''' Each click installs a new comparer for the clicked column and sorts again.
    ''' </summary>
    Private Sub oListView_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles oListView.ColumnClick
        'The Listview itself
        ' Create a comparer
        oListView.ListViewItemSorter = New ListViewItemComparer(e.Column)
        ' Sort the current ListView
        oListView.Sort()
    End Sub

    Private Sub btnMonitorRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMonitorRefresh.Click
        Dim errMsg As String = ""
        MonitorExec(errMsg)
    End Sub

    Private Sub btnExportExcel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExportExcel.Click
        MonitorExportToExcel()
    End Sub

    Private Sub ThMonitorStep_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        ' Layout is recomputed on every resize.
        MonitorPlaceObjects()
    End Sub

    Private Sub oListView_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles oListView.DoubleClick
        Try
            RaiseEvent ItemClicked(oListView.SelectedItems.Item(0))
        Catch ex As Exception
            TrackEx(ex)
        End Try
    End Sub


    Private Sub oListView_ItemSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs) Handles oListView.ItemSelectionChanged
        Try
            ' This event also fires on deselection; when nothing is left selected, index 0 throws
            ' and TrackEx logs it, so the event carries only the first selected item.
            RaiseEvent ItemSelectionChanged(oListView.SelectedItems.Item(0))
        Catch ex As Exception
            TrackEx(ex)
        End Try
    End Sub

    Private Sub oListView_ItemChecked(sender As Object, e As ItemCheckedEventArgs) Handles oListView.ItemChecked
        Try
            ' Not raised while the control is hidden, which covers the rebuild in
            ' UIUpdateInterface where Me.Visible is False.
            If Not Me.Visible Then Exit Sub
            RaiseEvent ItemChecked(e.Item)
        Catch ex As Exception
            TrackEx(ex)
        End Try
    End Sub

End Class
