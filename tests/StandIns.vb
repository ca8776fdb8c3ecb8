''' <summary>
''' The stand-ins of stubs/ in a working directory of their own: a TWE-Lite module behind COM3,
''' no module behind COM4, a module with a blank MAC behind COM5; COM3 is a TWE-Lite-R adapter,
''' COM4 and COM5 plain FTDI adapters.
''' </summary>
Public Class StandIns
    Implements IDisposable

    Public Const MAC As String = "001BC5010A1B2C3D"
    Public ReadOnly strDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "twe-tests-" & Process.GetCurrentProcess().Id)
    Private ReadOnly dictSocat As New Dictionary(Of String, Process)

    Public Sub New()
        IO.Directory.CreateDirectory(strDir)
        IO.Directory.SetCurrentDirectory(strDir)
        Environment.SetEnvironmentVariable("FTDI_DEVICES", "COM3,TWE00003,TWE-Lite-R;COM4,FT000004,FT232R USB UART;COM5,FT000005,FT232R USB UART")
        startModule()
        startSocat("COM4", "SYSTEM:""cat > /dev/null""")
        startSocat("COM5", moduleAddress("FFFFFFFFFFFFFFFF"))
    End Sub

    Private Function moduleAddress(ByVal strMac As String) As String
        Dim strExe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TweLiteModule.exe")
        Return "EXEC:""mono " & strExe & " " & strMac & " flash.bin"""
    End Function

    ''' <summary>(Re)starts the module behind COM3; its flash is saved to flash.bin.</summary>
    Public Sub startModule()
        startSocat("COM3", moduleAddress(MAC))
    End Sub

    Public Sub startSocat(ByVal strPort As String, ByVal strAddress As String)
        Dim psi As New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & strPort & " " & strAddress)
        psi.UseShellExecute = False
        psi.WorkingDirectory = strDir
        dictSocat(strPort) = Process.Start(psi)
        Dim tEnd As DateTime = DateTime.Now.AddSeconds(10)
        While Not IO.File.Exists(IO.Path.Combine(strDir, strPort)) AndAlso DateTime.Now < tEnd
            Threading.Thread.Sleep(20)
        End While
    End Sub

    Public Sub stopSocat(ByVal strPort As String)
        dictSocat(strPort).Kill()
        dictSocat(strPort).WaitForExit()
        ' Mono kills with SIGKILL, so socat leaves its link behind
        IO.File.Delete(IO.Path.Combine(strDir, strPort))
        dictSocat.Remove(strPort)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each strPort As String In dictSocat.Keys.ToList()
            stopSocat(strPort)
        Next
        IO.Directory.Delete(strDir, True)
    End Sub
End Class

<CollectionDefinition("StandIns")>
Public Class StandInsCollection
    Implements ICollectionFixture(Of StandIns)
End Class
