Namespace Editor
''' <summary>
''' Links a public property on a source plugin to one on a target plugin. GuidFrom and GuidTo
''' identify the ends when the plugin objects are not set.
''' </summary>
Public Class PropertyConnection

    ''' <summary>
    ''' The base point of a coonnecion
    ''' </summary>
    Public PaintPluginFrom As clsPaintPlugin

    ''' <summary>
    ''' The property Name of the from plugin which should be sent
    ''' </summary>
    Public PaintPluginFrom_SelectedPublicProperty As String

    ''' <summary>
    ''' The plugin which will receive the value - it will listen and set the value automatically
    ''' </summary>
    Public PaintPluginTo As clsPaintPlugin

    ''' <summary>
    ''' The property Name of the to plugin which should listen
    ''' </summary>
    Public PaintPluginTo_SelectedPublicProperty As String

    ''' <summary>
    ''' The guid of the convergence point of a connection. This property
    ''' is being used if the "PaintPluginFrom" plugin is not loaded. In serialize mode,
    ''' the guid of the connection point will be serialized and the PaintPlugin object set to nothing - 
    ''' vice versa for the counter part
    ''' </summary>
    Public GuidFrom As String

    ''' <summary>
    ''' The guid of the convergence point of a connection. This property
    ''' is being used if the "PaintPluginTo" plugin is not loaded. In serialize mode,
    ''' the guid of the connection point will be serialized and the PaintPlugin object set to nothing - 
    ''' vice versa for the counter part
    ''' </summary>
    Public GuidTo As String
    Public ProcessingInfo As New ProcessingInfo

    ''' <summary>
    ''' This is a shallow copy: the plugin references are shared with the original, not duplicated.
    ''' </summary>
    Public Function Clone() As PropertyConnection
        Dim nC As New PropertyConnection

        nC.PaintPluginFrom = Me.PaintPluginFrom
        nC.PaintPluginTo = Me.PaintPluginTo

        nC.PaintPluginFrom_SelectedPublicProperty = Me.PaintPluginFrom_SelectedPublicProperty
        nC.PaintPluginTo_SelectedPublicProperty = Me.PaintPluginTo_SelectedPublicProperty

        ' The same ProcessingInfo instance is shared, so timings recorded through the clone also
        ' show up on the original and the reverse.
        nC.ProcessingInfo = Me.ProcessingInfo
        nC.GuidFrom = Me.GuidFrom
        nC.GuidTo = Me.GuidTo

        Return nC
    End Function

    Public Overrides Function ToString() As String
        Dim s As New System.Text.StringBuilder

        s.Append("{")
        ' A missing endpoint only drops its title. With both plugins unset the result looks like
        ' "{Frequency > Level}".
        If Me.PaintPluginFrom IsNot Nothing Then
            s.Append(Me.PaintPluginFrom.Title & "/")
        End If

        s.Append(Me.PaintPluginFrom_SelectedPublicProperty & " > ")

        If Me.PaintPluginTo IsNot Nothing Then
            s.Append(Me.PaintPluginTo.Title & "/")
        End If

        s.Append(Me.PaintPluginTo_SelectedPublicProperty & "}")

        Return s.ToString
    End Function
End Class
End Namespace
