' Once the form is activated, the updater waits for the main program and its service to exit. It
' then reads the working path from a config file and moves every file in that path's AppUpdate
' subfolder next to the running executable. Finally it launches Dralanex.exe. ProcessRunning does
' the waiting checks, DralanexConfigFilePathGet picks the config location, and ShowMsg reports
' each failure before the process ends.
Imports System.IO

Public Class frmUpdateMain
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' The Finally block ends the process after the first pass, so this handler's body runs only
    ''' once even though Activated can fire repeatedly.
    ''' </summary>
    Private Sub frmUpdateMain_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        Dim currentPath As String = ""
        Try
            Dim oFile As System.IO.FileInfo
            Dim currentfileName As String = ""
            Dim currentPathName As String = ""
            Dim waitCount As Long = 0

            Dim counter As Integer
            Refresh()
            Application.DoEvents()

            lblUpdateData.Text = "Esperando cerrar Dralanex..."
            ' waitCount is shared by both wait loops, so they split one budget of about ten
            ' seconds; if this loop takes 4 checks, the service loop gets only 7 more.
            While ProcessRunning("Dralanex")
                waitCount += 1
                System.Threading.Thread.Sleep(1000)
                Application.DoEvents()
                If waitCount > 10 Then
                    ShowMsg("Debe cerrar el programa Dralanex para poder completar la actualizacion!", MsgBoxStyle.Information, "Dralanex Update")
                    End
                End If
            End While

            lblUpdateData.Text = "Esperando cerrar Dralanex Service..."
            While ProcessRunning("PrilaBex")
                waitCount += 1
                System.Threading.Thread.Sleep(1000)
                Application.DoEvents()
                If waitCount > 10 Then
                    ShowMsg("Debe cerrar el servicio DralanexService para poder completar la actualizacion!", MsgBoxStyle.Information, "Dralanex Update")
                    End
                End If
            End While

            Dim ConfigFilePath As String

            lblUpdateData.Text = "Buscando Configs..."
            Refresh()

            ConfigFilePath = DralanexConfigFilePathGet()
            If Not My.Computer.FileSystem.FileExists(ConfigFilePath) Then
                ShowMsg("ZalraTec: No se encuentra el archivo de configuracion: " & ConfigFilePath, MsgBoxStyle.Information, "Dralanex Update")
                End
            End If

            Dim cfg As String = System.IO.File.ReadAllText(ConfigFilePath)

            If InStr(cfg, "<GeneralWorkingPath>") = 0 OrElse InStr(cfg, "</GeneralWorkingPath>") = 0 Then
                ShowMsg("ZalraTec: No se encuentra el path de trabajo: " & cfg, MsgBoxStyle.Information, "Dralanex Update")
                End
            End If

            ' InStr is 1-based and the opening tag is 20 characters long, so a tag found at
            ' position p gives a value starting at 0-based index p+19; a tag at the very start
            ' gives InStr 1 and Substring(20).
            Dim path = cfg.Substring(InStr(cfg, "<GeneralWorkingPath>") + 19)
            ' The closing tag's 1-based position minus one is the value's length, so
            ' "C:\Data</GeneralWorkingPath>" gives InStr 8 and keeps "C:\Data".
            path = path.Substring(0, InStr(path, "</GeneralWorkingPath>") - 1) & "\AppUpdate\"

            lblUpdateData.Text = "Actualizando..."
            ' The folder is listed here and again by the loop, so the counter matches Maximum only
            ' while its contents stay the same.
            pbUpdateData.Maximum = My.Computer.FileSystem.GetFiles(path).Count
            Refresh()

            For Each foundFile As String In My.Computer.FileSystem.GetFiles(path)
                Try
                    oFile = My.Computer.FileSystem.GetFileInfo(foundFile)
                    currentPath = oFile.FullName
                    counter = counter + 1
                    lblUpdateData.Text = counter & "/" & pbUpdateData.Maximum.ToString & " Copiando: " & oFile.Name
                    pbUpdateData.Value = counter
                    Refresh()
                    ' A file named ZalraTec.exe is never moved and stays in AppUpdate.
                    If oFile.Name <> "ZalraTec.exe" Then
                        ' Overwrite is True, so existing files beside the executable are replaced
                        ' by their updated copies.
                        My.Computer.FileSystem.MoveFile(oFile.FullName, My.Computer.FileSystem.GetFileInfo(Application.ExecutablePath).DirectoryName & "\" & oFile.Name, True)
                        oFile = Nothing
                    End If
                Catch ex As Exception
                    ' The first failing file stops the update, and any files moved before it stay
                    ' moved.
                    ShowMsg("ZalraTec: Error actualizando: " & foundFile & " Err: " & ex.Message, MsgBoxStyle.Information, "Dralanex Update")
                    End
                End Try
            Next

            lblUpdateData.Text = "Software actualizado con exito!"
            ' Wait is False, so Dralanex.exe starts and this method continues straight into the
            ' Finally that ends the updater.
            Shell(My.Computer.FileSystem.GetFileInfo(Application.ExecutablePath).DirectoryName & IO.Path.DirectorySeparatorChar & "Dralanex.exe", AppWinStyle.MinimizedFocus, False)
        Catch ex As Exception
            ' currentPath names the last file the loop reached; it is still empty if the failure
            ' happened before the loop.
            ShowMsg("Error al intentar actualizar " & currentPath & " : " & ex.Message, MsgBoxStyle.Information, "Dralanex Update")
        Finally
            End
        End Try
    End Sub

    ''' <summary>
    ''' If showing the box with the requested style throws, the message is shown again with only an
    ''' OK button.
    ''' </summary>
    Public Sub ShowMsg(msg As String, Optional button As MsgBoxStyle = vbOKCancel, Optional title As String = "Dralanex Software", Optional ByVal logLvl As Integer = 0)
        Try
            MessageBox.Show(
                Me,
                msg,
                title,
                button,
                MessageBoxIcon.Warning)
        Catch ex As Exception
            MessageBox.Show(
                Me,
                msg,
                title,
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
        End Try
        Return
    End Sub

    ''' <summary>
    ''' A process named name; under Mono or dotnet the process carries the runtime's name, so also a process
    ''' whose command line (/proc/PID/cmdline) runs name.exe or name.dll.
    ''' </summary>
    Private Shared Function ProcessRunning(name As String) As Boolean
        If Process.GetProcessesByName(name).Count > 0 Then Return True
        ' Without a /proc folder, the process-name lookup above is the only check.
        If Not Directory.Exists("/proc") Then Return False
        For Each d In Directory.GetDirectories("/proc")
            Try
                ' cmdline holds NUL-separated arguments, so a run such as "mono
                ' /opt/app/Dralanex.exe" matches by file name, ignoring case; unreadable or
                ' non-process entries are skipped by the empty Catch.
                If File.ReadAllText(d & "/cmdline").Split(ChrW(0)).Any(Function(a) {name & ".exe", name & ".dll"}.Contains(Path.GetFileName(a), StringComparer.OrdinalIgnoreCase)) Then Return True
            Catch
            End Try
        Next
        Return False
    End Function

    Public Shared Function DralanexConfigFilePathGet() As String
        ' Parent of the executable's path is the folder that holds it, so the first choice is a
        ' config beside the program.
        Dim wFolder As String = My.Computer.FileSystem.GetDirectoryInfo(Application.ExecutablePath).Parent.FullName
        Dim cfgFile As String = Path.Combine(wFolder, "Dralanex.cfg")
        If File.Exists(cfgFile) Then Return cfgFile

        Dim dataFolder = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        Dim appFolder = Path.Combine(dataFolder, "Dralanex Software")

        ' This creates only the folder, not the file, so the returned path may not exist; the
        ' caller checks for it.
        Directory.CreateDirectory(appFolder)
        Return Path.Combine(appFolder, "Dralanex.cfg")
    End Function

End Class
