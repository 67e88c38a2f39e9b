Namespace My.Resources

    ''' <summary>
    ''' The part's text resources, embedded from the Resources folder (see the .vbproj).
    ''' MsLanguages: "code&lt;TAB&gt;English name" lines; countries: "Title;ISO2;ISO3;Code" lines.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private Function ReadText(ByVal Name As String) As String
            Using Stream = GetType(Resources).Assembly.GetManifestResourceStream(Name)
                Using Reader As New Global.System.IO.StreamReader(Stream, Global.System.Text.Encoding.UTF8)
                    Return Reader.ReadToEnd()
                End Using
            End Using
        End Function

        Friend ReadOnly Property MsLanguages As String
            Get
                Return ReadText("TB_Language_Editor.MsLanguages.txt")
            End Get
        End Property

        Friend ReadOnly Property countries As String
            Get
                Return ReadText("TB_Language_Editor.countries.txt")
            End Get
        End Property
    End Module
End Namespace
