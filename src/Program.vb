Module Program

    ''' <summary>
    ''' The start: net48 opens the bridge window, net10.0 runs the cloud command and returns its exit code.
    ''' </summary>
    <STAThread()>
    Public Function Main(ByVal args As String()) As Integer
#If NETFRAMEWORK Then
        Application.EnableVisualStyles()
        Application.Run(New FrmMain())
        Return 0
#Else
        Return CloudSyncCli.Run(Array.AsReadOnly(args))
#End If
    End Function

End Module
