' Hosts the page frame and shows who the current user is. On the frame's first load it stores the
' frame's navigation service in cStatic, navigates to the shared overview page and subscribes to
' that page's user-change event. Each change is re-raised as UserChanged and then drawn as the
' user's name and photo. When the user is Nothing, the name is cleared and the placeholder image
' is shown instead.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class MainWindow

    Public Event UserChanged(Usr As UserInfo2014ViewModelItem)

    Private Sub Frame_Loaded(sender As Object, e As RoutedEventArgs)
        ' The flag lives on clsUserManager, not on the window, so the navigation and the handler
        ' subscription happen only once even if Loaded fires again.
        If clsUserManager.PageOverviewLoaded = False Then
            clsUserManager.PageOverviewLoaded = True
            cStatic.NavigationService = CType(sender, Frame).NavigationService

            cStatic.NavigationService.Navigate(cStatic.PageOverview)
            AddHandler cStatic.PageOverview.CurrentUserChanged, AddressOf cStatic_PageOverViewCurrentUserChanged
        End If

        If cStatic.PageFrequencySets IsNot Nothing Then
        End If
    End Sub

    Sub New()
        InitializeComponent()
    End Sub

    Private Sub cStatic_PageOverViewCurrentUserChanged(Usr As UserInfo2014ViewModelItem)

        Try
            RaiseEvent UserChanged(Usr)
        Catch ex As Exception
        End Try

        Try
            Dispatcher.BeginInvoke(Sub()
                                       If Usr IsNot Nothing Then
                                           Dim i2 As New PhotoKeyConverter

                                           txtUserName.Text = Usr.GetName
                                           imgCurrentUser.Source = CType(i2.Convert(Usr, GetType(ImageSource), Nothing, Nothing), ImageSource)
                                           imgCurrentUser.Visibility = Windows.Visibility.Visible
                                           imgCurrentUserDummy.Visibility = Windows.Visibility.Collapsed
                                       Else
                                           txtUserName.Text = ""
                                           imgCurrentUser.Visibility = Windows.Visibility.Collapsed
                                           imgCurrentUserDummy.Visibility = Windows.Visibility.Visible
                                       End If
                                   End Sub)
        Catch ex As Exception
        End Try
    End Sub

End Class
