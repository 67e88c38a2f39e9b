Imports System.Runtime.Serialization
Imports FrequencyInterfaceLibrary.Helper

''' <summary>
''' The conversion rules of MainWindow.Start (UserConversion): database rows made here, no database.
''' UserInfo2014ViewModelItem's constructor builds its frequency list (SimpleDataViewModels), whose
''' WPF types do not load under Mono, so the profile is made without running its constructor.
''' </summary>
Public Class UserConversionTests

    Private Shared Function NewProfile() As UserInfo2014ViewModelItem
        Return CType(FormatterServices.GetUninitializedObject(GetType(UserInfo2014ViewModelItem)), UserInfo2014ViewModelItem)
    End Function

    <Fact>
    Public Sub UserAdvancedAndLocationRowsFillOneProfile()
        Dim user As New fUserSets With {.Id = 3, .Nickname = "annie", .FirstName = "Ann", .LastName = "Smith", .Email = "ann@example.org", .Permission = 50, .Active = True, .ActiveAdmin = True, .Location_IdPrivate = 9}
        Dim advanced As New fAdvancedUserSetSet With {.Id = 4, .User_Id = 3, .Website = "example.org", .Skype = "ann.s"}
        Dim location As New fLocationSets With {.Id = 9, .City = "Bratislava", .Zip = "81101", .GeoLatitue = 48.14, .GeoLongitude = 17.1, .AddressAppend1 = "2nd floor", .AddressAppend2 = "door 7"}
        Dim profile = NewProfile()

        UserConversion.CopyByName(user, profile)
        UserConversion.CopyByName(advanced, profile)
        UserConversion.CopyLocation(location, profile)

        Assert.Equal(New Object() {"annie", "Ann", "Smith", "ann@example.org", 50, "example.org", "ann.s", "Bratislava", "81101", 17.1, "door 7"},
                     New Object() {profile.Nickname, profile.FirstName, profile.LastName, profile.Email, profile.Permission, profile.Website, profile.Skype, profile.City, profile.Zip, profile.GeoLongitude, profile.AddressAppend2})
        ' The two columns named otherwise than the profile's properties.
        Assert.Equal(48.14, profile.GeoLatitude)
        Assert.Equal("2nd floor", profile.AddressPpend1)
    End Sub

    ''' <summary>Active and ActiveAdmin: 1 True, 0 False, -1 NULL.</summary>
    <Theory>
    <InlineData(1, 1, True)>
    <InlineData(0, 1, False)>
    <InlineData(-1, 1, False)>
    <InlineData(1, 0, False)>
    <InlineData(1, -1, False)>
    Public Sub OnlyActiveUsersAreConverted(active As Integer, activeAdmin As Integer, converted As Boolean)
        Dim flag = Function(v As Integer) If(v < 0, New Boolean?(), New Boolean?(v = 1))
        Dim rows As New List(Of fUserSets) From {New fUserSets With {.Id = 1, .LastName = "Smith", .Active = flag(active), .ActiveAdmin = flag(activeAdmin)}}

        Dim result = UserConversion.UsersToConvert(rows.AsQueryable).ToList

        Assert.Equal(converted, result.Count = 1)
    End Sub

    <Fact>
    Public Sub FrequencySetWithoutCommentIsImported()
        Dim row As New fFrequencySets With {.Id = 1, .Id_User = 3, .Comment = Nothing,
            .SettingsString = ExportImportToString.CompressString("<INDEX=0;FRE=1000;MV=50;>" & vbCrLf & "<INDEX=1;FRE=2500;>" & vbCrLf)}

        Dim WasASolratix As Boolean
        Dim sets = UserConversion.ImportFrequencies(row, WasASolratix)

        Assert.Equal(New Double() {1000, 2500}, sets.Select(Function(f) f.Frequency).ToArray)
        Assert.Equal(50, sets(0).MeasureValuePercent)
        ' MV values mark a SOLRATIX set; ConvertFrequencySet tags it "SOLRATIX" for 024.
        Assert.True(WasASolratix)
    End Sub

End Class
