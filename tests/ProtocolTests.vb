''' <summary>
''' The boot-loader protocol's error paths, against a peer at the far end of a pty pair that
''' answers each request with the bytes a test gives.
''' </summary>
<Collection("StandIns")>
Public Class ProtocolTests
    Implements IDisposable

    Private ReadOnly standIns As StandIns
    Private ReadOnly serHost As New modComPort.clsComPort
    ''' <summary>
    ''' The far end of the pty pair; its receive handler plays the module.
    ''' </summary>
    Private WithEvents serPeer As New modComPort.clsComPort
    Private WithEvents prtcl As modProtocolFlash.clsProtocol
    ''' <summary>
    ''' While Nothing, the peer stays silent.
    ''' </summary>
    Private btAnswer() As Byte
    ''' <summary>
    ''' Err is raised on the receive thread, so errors cross to the test thread through a blocking
    ''' collection.
    ''' </summary>
    Private ReadOnly lstErr As New Concurrent.BlockingCollection(Of String)

    Public Sub New(ByVal fixture As StandIns)
        standIns = fixture
        standIns.startSocat("COM6", "pty,raw,echo=0,link=COM6peer")
        serHost.doConnet(New modComPort.clsComEntry With {.strName = "COM6", .iBaud = 38400})
        serPeer.doConnet(New modComPort.clsComEntry With {.strName = "COM6peer", .iBaud = 38400})
        prtcl = New modProtocolFlash.clsProtocol(serHost)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        serHost.doDisConnect()
        serPeer.doDisConnect()
        standIns.stopSocat("COM6")
    End Sub

    Private Sub serPeer_DataReceived(ByVal sender As Object, ByVal btData() As Byte) Handles serPeer.DataReceived
        ' Replies once for each block of bytes the peer reads.
        If Not IsNothing(btAnswer) Then serPeer.doSend(btAnswer)
    End Sub

    Private Sub prtcl_Err(ByVal sender As Object, iId As Integer, iParam As Integer, strMsg As String) Handles prtcl.Err
        lstErr.Add(strMsg)
    End Sub

    Private Function nextErr() As String
        Dim strMsg As String = Nothing
        ' Returns Nothing after 5 seconds without an error, which fails the caller's assertion.
        lstErr.TryTake(strMsg, 5000)
        Return strMsg
    End Function

    <Fact>
    Public Sub Timeout_is_an_error_only_while_a_request_is_pending()
        ' No request is pending, so this tick is ignored.
        prtcl.handleTick(100000)
        prtcl.readMac()
        ' TIMEOUT_ANSWER is 1000: 500 leaves 500, and the next 500 reaches 0 and raises the error.
        prtcl.handleTick(500)
        Assert.Equal(0, lstErr.Count)
        prtcl.handleTick(500)
        Assert.StartsWith("no answer", nextErr())
        ' The expired request is cleared, so further ticks stay silent.
        prtcl.handleTick(100000)
        Assert.Equal(0, lstErr.Count)
    End Sub

    <Fact>
    Public Sub Bad_status_or_checksum_is_an_error()
        ' A well-formed frame with status 1.
        btAnswer = {3, &H20, 1, 3 Xor &H20 Xor 1}
        prtcl.readMac()
        Assert.Equal("status error", nextErr())

        ' The checksum byte is 0 instead of 3 Xor &H28, and &H28 is the type changeBaud expects.
        btAnswer = {3, &H28, 0, 0}
        prtcl.changeBaud()
        Assert.Equal("bad answer", nextErr())
    End Sub

    <Fact>
    Public Sub Unknown_flash_is_an_error()
        ' Flash ID &H12 &H34 does not match the expected pair.
        btAnswer = {5, &H26, 0, &H12, &H34, 5 Xor &H26 Xor &H12 Xor &H34}
        prtcl.identfyFlash()
        Assert.Equal("unknown flash", nextErr())
    End Sub
End Class
