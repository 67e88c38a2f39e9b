''' <summary>
''' Plugins in the plugin folder that use another plugin's assembly from that folder (clsPiaPlugins).
''' </summary>
Public Class PluginFolderTests

    <Fact>
    Public Sub LoadPlugin_ResolvesAnotherPluginsAssemblyFromThePluginFolder()
        InTempFolder(
            Sub(Dir As IO.DirectoryInfo)
                ' Two plugin assemblies: "TestA - Plugin" hands out an object of "TestB - Library".
                Dim BPath As String = Compile(Dir, "TestB - Library", "public class B { }")
                Dim APath As String = Compile(Dir, "TestA - Plugin", "public class A { public object Make() { return new B(); } }", BPath)
                Dim Pia As New clsPiaPlugins
                Pia.PluginDirectory = Dir

                Dim A As Object = Pia.LoadPlugin(APath, "A")
                ' A uses B before anything has loaded B; B is then the one LoadPlugin gives.
                Dim Made As Object = A.Make()
                Assert.Same(Pia.LoadPlugin(BPath, "B").GetType, Made.GetType)
            End Sub)
    End Sub

    <Fact>
    Public Sub RefreshPluginInfosFromDirectory_KeepsTheMessagesOfTheOperatingPlugins()
        InTempFolder(
            Sub(Dir As IO.DirectoryInfo)
                Dim Pia As New clsPiaPlugins
                Pia.PluginDirectory = Dir
                Dim Template As New JalraBex.clsNumericUpDownSingle
                Pia.AddNewOperatingPlugin(New clsPiaPlugins.PluginInfoStructure With {.ClassName = Template.ClassName, .Plugin = Template}, "", 1)
                Dim Running = CType(Pia.LOperatingPluginInfos(0).Plugin, JalraBex.clsNumericUpDownSingle)
                Dim Received As String = Nothing
                AddHandler Pia.ReceivingMessage, Sub(sender As Object, Command As String, Param1 As Object, Param2 As Object, ByRef Result As Object) Received = Command

                ' The plugin list is read again while the plugin runs; its messages must still come.
                Pia.RefreshPluginInfosFromDirectory()
                Running.OnSendMessage(Running, "Ping", Nothing, Nothing, Nothing)
                Assert.Equal("Ping", Received)
            End Sub)
    End Sub

    ''' <summary>Runs Test in a new folder under the temp path and deletes the folder afterwards.</summary>
    Private Shared Sub InTempFolder(ByVal Test As Action(Of IO.DirectoryInfo))
        Dim Dir As New IO.DirectoryInfo(IO.Path.Combine(IO.Path.GetTempPath, "PluginFolderTests_" & System.Guid.NewGuid.ToString("N")))
        Dir.Create()
        Try
            Test(Dir)
        Finally
            Try
                Dir.Delete(True)
            Catch
            End Try
        End Try
    End Sub

    Private Shared Function Compile(ByVal Dir As IO.DirectoryInfo, ByVal Name As String, ByVal Source As String, ByVal ParamArray References() As String) As String
        Dim Options As New CodeDom.Compiler.CompilerParameters(References, IO.Path.Combine(Dir.FullName, Name & ".dll"))
        Dim Result = New Microsoft.CSharp.CSharpCodeProvider().CompileAssemblyFromSource(Options, Source)
        Assert.False(Result.Errors.HasErrors)
        Return Options.OutputAssembly
    End Function

End Class
