' A row of ucOkBlock steps held in StackPanel1, sized by the ItemCount dependency property and
' addressed by zero-based index. Raising ItemCount appends blocks and lowering it removes them
' from the end. The index methods then set each block's state, title, tooltip and enabled flag.
' IsFullReady checks whether the enabled steps have all finished acceptably.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class ucProgress

    Public Shared ReadOnly ItemCountProperty As DependencyProperty =
      DependencyProperty.Register("ItemCount",
                                  GetType(Integer),
                                  GetType(ucProgress),
                                  New FrameworkPropertyMetadata(0, AddressOf OnItemCountChanged))

    Public Property ItemCount() As Integer
        Get
            Return GetValue(ItemCountProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(ItemCountProperty, value)
        End Set
    End Property

    Private Shared Sub OnItemCountChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim o As ucProgress = d
        Dim oldValue As Integer = e.OldValue
        Dim newValue As Integer = o.ItemCount
        o.OnItemCountChanged(oldValue, newValue)
    End Sub

    ''' <summary>
    ''' Relies on the child count equalling the old ItemCount. Going from 2 to 5 appends blocks at
    ''' indexes 2, 3 and 4; going from 5 to 2 removes indexes 4, 3 and 2.
    ''' </summary>
    Protected Overridable Sub OnItemCountChanged(ByVal oldItemCount As Integer, ByVal newItemCount As Integer)
        If (newItemCount > oldItemCount) Then
            For i As Integer = oldItemCount To newItemCount - 1
                Dim uc As New ucOkBlock
                uc.Width = 48
                StackPanel1.Children.Add(uc)
            Next
        Else
            ' A negative count removes every block.
            While StackPanel1.Children.Count > newItemCount
                StackPanel1.Children.RemoveAt(StackPanel1.Children.Count - 1)
            End While
        End If
    End Sub

    ''' <summary>
    ''' Index must name an existing block or the Children lookup throws. The tooltip becomes the
    ''' title plus the state name, e.g. Load (Processing).
    ''' </summary>
    Public Sub SetState(Index As Integer, State As SELREREX.Enumerations.ProcessEnum)
        Dim o As ucOkBlock = StackPanel1.Children(Index)
        o.State = State
        If State = SELREREX.Enumerations.ProcessEnum.Processing Then
            o.txtKey.Visibility = Visibility.Visible
        Else
            o.txtKey.Visibility = Visibility.Collapsed
        End If
        SetTooltip(Index, o.Title + " (" + State.ToString + ")")
    End Sub
    Public Function GetEnable(Index As Integer) As Boolean
        Dim o As ucOkBlock = StackPanel1.Children(Index)
        Return o.IsEnabled
    End Function
    Public Sub SetEnable(Index As Integer, value As Boolean)
        Dim o As ucOkBlock = StackPanel1.Children(Index)
        o.IsEnabled = value
    End Sub

    Public Sub SetTitle(Index As Integer, value As String)
        Dim o As ucOkBlock = StackPanel1.Children(Index)
        o.Title = value
    End Sub

    Public Sub SetTooltip(Index As Integer, value As String)
        Dim o As ucOkBlock = StackPanel1.Children(Index)
        ToolTipService.SetToolTip(o, value)
    End Sub

    ''' <summary>
    ''' Enabled blocks in None, Processing, Aborted or Failed make the result False. Disabled blocks
    ''' are ignored, so an empty row, or one with every block disabled, returns True.
    ''' </summary>
    Public Function IsFullReady() As Boolean
        Dim EverythingFine As Boolean = True
        For Each o As ucOkBlock In StackPanel1.Children
            If o.IsEnabled Then
                If o.State = SELREREX.Enumerations.ProcessEnum.Aborted Then
                    EverythingFine = False
                End If
                If o.State = SELREREX.Enumerations.ProcessEnum.None Then
                    EverythingFine = False
                End If
                If o.State = SELREREX.Enumerations.ProcessEnum.Processing Then
                    EverythingFine = False
                End If
                If o.State = SELREREX.Enumerations.ProcessEnum.Failed Then
                    EverythingFine = False
                End If
            End If
        Next
        Return EverythingFine
    End Function

    ''' <summary>
    ''' The index counts every child, enabled or not, but the limit is tested only on enabled
    ''' blocks. So only blocks at indexes below TestUntilPageIndex are checked: with 2, indexes 0
    ''' and 1; with 0, the result is True.
    ''' </summary>
    Public Function IsFullReady(TestUntilPageIndex As Integer) As Boolean
        Dim EverythingFine As Boolean = True
        Dim i As Integer = 0
        For Each o As ucOkBlock In StackPanel1.Children
            If o.IsEnabled Then
                If i >= TestUntilPageIndex Then
                    Exit For
                End If
                If o.State = SELREREX.Enumerations.ProcessEnum.Aborted Then
                    EverythingFine = False
                End If
                If o.State = SELREREX.Enumerations.ProcessEnum.None Then
                    EverythingFine = False
                End If
                If o.State = SELREREX.Enumerations.ProcessEnum.Processing Then
                    EverythingFine = False
                End If
                If o.State = SELREREX.Enumerations.ProcessEnum.Failed Then
                    EverythingFine = False
                End If
            End If
            i += 1
        Next
        Return EverythingFine
    End Function

    Private Sub UserControl_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

    End Sub
End Class
