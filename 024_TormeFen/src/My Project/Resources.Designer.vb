' My.Resources of the part: the one resource its code reads (the click sound of the webcam
' photo), embedded from Resources/Click.wav.
Namespace My.Resources

    Friend Module Resources

        ''' <summary>The click sound played when a webcam photo is taken.</summary>
        Friend ReadOnly Property Click As System.IO.UnmanagedMemoryStream
            Get
                Return CType(GetType(Resources).Assembly.GetManifestResourceStream("TormeFen.Click.wav"), System.IO.UnmanagedMemoryStream)
            End Get
        End Property

    End Module

End Namespace
