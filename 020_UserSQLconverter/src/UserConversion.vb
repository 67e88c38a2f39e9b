''' <summary>
''' The mapping rules of MainWindow.Start, apart from the window: which users are converted and how
''' their database rows fill a profile. Only ConvertFrequencySet needs WPF (SimpleDataViewModel).
''' </summary>
Public Module UserConversion

    ''' <summary>
    ''' Users that are both active and admin-active; Nothing in either flag counts as not set.
    ''' </summary>
    Public Function UsersToConvert(users As IQueryable(Of fUserSets)) As IQueryable(Of fUserSets)
        Return From fUser In users Where fUser.Active = True And fUser.ActiveAdmin = True Select fUser
    End Function

    ''' <summary>
    ''' Copies values by matching property name; a property missing on the target or of another type
    ''' is skipped by the inner catch. A Nothing source throws, so the caller's catch skips the step.
    ''' </summary>
    Public Sub CopyByName(source As Object, target As Object)
        For Each prop In source.GetType.GetProperties
            Try
                Dim value = prop.GetValue(source, Nothing)
                Dim newProp = target.GetType.GetProperty(prop.Name)
                newProp.SetValue(target, value, Nothing)
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Copies by name, then the two columns whose names differ from the profile's (GeoLatitue,
    ''' AddressAppend1).
    ''' </summary>
    Public Sub CopyLocation(location As fLocationSets, item As UserInfo2014ViewModelItem)
        CopyByName(location, item)
        item.GeoLatitude = location.GeoLatitue.GetValueOrDefault
        item.AddressPpend1 = location.AddressAppend1
    End Sub

    ''' <summary>
    ''' The frequencies of one stored set; WasASolratix tells whether the import found SOLRATIX values.
    ''' </summary>
    Public Function ImportFrequencies(row As fFrequencySets, ByRef WasASolratix As Boolean) As Collections.ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        Return FrequencyInterfaceLibrary.Helper.ExportImportToString.ImportFromString(row.SettingsString, WasASolratix)
    End Function

    ''' <summary>
    ''' One stored set as a profile set: its frequencies, the same-named columns, Comment as Title,
    ''' Date as DateCreated (kept when NULL) and the tag "SOLRATIX" when the import marks a SOLRATIX set.
    ''' </summary>
    Public Function ConvertFrequencySet(row As fFrequencySets) As SimpleDataViewModel
        Dim item As New SimpleDataViewModel
        Dim WasASolratix As Boolean
        item.FrequencyItems = ImportFrequencies(row, WasASolratix)
        CopyByName(row, item)
        item.Title = row.Comment
        item.DateCreated = row.Date.GetValueOrDefault(item.DateCreated)
        If WasASolratix Then item.AddTag("SOLRATIX")
        Return item
    End Function

End Module
