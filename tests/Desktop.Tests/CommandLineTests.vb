''' <summary>
''' The -Workset:&lt;name&gt; switch (frmLogin.vb:91-96, read after the licence check): a new session processes the named
''' workset as a service run and ends. Here the licence server check refuses the run; its reason comes back in the error
''' string (the switch used to pass that string through CInt as the item count).
''' </summary>
Public Class CommandLineTests
    <Fact>
    Public Sub Workset_switch_processes_the_named_workset_and_gets_the_refusal_back()
        Desk.NewRoot()
        Dim arg = "-Workset: WS1 ", err = ""
        Dim oScannerUser As New ThUserCredentials
        oScannerUser.IsAvailable("")
        Assert.False(oScannerUser.WorksetProcess(Trim(Mid(arg, 10, 100)), , err))
        Assert.Contains("License Server", err)
    End Sub
End Class
