''' <summary>
''' The editor saves a model and loads it back (ucEditor.SaveSettingToFile, LoadSettingFromFile).
''' </summary>
Public Class EditorFileTests

    ''' <summary>
    ''' Builds an editor whose private plugin store already lists the two classes the tests place,
    ''' so AddPlugin finds them by class name without reading a plugin folder; the field is private
    ''' and so is reached by reflection.
    ''' </summary>
    Private Shared Function NewEditor() As ucEditor
        Dim Editor As New ucEditor
        Dim Pia = CType(GetType(ucEditor).GetField("_cPiaPlugins", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Editor), clsPiaPlugins)
        ' The plugins the editor found in its folder: 036's NumericUpDownSingle and the main connector.
        For Each P As IBase In New IBase() {New JalraBex.clsNumericUpDownSingle, New MAIN___Connector.clsMainConnector}
            Pia.LAvailablePluginInfos.Add(P.ClassName, New clsPiaPlugins.PluginInfoStructure With {.ClassName = P.ClassName, .Plugin = P})
        Next
        Return Editor
    End Function

    <Fact>
    Public Sub SaveThenLoad_PutsEachValueOnItsOwnNodeWhenTheCanvasOrderChanges()
        Dim Editor As ucEditor = NewEditor()
        ' Two nodes, then the main connector: the canvas after a load starts with the main connector.
        Editor.AddPlugin("JalraBex.clsNumericUpDownSingle", "", False, 2)
        Editor.AddPlugin("JalraBex.clsNumericUpDownSingle", "", False, 2)
        Dim X = CType(Editor.GetPaintPlugin(0).Plugin, JalraBex.clsNumericUpDownSingle)
        Dim Y = CType(Editor.GetPaintPlugin(1).Plugin, JalraBex.clsNumericUpDownSingle)
        Editor.MainConnect = False
        ' Three operating entries are expected: the two nodes and the main connector.
        Assert.Equal(3, Editor.OperatingPropertyCount)
        X.Value = 3
        Y.Value = 8

        ' A unique temp name per test, deleted in Finally even when an assert fails.
        Dim fi As New IO.FileInfo(IO.Path.Combine(IO.Path.GetTempPath, "EditorFileTests_" & System.Guid.NewGuid.ToString("N") & ".pip"))
        Try
            Editor.SaveSettingToFile(fi, True)
            Editor.LoadSettingFromFile(fi, True)

            ' After the load, index 0 holds the main connector, so the indices no longer lead to X
            ' and Y; the values are therefore looked up by Guid.
            Assert.Equal("MAIN___Connector.clsMainConnector", Editor.GetPaintPlugin(0).PluginClassName)
            ' 3 and 8 must come back on the nodes carrying X's and Y's Guids, which shows that
            ' values follow the Guid and not the canvas position.
            Assert.Equal(3.0F, CType(Editor.GetPaintPlugin(ucEditor.FindFlag.Guid, X.Guid).Plugin, JalraBex.clsNumericUpDownSingle).Value)
            Assert.Equal(8.0F, CType(Editor.GetPaintPlugin(ucEditor.FindFlag.Guid, Y.Guid).Plugin, JalraBex.clsNumericUpDownSingle).Value)
        Finally
            If fi.Exists Then fi.Delete()
        End Try
    End Sub

    <Fact>
    Public Sub MainConnect_StartsAndStopsEveryNode()
        Dim Editor As ucEditor = NewEditor()
        Editor.AddPlugin("JalraBex.clsNumericUpDownSingle", "", False, 2)
        Dim X = CType(Editor.GetPaintPlugin(0).Plugin, JalraBex.clsNumericUpDownSingle)
        Editor.UseForwardProperty = True

        ' With UseForwardProperty on, MainConnect True is expected to set both Connect and Run on
        ' the node, and False to clear both.
        Editor.MainConnect = True
        Assert.True(X.Connect And X.Run)
        Editor.MainConnect = False
        Assert.False(X.Connect Or X.Run)
    End Sub

    <Fact>
    Public Sub CanvasSize_TypedWithoutComma_KeepsTheCurrentSize()
        ' The whole form is built so that its controls can be found by name; Using disposes it at
        ' the end.
        Using Form As New frmEditor
            Dim Combo = CType(Form.Controls.Find("cmbCanvasSize", True)(0), Windows.Forms.ComboBox)
            Dim Editor = CType(Form.Controls.Find("UcEditor1", True)(0), ucEditor)
            Dim Before As Size = Editor.CanvasSize
            ' The user types a size without a comma and presses Enter.
            Combo.Text = "800"
            ' Calls the private KeyUp handler directly with Enter, as a keypress would. "800" has
            ' no comma to split into width and height, so CanvasSize must stay as it was.
            GetType(frmEditor).GetMethod("cmbCanvasSize_KeyUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Form, New Object() {Combo, New Windows.Forms.KeyEventArgs(Windows.Forms.Keys.Enter)})
            Assert.Equal(Before, Editor.CanvasSize)
        End Using
    End Sub

End Class
