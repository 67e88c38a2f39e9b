' Bridges the user store behind the UserManagerEntities model to the XML user profiles. On load,
' the window opens both stores and shows their user counts. A start click, or a deferred start
' when the command line contains autorun=1, runs Start. Start copies each SQL user, with its
' advanced, location and frequency rows, into a new XML item and saves that item on its own. In
' autorun mode the window closes afterwards.
Imports System.Windows
Imports System.Collections.ObjectModel

Class MainWindow

    Private _Database As UserManagerEntities

    Public DatabaseFound As Boolean = False


    Private UserInfoXml As New UserInfo2014ViewModelItems
    Private IsAutoStart As Boolean

    ''' <summary>
    ''' Failures in either Try block are swallowed, so a store that cannot be read leaves its text
    ''' boxes unset instead of stopping the window.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim cs As New ConnectionStringHelper

        Try
            Dim fi = cs.GetDatabaseFile
            If fi IsNot Nothing Then
                DatabaseFound = True
                txtSqlFile.Text = fi.FullName
                cs.Setup()
            End If

            _Database = New UserManagerEntities

            txtSqlItemCount.Text = _Database.fUserSets.Count.ToString & " users"
        Catch ex As Exception

        End Try


        Try
            Dim di = UserInfo2014ViewModelItems.GetDatabaseDirectory
            txtXmlFile.Text = di.FullName


            UserInfoXml.LoadAllUsersFromDirectory()
            txtXmlItemCount.Text = UserInfoXml.Users.Count.ToString & " users"


        Catch ex As Exception

        End Try

        If Environment.CommandLine.Contains("autorun=1") = True Then
            IsAutoStart = True
        End If
        If IsAutoStart = True Then
            ' Posting the click defers the conversion until loading has finished.
            Dispatcher.BeginInvoke(
                Sub()
                    btnStart_Click(Nothing, Nothing)
                End Sub
            )
        End If
    End Sub
    Private Sub btnStart_Click(sender As Object, e As RoutedEventArgs)
        btnStart.IsEnabled = False
        ' Deferring the work lets the disabled button redraw before the long loop blocks the UI
        ' thread.
        Dispatcher.BeginInvoke(
            Sub()
                ' In autorun mode the conversion runs only when no XML users exist yet, but the
                ' window closes either way.
                If IsAutoStart = False Or UserInfoXml.Users.Count = 0 Then
                    Try
                        Start()
                    Catch ex As Exception
                        ' Users saved before the failure stay saved; the button allows a new run.
                        System.Windows.MessageBox.Show("#Error while converting: " & ex.Message)
                        btnStart.IsEnabled = True
                    End Try


                End If
                If IsAutoStart = True Then
                    Close()
                End If
            End Sub
        )
    End Sub


    Private Sub Start()

        Dim UserSets = _Database.fUserSets

        Dim collectionAllMy As ObservableCollection(Of fUserSets) = New ObservableCollection(Of fUserSets)(UserConversion.UsersToConvert(UserSets))
        For counter1 As Integer = 0 To collectionAllMy.Count - 1
            ' Spreads progress from 0 to 100 across the loop. For example, with 5 users the
            ' counter runs 0 to 4 and is divided by 4, giving 0, 25, 50, 75, 100.
            prog1.Value = (counter1 / Math.Max(collectionAllMy.Count - 1, 1)) * 100
            ' The loop runs on the UI thread, so pumping messages lets the progress bar repaint.
            System.Windows.Forms.Application.DoEvents()
            Dim user = collectionAllMy.Item(counter1)
            Dim newUserInfoItemXml As New UserInfo2014ViewModelItem
            UserConversion.CopyByName(user, newUserInfoItemXml)

            Try
                ' A user may lack an advanced row, and any error from that copy is ignored.
                Dim collectionAdvancedUser = (From itAdv In _Database.fAdvancedUserSetSet Where itAdv.User_Id = user.Id).FirstOrDefault
                UserConversion.CopyByName(collectionAdvancedUser, newUserInfoItemXml)
            Catch ex As Exception

            End Try

            Try
                Dim collectionLocationUser = New List(Of fLocationSets)(From Item In _Database.fLocationSets Where Item.Id = user.Location_IdPrivate Select Item)
                ' Indexing an empty result throws, and the catch then skips the location for that
                ' user.
                UserConversion.CopyLocation(collectionLocationUser(0), newUserInfoItemXml)
            Catch ex As Exception
            End Try

            Dim FrequencyItems = New List(Of fFrequencySets)(From Item In _Database.fFrequencySets Where Item.Id_User = user.Id Select Item)
            For Each frequencyItem As fFrequencySets In FrequencyItems
                Dim SimpleItem As SimpleDataViewModel = UserConversion.ConvertFrequencySet(frequencyItem)
                ' Only frequency sets that converted to at least one item are kept.
                If SimpleItem.FrequencyItems.Count > 0 Then
                    newUserInfoItemXml.FrequencyModels.Items.Add(SimpleItem)
                End If
            Next


            ' Users with neither a nickname nor a last name are neither added nor saved.
            If String.IsNullOrEmpty(newUserInfoItemXml.Nickname) = False Or String.IsNullOrEmpty(newUserInfoItemXml.LastName) = False Then
                UserInfoXml.Add(newUserInfoItemXml)

                ' A profile that cannot be written is reported, and the next users are still
                ' converted.
                Try
                    UserInfoXml.Save(newUserInfoItemXml)
                Catch ex As Exception
                    System.Windows.MessageBox.Show("#Error while saving user " & newUserInfoItemXml.Id & ": " & ex.Message)
                End Try
            End If


        Next


        txtXmlItemCount.Text = UserInfoXml.Users.Count.ToString & " users"

        btnStart.IsEnabled = True
    End Sub

End Class
