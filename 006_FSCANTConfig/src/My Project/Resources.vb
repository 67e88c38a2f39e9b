Namespace My.Resources
    ''' <summary>
    ''' The resources of this part, embedded from the Resources folder.
    ''' </summary>
    Friend Module Resources
        ''' <summary>The licence text shown on page 2.</summary>
        Friend ReadOnly Property EULA_F_SCANT3 As String
            Get
                Using r As New IO.StreamReader(GetType(Resources).Assembly.GetManifestResourceStream("EULA_F_SCANT3.txt"))
                    Return r.ReadToEnd
                End Using
            End Get
        End Property
    End Module
End Namespace
