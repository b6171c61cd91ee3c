Imports System.Reflection
Imports MelnoRo.Localizations

''' <summary>
''' The code reads its texts through the properties of ckLocalizations (007), one for each key: a key missing from
''' ckLocalizations.resx makes its property return Nothing.
''' </summary>
Public Class LocalizationsTests
    <Fact>
    Public Sub EveryKeyHasAText()
        Dim keys = GetType(ckLocalizations).GetProperties(BindingFlags.Public Or BindingFlags.Static).
            Where(Function(p) p.PropertyType Is GetType(String)).ToList()
        Assert.True(keys.Count > 500, "ckLocalizations holds " & keys.Count & " keys")
        Dim missing = keys.Where(Function(p) String.IsNullOrWhiteSpace(CStr(p.GetValue(Nothing)))).Select(Function(p) p.Name).ToList()
        Assert.True(missing.Count = 0, "keys without a text: " & String.Join(", ", missing))
    End Sub
End Class
