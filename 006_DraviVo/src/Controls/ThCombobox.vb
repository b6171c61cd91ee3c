Option Strict Off

''' <summary>
''' ComboBox that suggests while typing: a list under the box shows the items that pass FilterRule
''' (by default: contain the typed text, any case), ordered by SuggestListOrderRule. Enter, Tab or a click takes the
''' highlighted suggestion; Escape closes the list. Used for ListSuggest fields and the clean-up rule pickers.
''' </summary>
Public Class ThCombobox
    Inherits ComboBox

    Private ReadOnly _suggestList As New ListBox With {.Visible = False, .TabStop = False, .IntegralHeight = True}

    ''' <summary>Whether an item (first argument) is suggested for the typed text (second argument).</summary>
    Public Property FilterRule As Func(Of String, String, Boolean)
    ''' <summary>Text of each item (default: its ToString).</summary>
    Public Property PropertySelector As Func(Of Object, String)
    ''' <summary>Sort key of the suggestions (default: the item's text).</summary>
    Public Property SuggestListOrderRule As Func(Of String, String)
    Public Property SuggestBoxHeight As Integer = 96

    Public Sub New()
        AddHandler _suggestList.MouseClick, Sub() TakeSuggestion()
    End Sub

    Protected Overrides Sub OnParentChanged(e As EventArgs)
        MyBase.OnParentChanged(e)
        If _suggestList.Parent IsNot Nothing Then _suggestList.Parent.Controls.Remove(_suggestList)
        If Parent IsNot Nothing Then Parent.Controls.Add(_suggestList)
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        If Not Focused Then Return
        Dim typed As String = Text
        If typed = "" OrElse Parent Is Nothing Then
            _suggestList.Visible = False
            Return
        End If
        Dim filter = If(FilterRule, Function(item As String, t As String) item.IndexOf(t, StringComparison.CurrentCultureIgnoreCase) >= 0)
        Dim selector = If(PropertySelector, Function(o As Object) Convert.ToString(o))
        Dim order = If(SuggestListOrderRule, Function(s As String) s)
        Dim found = Items.Cast(Of Object)().Select(selector).Where(Function(s) filter(s, typed)).OrderBy(order).ToArray()
        _suggestList.Items.Clear()
        _suggestList.Items.AddRange(found)
        If found.Length = 0 Then
            _suggestList.Visible = False
            Return
        End If
        _suggestList.SetBounds(Left, Bottom, Width, SuggestBoxHeight)
        _suggestList.Visible = True
        _suggestList.BringToFront()
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        MyBase.OnLostFocus(e)
        If Not _suggestList.Focused Then _suggestList.Visible = False
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        If _suggestList.Visible Then
            Select Case e.KeyCode
                Case Keys.Down
                    If _suggestList.SelectedIndex < _suggestList.Items.Count - 1 Then _suggestList.SelectedIndex += 1
                    e.Handled = True
                Case Keys.Up
                    If _suggestList.SelectedIndex > 0 Then _suggestList.SelectedIndex -= 1
                    e.Handled = True
                Case Keys.Enter, Keys.Tab
                    TakeSuggestion()
                    e.Handled = True
                Case Keys.Escape
                    _suggestList.Visible = False
                    e.Handled = True
            End Select
        End If
        If Not e.Handled Then MyBase.OnKeyDown(e)
    End Sub

    Private Sub TakeSuggestion()
        If _suggestList.SelectedItem Is Nothing AndAlso _suggestList.Items.Count > 0 Then _suggestList.SelectedIndex = 0
        If _suggestList.SelectedItem IsNot Nothing Then
            Dim chosen As String = _suggestList.SelectedItem.ToString()
            _suggestList.Visible = False
            Dim i As Integer = FindStringExact(chosen)
            If i >= 0 Then SelectedIndex = i Else Text = chosen
            SelectionStart = Text.Length
            Focus()
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _suggestList.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
