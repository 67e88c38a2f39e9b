''' <summary>
''' ucEditor.ClearAllPlugins: the canvas and the running plugins are emptied ("New plugin area").
''' </summary>
Public Class ClearPluginsTests

    <Fact>
    Public Sub ClearAllPlugins_EndsAndStopsEveryPlugin_WhenOneEntryHasNoPlugin()
        Dim Editor As New ucEditor
        Dim Pia = CType(GetType(ucEditor).GetField("_cPiaPlugins", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Editor), clsPiaPlugins)
        ' A plugin that was not found when a project was loaded, then one that runs.
        Dim Running As New JalraBex.clsNumericUpDownSingle With {.Guid = System.Guid.NewGuid.ToString("B"), .Connect = True}
        Pia.LOperatingPluginInfos.Add(New clsPiaPlugins.PluginInfoStructure With {.ClassName = "Missing.Plugin"})
        Pia.LOperatingPluginInfos.Add(New clsPiaPlugins.PluginInfoStructure With {.ClassName = Running.ClassName, .Plugin = Running})

        Dim Clearing As New Threading.Thread(Sub() Editor.ClearAllPlugins())
        Clearing.IsBackground = True
        Clearing.Start()
        Assert.True(Clearing.Join(10000), "ClearAllPlugins did not end")
        Assert.Empty(Pia.LOperatingPluginInfos)
        Assert.False(Running.Connect)
    End Sub

End Class
