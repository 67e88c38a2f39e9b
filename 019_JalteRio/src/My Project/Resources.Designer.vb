Namespace My.Resources

    ''' <summary>
    ''' The part's resources, embedded as plain files (Resources folder): the default exclusion
    ''' list written to plugins\_NotLoadPluginList.txt and the "Properties" picture.
    ''' </summary>
    Friend Module Resources

        Private Function Stream(ByVal Name As String) As IO.Stream
            Return GetType(Resources).Assembly.GetManifestResourceStream("JalteRio.Resources." & Name)
        End Function

        Friend ReadOnly Property NotLoadPluginList As String
            Get
                Using Reader As New IO.StreamReader(Stream("NotLoadPluginList.txt"), System.Text.Encoding.UTF8)
                    Return Reader.ReadToEnd
                End Using
            End Get
        End Property

        Friend ReadOnly Property Properties As System.Drawing.Bitmap
            Get
                Return New System.Drawing.Bitmap(Stream("Properties.png"))
            End Get
        End Property

    End Module

End Namespace
