Imports System.Windows

Namespace TB.Localization

    ''' <summary>
    ''' Attached properties other parts' XAML sets on elements (xmlns
    ''' "clr-namespace:TB_Language_Editor.TB.Localization;assembly=TB-Language_Editor", 004 MainWindow.xaml):
    ''' TextLanguageId and TooltipLanguageId name the language entries of the element's text and
    ''' tooltip ("20-16@Minimum", "20-16@Minimum@tooltip"); Text holds a text of its own. The values
    ''' are only stored on the element; the texts themselves are set by clsLanguageControlHelper.
    ''' </summary>
    Public NotInheritable Class LanguageControl

        Private Sub New()
        End Sub

        Public Shared ReadOnly TextLanguageIdProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("TextLanguageId", GetType(String), GetType(LanguageControl), New PropertyMetadata(Nothing))

        Public Shared Function GetTextLanguageId(ByVal element As DependencyObject) As String
            Return CStr(element.GetValue(TextLanguageIdProperty))
        End Function

        Public Shared Sub SetTextLanguageId(ByVal element As DependencyObject, ByVal value As String)
            element.SetValue(TextLanguageIdProperty, value)
        End Sub

        Public Shared ReadOnly TooltipLanguageIdProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("TooltipLanguageId", GetType(String), GetType(LanguageControl), New PropertyMetadata(Nothing))

        Public Shared Function GetTooltipLanguageId(ByVal element As DependencyObject) As String
            Return CStr(element.GetValue(TooltipLanguageIdProperty))
        End Function

        Public Shared Sub SetTooltipLanguageId(ByVal element As DependencyObject, ByVal value As String)
            element.SetValue(TooltipLanguageIdProperty, value)
        End Sub

        Public Shared ReadOnly TextProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("Text", GetType(String), GetType(LanguageControl), New PropertyMetadata(Nothing))

        Public Shared Function GetText(ByVal element As DependencyObject) As String
            Return CStr(element.GetValue(TextProperty))
        End Function

        Public Shared Sub SetText(ByVal element As DependencyObject, ByVal value As String)
            element.SetValue(TextProperty, value)
        End Sub
    End Class

End Namespace
