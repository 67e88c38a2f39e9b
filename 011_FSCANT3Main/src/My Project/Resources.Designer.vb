Namespace My.Resources

    ''' <summary>
    ''' The program's resources, embedded as plain files (Resources folder): the start sound.
    ''' </summary>
    Friend Module Resources

        ''' <summary>The intro sound (WAV) played when the plugin manager starts.</summary>
        Friend ReadOnly Property F_SCAN_Intro As System.IO.Stream
            Get
                Return GetType(Resources).Assembly.GetManifestResourceStream("F_SCANT3_Main.Resources.F_SCAN_Intro.wav")
            End Get
        End Property

    End Module

End Namespace
