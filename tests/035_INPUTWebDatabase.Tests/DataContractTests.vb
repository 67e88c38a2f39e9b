' Sends a GetSimpleItemSets-shaped reply through a DataContractSerializer into memory and back,
' then checks the scalar fields, the nested frequency rows and the entity key on a related-row
' reference. One item is added twice, so the read-back list is expected to hold a single shared
' instance, which holds only if the data contract keeps object references.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Runtime.Serialization
Imports INPUT___WebDatabase.ServiceReference1

Public Class DataContractTests
    ''' <summary>
    ''' A GetSimpleItemSets reply: items with their frequencies and the keys of their related
    ''' statistic and manufacturer rows survive the service's data contract.
    ''' </summary>
    <Fact>
    Public Sub SimpleItemSets_RoundTripWithReferencesAndChildren()
        Dim key As New EntityKey With {.EntityContainerName = "WebEntities", .EntitySetName = "fStatisticSet",
            .EntityKeyValues = New ObservableCollection(Of EntityKeyMember) From {New EntityKeyMember With {.Key = "Id", .Value = 7}}}
        Dim item As New fSimpleItemSet With {.Id = 3, .Title = "Set", .Description = "d", .IsEnabled = True,
            .fStatisticSetReference = New EntityReferenceOffStatisticSetgP8H5mRr With {.EntityKey = key},
            .fManufacturerSetReference = New EntityReferenceOffManufacturerSetgP8H5mRr,
            .fFrequencySet = New ObservableCollection(Of fFrequencySet) From {New fFrequencySet With {.Frequency = 727.5, .Time = 180}}}
        ' The same instance is added twice, so the round trip can show whether identity survives.
        Dim reply As New ObservableCollection(Of fSimpleItemSet) From {item, item}

        Dim ser As New DataContractSerializer(GetType(ObservableCollection(Of fSimpleItemSet)))
        Dim ms As New MemoryStream
        ser.WriteObject(ms, reply)
        ' Rewind first, otherwise ReadObject starts at the end of the written data and finds
        ' nothing to read.
        ms.Position = 0
        Dim back = CType(ser.ReadObject(ms), ObservableCollection(Of fSimpleItemSet))

        Assert.Equal(2, back.Count)
        Assert.Same(back(0), back(1))
        Assert.Equal("Set", back(0).Title)
        Assert.True(back(0).IsEnabled)
        Assert.Equal(727.5, back(0).fFrequencySet(0).Frequency)
        Assert.Equal(7, back(0).fStatisticSetReference.EntityKey.EntityKeyValues(0).Value)
        Assert.Equal("fStatisticSet", back(0).fStatisticSetReference.EntityKey.EntitySetName)
    End Sub
End Class
