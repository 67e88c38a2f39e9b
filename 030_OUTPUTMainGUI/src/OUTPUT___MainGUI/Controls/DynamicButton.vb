' Ties a plugin button's visibility and enabled state to the Connect and Run values of
' guiInfo.Parent. RegisterConnectAndRun subscribes to that object's PropertyChanged and applies
' the current values. Later changes come through gObject_PropertyChanged, which finds the changed
' property from the call stack, not from its argument. Both setters queue the UI change on the
' button's dispatcher with BeginInvoke, so the change takes effect later, and the calls may come
' from any thread.
Imports System.Windows
Imports OUTPUT___MainGUI.Interfaces
Imports VB = Microsoft.VisualBasic
Imports TB.enum

Namespace OUTPUT___MainGUI.Controls
Public Class DynamicButton

    Property ButtonInstance As Interfaces.IButton
    Property guiInfo As MAINInterface.TB.Projects.PluginManager.clsGuiInfo
    Property Location As DynamicButtonLocation
    Private cLog As New TB.SystemMain.clsLog()

    Public Sub RegisterConnectAndRun()
        If guiInfo.Parent IsNot Nothing Then
            Try
                Dim s = DirectCast(guiInfo.Parent, MAINInterface.TB.Projects.PluginManager.IBase)
                AddHandler s.PropertyChanged, AddressOf gObject_PropertyChanged
                ' Connect sets visibility and Run sets IsEnabled, so a button that is visible but
                ' stopped shows as disabled.
                SetConnect(s.Connect)
                SetEnabled(s.Run)
            Catch ex As Exception
                ex = ex
            End Try
        End If
    End Sub

    Private Sub SetEnabled(Value As Boolean)
        DirectCast(ButtonInstance, FrameworkElement).Dispatcher.BeginInvoke(Sub() DirectCast(ButtonInstance, FrameworkElement).IsEnabled = Value)
    End Sub

    Private Sub SetConnect(Value As Boolean)
        Try
            DirectCast(ButtonInstance, FrameworkElement).Dispatcher.BeginInvoke(Sub()
                                                      If Value = True Then
                                                          DirectCast(ButtonInstance, FrameworkElement).Visibility = Visibility.Visible
                                                      Else
                                                          ' Collapsed rather than Hidden, so a disconnected
                                                          ' button takes no layout space.
                                                          DirectCast(ButtonInstance, FrameworkElement).Visibility = Visibility.Collapsed
                                                      End If
                                                  End Sub)
        Catch ex As Exception

        End Try

    End Sub

    Private Sub gObject_PropertyChanged(ClassGUID As String)
        Dim n As String = ""
        ' Checks caller frames 2 to 10 for a property setter. A frame ending in ":set_Run", for
        ' example, leaves "Run" after the substring below.
        For i As Integer = 2 To 10
            n = cLog.GetCallingMethodeString(i, Nothing)

            If n.ToLower.Contains(":set_") Then Exit For
        Next

        If n.Contains("_") Then n = n.Substring(n.ToLower.LastIndexOf(":set_") + ":set_".Length)
        ' Any other name, including a search that finds no setter, matches no case and changes
        ' nothing.
        Select Case n
            Case "Run"
                Try
                    If Not guiInfo.Parent Is Nothing Then
                        SetEnabled(DirectCast(guiInfo.Parent, MAINInterface.TB.Projects.PluginManager.IBase).Run)
                    End If
                Catch ex As Exception

                End Try
            Case "Connect"
                Try
                    If Not guiInfo.Parent Is Nothing Then
                        SetConnect(DirectCast(guiInfo.Parent, MAINInterface.TB.Projects.PluginManager.IBase).Connect)
                    End If
                Catch ex As Exception
                End Try
        End Select
    End Sub


End Class
End Namespace
