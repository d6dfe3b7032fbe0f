Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>
''' The bridge window: the net48 program started under Mono as the calling program starts it, with the
''' stand-ins. The caller's window is the file named after the handle, in the folder of WAHELPER_WINDOWS.
''' </summary>
Public Class BridgeTests

    Private ReadOnly windows As String = Directory.CreateTempSubdirectory("wahelper-windows").FullName

    Private Function Start(ParamArray args As String()) As Process
        Dim output As New DirectoryInfo(AppContext.BaseDirectory)
        Dim info As New ProcessStartInfo("mono") With {.UseShellExecute = False}
        info.ArgumentList.Add(Path.Combine(output.Parent.Parent.Parent.Parent.FullName, "src", "bin", output.Parent.Name, "net48", "WaHelper.exe"))
        For Each arg In args
            info.ArgumentList.Add(arg)
        Next
        info.Environment("WAHELPER_WINDOWS") = windows
        info.Environment("WAHELPER_CHATS") = Path.Combine(AppContext.BaseDirectory, "chats.json")
        Return Process.Start(info)
    End Function

    <Fact>
    Public Sub Bridge_SendsEachNewPrivateContactOnceInTheOrderOpened()
        ' chats.json opens, in turn: a contact the model knows, a group, a name alone, a number as the
        ' title, the contact-info panel twice, and a name with "|".
        Dim expected = {"5511912345678|Ana Souza", "5521987654321|Bruno Lima", "5531998765432|Carla Dias",
                        "5541991234567|Diego Alves", "5551988887777|Eva %7C Loja"}
        Dim window = Path.Combine(windows, "4242")
        File.WriteAllText(window, "")
        Using bridge = Start("quadetia", "4242")
            Try
                Dim deadline = DateTime.UtcNow.AddSeconds(120)
                While File.ReadAllLines(window).Length < expected.Length AndAlso DateTime.UtcNow < deadline AndAlso Not bridge.HasExited
                    Thread.Sleep(500)
                End While
                ' The last chat stays open and must not be sent again.
                Thread.Sleep(3000)
                Assert.Equal(expected, File.ReadAllLines(window))
            Finally
                bridge.Kill(True)
            End Try
        End Using
    End Sub

    <Theory>
    <InlineData("quadetia", "0")>
    <InlineData("quadetia")>
    <InlineData("other", "5")>
    <InlineData("quadetia", "6")>
    Public Sub Bridge_EndsAtOnceOnAWrongParameter(ParamArray args As String())
        ' Handle 5 is a window; handle 6 is none.
        Dim window = Path.Combine(windows, "5")
        File.WriteAllText(window, "")
        Using bridge = Start(args)
            Dim ended = bridge.WaitForExit(20000)
            If Not ended Then bridge.Kill(True)
            Assert.True(ended)
        End Using
        Assert.Equal("", File.ReadAllText(window))
    End Sub

End Class
