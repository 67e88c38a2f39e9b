' Defines one row of SelectBox as a WPF control with two dependency properties. Title is shown in
' the row's text block through a change callback. StrongName is not displayed; SelectBox uses it
' to find rows and reports it in its selection event.
Imports System.Windows

Namespace OUTPUT___MainGUI.Controls
    Public Class SelectBoxItem
#Region "DependencyProperties"
        ''' <summary>
        ''' The callback copies each new Title into tblTitle, so setting the property from code or a
        ''' binding updates the visible text.
        ''' </summary>
        Public Shared ReadOnly TitleProperty As DependencyProperty = DependencyProperty.Register("Title", GetType(String), GetType(SelectBoxItem), New PropertyMetadata("", AddressOf OnTitleChanged))
        ''' <summary>
        ''' Defaults to an empty string and has no change callback, so changing it never alters what
        ''' the row shows.
        ''' </summary>
        Public Shared ReadOnly StrongNameProperty As DependencyProperty = DependencyProperty.Register("StrongName", GetType(String), GetType(SelectBoxItem), New PropertyMetadata(""))
#End Region

        Public Sub New(ByVal title As String, ByVal strongName As String)

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            Me.Title = title
            Me.StrongName = strongName
        End Sub

        Property Title As String
            Get
                Return CStr(GetValue(TitleProperty))
            End Get
            Set(value As String)
                SetValue(TitleProperty, value)
            End Set
        End Property
        Private Shared Sub OnTitleChanged(sender As DependencyObject, args As DependencyPropertyChangedEventArgs)
            Dim item As SelectBoxItem = CType(sender, SelectBoxItem)
            item.tblTitle.Text = CStr(args.NewValue)
        End Sub


        Property StrongName As String
            Get
                Return CStr(GetValue(StrongNameProperty))
            End Get
            Set(value As String)
                SetValue(StrongNameProperty, value)
            End Set
        End Property
    End Class
End Namespace
