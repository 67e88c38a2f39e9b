Imports System.Management

''' <summary>
''' Physical cores come from WMI, logical processors from the runtime.
''' </summary>
Public Class CpuInformation

    Public Function GetHardwareCpus() As Integer

        ' create our dictionary
        Dim processors As New Dictionary(Of String, Object)
        ' Stays 0 if WMI returns no processor or no NumberOfCores property.
        Dim hardCores As Integer = 0

        ' select all the processors in our current machine
        ' store all the required information (one or more processors)

        ' create a query searcher with the required query,
        ' query selects all for each processor
        Using q As Management.ManagementObjectSearcher = New Management.ManagementObjectSearcher("Select * from Win32_Processor")

        '' loop through all the processors
        Using results As ManagementObjectCollection = q.Get
        For Each mo As ManagementObject In results
            ' get the collection of all the property names
            ' in one Processor information
            Dim props As PropertyDataCollection = mo.Properties

            ' loop through the property names
            For Each prop As PropertyData In props

                If prop.Name = "NumberOfCores" Then
                    hardCores += Integer.Parse(prop.Value.ToString)
                End If


            Next

        Next
        End Using
        End Using
        Console.WriteLine("Number Of Cores: {0}", hardCores)
        Return hardCores

    End Function
    Public Function GetAllVirtualCpus() As Integer
        'Virtual Cpu's
        Return Environment.ProcessorCount
    End Function
End Class
