' The clean-up/extraction rules of ThOCRLib.StringCleanUp, run on a text as the extraction runs them.
Public Class CleanUpRuleTests

    ''' <summary>
    ''' Fails the test on any rule error and returns the text, which Run updates through its ByRef
    ''' parameter.
    ''' </summary>
    Private Shared Function Clean(text As String, ParamArray rules() As String) As String
        Dim err = ""
        Assert.True(Run(text, err, rules), err)
        Return text
    End Function

    Private Shared Function Run(ByRef text As String, ByRef errMsg As String, rules() As String) As Boolean
        ' A fresh root for every run, taken before the rules run.
        NewRoot()
        Return ThOCRLib.StringCleanUp(text, "", "", rules.ToList(), "", New ThBatch(), errMsg)
    End Function

    <Fact>
    Public Sub Rules_run_in_order_on_the_text()
        ' Trace: "  total: 12,50 eur  " loses eur, then the colon, is trimmed to "total 12,50" and
        ' is upper-cased to "TOTAL 12,50".
        Assert.Equal("TOTAL 12,50", Clean("  total: 12,50 eur  ", "Replace(eur,)", "Replace(:,)", "Trim", "Capitalize"))
    End Sub

    <Fact>
    Public Sub Spanish_and_english_rule_names_are_the_same_rule()
        Assert.Equal(Clean("Nro. 00123-A", "KeepNumbers"), Clean("Nro. 00123-A", "ConservarNumeros"))
        Assert.Equal("00123", Clean("Nro. 00123-A", "ConservarNumeros", "Replace(.,)"))
    End Sub

    <Fact>
    Public Sub A_false_If_skips_its_block_and_a_true_one_runs_it()
        ' The If compares abc with xyz and is false, so Capitalize up to IfEnd is skipped.
        Assert.Equal("abc", Clean("abc", "If(TextStream=Value(xyz))", "Capitalize", "IfEnd"))
        Assert.Equal("ABC", Clean("abc", "If(TextStream=Value(abc))", "Capitalize", "IfEnd"))
    End Sub

    <Fact>
    Public Sub Finalize_stops_the_rules_and_Cancel_empties_and_fails()
        ' Finalize ends the list before Capitalize runs.
        Assert.Equal("abc", Clean("abc", "Finalize", "Capitalize"))
        Dim text = "abc"
        Dim err = ""
        ' Cancel returns False and leaves the text empty, even though Capitalize ran first.
        Assert.False(Run(text, err, {"Capitalize", "Cancel", "Trim"}))
        Assert.Equal("", text)
    End Sub

    <Fact>
    Public Sub CUIT_capture_keeps_only_numbers_with_a_valid_check_digit()
        ' 20-12345678-6 has the right check digit, 20-12345678-0 has not.
        Assert.Equal("20-12345678-6", Clean("CUIT: 20-12345678-6 otro 20-12345678-0", "CaptureCUITCUILArgentino(TODO)"))
        Assert.Equal("", Clean("CUIT: 20-12345678-0", "CaptureCUITCUILArgentino(TODO)"))
    End Sub

    <Fact>
    Public Sub An_unknown_If_expression_is_an_error()
        Dim text = "abc"
        Dim err = ""
        Assert.False(Run(text, err, {"If(Nada=Value(abc))", "Capitalize", "IfEnd"}))
        Assert.Contains("invalida", err)
    End Sub

    <Fact>
    Public Sub Spanish_date_capture_reads_the_full_year_and_written_month_names()
        ' Min takes the earlier of the two dates. Both dates are read day before month, and the
        ' result is written as yyyy-MM-dd.
        Assert.Equal("2024-03-12", Clean("Vence 12/03/2024, pago 15-04-2024", "CaptureDate(es,RegexDate,Min)"))
        Assert.Equal("2024-01-05", Clean("Santiago, 05 de enero de 2024", "CaptureDate(es,RegexDate)"))
    End Sub
End Class
