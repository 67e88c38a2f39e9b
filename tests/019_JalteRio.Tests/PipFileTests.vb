''' <summary>
''' The model file (.pip) written and read by clsFileIo, and the order SortConnections gives the
''' connections.
''' </summary>
Public Class PipFileTests

    ''' <summary>
    ''' Places a node as the editor does: PublicProperties holds every public property name of the
    ''' plugin with its current value, which gives Save the values to write.
    ''' </summary>
    Private Shared Function NewNode(ByVal Plugin As IBase) As clsPaintPlugin
        ' As the editor places a node: every public property of the plugin is listed.
        Dim Node As New clsPaintPlugin(Plugin, Point.Empty)
        Node.PublicProperties = New Dictionary(Of String, Object)
        For Each Pi As Reflection.PropertyInfo In Plugin.GetType.GetProperties
            Node.PublicProperties.Add(Pi.Name, Pi.GetValue(Plugin, Nothing))
        Next
        Return Node
    End Function

    ''' <summary>
    ''' Registers the plugin as operating with a new braced Guid, which Save and Load use to match
    ''' the plugin with its values.
    ''' </summary>
    Private Shared Function NewNumber(ByVal Pia As clsPiaPlugins, ByVal Value As Single) As JalraBex.clsNumericUpDownSingle
        Dim P As New JalraBex.clsNumericUpDownSingle
        P.Guid = System.Guid.NewGuid.ToString("B")
        P.Value = Value
        Pia.LOperatingPluginInfos.Add(New clsPiaPlugins.PluginInfoStructure With {.Plugin = P, .ClassName = P.ClassName})
        Return P
    End Function

    <Fact>
    Public Sub SaveThenLoad_GivesEveryNodeItsOwnValuesAndRebuildsConnections()
        Dim Pia As New clsPiaPlugins
        ' A node whose plugin is missing (no public properties) stands before the two others.
        Dim Missing As New clsPaintPlugin(Nothing, Point.Empty)
        ' This node has no plugin and only a Guid; it sits at index 0 and shifts the others, yet
        ' the values must still reach A and B.
        Missing.RecommendedGuid = System.Guid.NewGuid.ToString("B")
        Dim A As JalraBex.clsNumericUpDownSingle = NewNumber(Pia, 5)
        Dim B As JalraBex.clsNumericUpDownSingle = NewNumber(Pia, 9)
        Dim Nodes As New List(Of clsPaintPlugin) From {Missing, NewNode(A), NewNode(B)}
        Dim Conn As New PropertyConnection With {.PaintPluginFrom = Nodes(1), .PaintPluginFrom_SelectedPublicProperty = "Value",
                                                 .PaintPluginTo = Nodes(2), .PaintPluginTo_SelectedPublicProperty = "Value"}

        Dim fi As New IO.FileInfo(IO.Path.Combine(IO.Path.GetTempPath, "PipFileTests_" & System.Guid.NewGuid.ToString("N") & ".pip"))
        Try
            Dim Io As New clsFileIo
            Io.Save(fi, Nodes, New List(Of PropertyConnection) From {Conn}, Pia, False)
            ' The values were saved as 5 and 9 and are now changed to 1 and 2, so only the load
            ' can bring 5 and 9 back.
            A.Value = 1
            B.Value = 2

            Dim Loaded As New List(Of PropertyConnection)
            Dim LoadIo As New clsFileIo
            ' The loader asks for nodes through SendMessage. This handler answers by the Guid in
            ' Param2, as the editor does for "GetPaintPluginByGuid", and gives Nothing when no
            ' node matches.
            AddHandler LoadIo.SendMessage, Sub(sender As Object, Command As String, Param1 As Object, Param2 As Object, ByRef Result As Object)
                                               ' As the editor answers "GetPaintPluginByGuid".
                                               Result = Nodes.Find(Function(n) n.RecommendedGuid = CStr(Param2))
                                           End Sub
            Dim MainConnector As IBase = New clsDspTemplate
            ' Load gets the same Nodes list that was saved and must fill Loaded with rebuilt
            ' connections.
            LoadIo.Load(fi, Nodes, Loaded, Pia, MainConnector, True)

            Assert.Equal(5.0F, A.Value)
            Assert.Equal(9.0F, B.Value)
            Assert.Equal(1, Loaded.Count)
            ' Assert.Same requires that the rebuilt connection points at the very node objects in
            ' Nodes, not at copies of them.
            Assert.Same(Nodes(1), Loaded(0).PaintPluginFrom)
            Assert.Same(Nodes(2), Loaded(0).PaintPluginTo)
            Assert.Equal("Value", Loaded(0).PaintPluginTo_SelectedPublicProperty)
        Finally
            If fi.Exists Then fi.Delete()
        End Try
    End Sub

    ''' <summary>
    ''' Builds a connection from From's property FromProp to To's property ToProp.
    ''' </summary>
    Private Shared Function Link(ByVal From As clsPaintPlugin, ByVal FromProp As String, ByVal [To] As clsPaintPlugin, ByVal ToProp As String) As PropertyConnection
        Return New PropertyConnection With {.PaintPluginFrom = From, .PaintPluginFrom_SelectedPublicProperty = FromProp,
                                            .PaintPluginTo = [To], .PaintPluginTo_SelectedPublicProperty = ToProp}
    End Function

    <Fact>
    Public Sub SortConnections_PutsFeedsBeforeUsersAndConnectBeforeRun()
        Dim M As New clsPaintPlugin(New clsDspTemplate With {.ClassName = "M"}, Point.Empty)
        Dim A As New clsPaintPlugin(New clsDspTemplate With {.ClassName = "A"}, Point.Empty)
        Dim B As New clsPaintPlugin(New clsDspTemplate With {.ClassName = "B"}, Point.Empty)
        Dim MRunA As PropertyConnection = Link(M, "Connect", A, "Run")
        Dim MConnectA As PropertyConnection = Link(M, "Connect", A, "Connect")
        Dim AValueB As PropertyConnection = Link(A, "Value", B, "Value")
        ' B's Title feeds A's Value while A's Value feeds B, so A is both fed and feeding.
        Dim BTitleA As PropertyConnection = Link(B, "Title", A, "Value")
        Dim L As New List(Of PropertyConnection) From {MRunA, MConnectA, AValueB, BTitleA}

        clsFileIo.SortConnections(L)

        ' MConnectA must move before MRunA, although the list gave Run first, and AValueB must
        ' come after every connection into A. BTitleA leads the list.
        Assert.Equal(New PropertyConnection() {BTitleA, MConnectA, MRunA, AValueB}, L.ToArray)
    End Sub

End Class
