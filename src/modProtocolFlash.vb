''' <summary>
''' Drives the module's serial boot loader one request at a time over a clsComPort. Each public
''' request method builds a frame through sendRequest, which records the expected answer type and a
''' timeout under lockObj before sending. Answers arrive on the port's receive thread in
''' serPort_DataReceived, which buffers bytes until the length byte says the frame is complete,
''' checks it and passes the payload to handleAnswer. A caller must call handleTick repeatedly so
''' that a request with no answer becomes an Err event. Results reach the caller only as Notify and
''' Err events, and a flash write chains itself, each write answer sending the next chunk.
''' </summary>
Public Module modProtocolFlash

    Public Enum E_FLASH_PROTOCOL_MSG
        START
        NEW_STATE
        KICK
        FINISHED
        PROGRESS
        [ERROR]
    End Enum

    ''' <summary>
    ''' The module's serial boot loader: each request is a length byte counting the bytes after
    ''' it, a type byte, the payload and an XOR checksum of all bytes before it; the answer's type
    ''' is the request's plus one and its first payload byte the status (0 = OK).
    ''' </summary>
    Public Class clsProtocol
        ''' <summary>
        ''' Raised on the receive thread for answers and on handleTick's caller for timeouts, so
        ''' handlers that touch a window must marshal; iParam is the percentage for PROGRESS,
        ''' FLASH_TYPE_INTERNAL for the flash ID, otherwise 0.
        ''' </summary>
        Public Event Notify(ByVal sender As Object, ByVal iId As Integer, ByVal iParam As Integer, ByVal strMsg As String)
        Public Event Err(ByVal sender As Object, ByVal iId As Integer, ByVal iParam As Integer, ByVal strMsg As String)

        ''' <summary>
        ''' Counted down by the intervals passed to handleTick, not by the clock.
        ''' </summary>
        Const TIMEOUT_ANSWER As Integer = 1000 ' ms
        Const TIMEOUT_ERASE As Integer = 10000 ' ms
        Const BAUD_DIVISOR_1M As Byte = 1
        Const MAC_ADDRESS As Integer = &H1001580
        Const MAC_LENGTH As Short = 8
        Const FLASH_MANUFACTURER As Byte = &HCC
        Const FLASH_DEVICE As Byte = &HEE
        Const FLASH_TYPE_INTERNAL As Byte = 8
        ''' <summary>
        ''' A full write payload is 4 address bytes plus 128 data bytes, so its length byte is 134
        ''' and fits in one byte.
        ''' </summary>
        Const WRITE_CHUNK As Integer = 128

        Private WithEvents serPort As modComPort.clsComPort
        ''' <summary>
        ''' Guards lstRecv, iAnswerType and iTimeout, which sendRequest, handleTick's caller and the
        ''' receive thread all touch.
        ''' </summary>
        Private lockObj As New Object
        Private lstRecv As New List(Of Byte)
        Private iAnswerType As Integer ' 0: 要求なし
        Private iTimeout As Integer
        Private btFirm() As Byte
        Private iWritePos As Integer

        Public Sub New(ByVal ser As modComPort.clsComPort)
            serPort = ser
        End Sub

        Public Sub changeBaud()
            sendRequest(&H27, New Byte() {BAUD_DIVISOR_1M}, TIMEOUT_ANSWER)
        End Sub

        Public Sub readMac()
            ' Payload is a 4-byte address followed by a 2-byte length, in BitConverter's machine
            ' byte order.
            Dim btPayload(5) As Byte
            BitConverter.GetBytes(MAC_ADDRESS).CopyTo(btPayload, 0)
            BitConverter.GetBytes(MAC_LENGTH).CopyTo(btPayload, 4)
            sendRequest(&H1F, btPayload, TIMEOUT_ANSWER)
        End Sub

        Public Sub identfyFlash()
            sendRequest(&H25, New Byte() {}, TIMEOUT_ANSWER)
        End Sub

        Public Sub selectFlash()
            sendRequest(&H2C, New Byte() {FLASH_TYPE_INTERNAL, 0, 0, 0, 0}, TIMEOUT_ANSWER)
        End Sub

        Public Sub eraseFlash()
            sendRequest(&H7, New Byte() {}, TIMEOUT_ERASE)
        End Sub

        ''' <summary>
        ''' Writes the file's bytes after its 4-byte header to flash from address 0.
        ''' </summary>
        Public Sub writeFlash(ByVal strFileName As String)
            ' A file shorter than 4 bytes leaves btFirm empty.
            btFirm = System.IO.File.ReadAllBytes(strFileName).Skip(4).ToArray()
            iWritePos = 0
            sendChunk()
        End Sub

        Private Sub sendChunk()
            ' The last chunk is shorter: 20000 bytes give 156 full chunks (19968 bytes) and a
            ' final one of 32.
            Dim iLen As Integer = Math.Min(WRITE_CHUNK, btFirm.Length - iWritePos)
            Dim btPayload(3 + iLen) As Byte
            BitConverter.GetBytes(iWritePos).CopyTo(btPayload, 0)
            Array.Copy(btFirm, iWritePos, btPayload, 4, iLen)
            sendRequest(&H9, btPayload, TIMEOUT_ANSWER)
        End Sub

        Private Sub sendRequest(ByVal btType As Byte, ByVal btPayload() As Byte, ByVal iWait As Integer)
            Dim btMsg As New List(Of Byte)
            ' The length byte counts type, payload and checksum; CByte throws OverflowException
            ' for payloads above 253 bytes.
            btMsg.Add(CByte(btPayload.Length + 2))
            btMsg.Add(btType)
            btMsg.AddRange(btPayload)
            ' E.g. an empty type &H25 request is 2, &H25, then 2 Xor &H25 = &H27.
            btMsg.Add(checkSum(btMsg))
            ' The state is set before sending so that an answer arriving at once finds the
            ' expected type; clearing drops leftovers of an earlier answer.
            SyncLock lockObj
                lstRecv.Clear()
                iAnswerType = btType + 1
                iTimeout = iWait
            End SyncLock
            serPort.doSend(btMsg.ToArray())
        End Sub

        Private Shared Function checkSum(ByVal btData As IEnumerable(Of Byte)) As Byte
            Dim btSum As Byte = 0
            For Each bt As Byte In btData
                btSum = btSum Xor bt
            Next
            Return btSum
        End Function

        ''' <summary>
        ''' Counts the pending request's timeout down; when it runs out, the module didn't answer.
        ''' </summary>
        Public Sub handleTick(ByVal iInterval As Integer)
            SyncLock lockObj
                ' With no pending request ticks do nothing; clearing iAnswerType on expiry raises
                ' the error only once and makes a late answer be ignored.
                If iAnswerType = 0 Then Return
                iTimeout -= iInterval
                If iTimeout > 0 Then Return
                iAnswerType = 0
            End SyncLock
            RaiseEvent Err(Me, E_FLASH_PROTOCOL_MSG.ERROR, 0, "no answer (TWE-Lite not in programming mode?)")
        End Sub

        ' 受信スレッドから呼び出される
        Private Sub serPort_DataReceived(ByVal sender As Object, ByVal btData() As Byte) Handles serPort.DataReceived
            Dim btAns() As Byte
            Dim iType As Integer
            SyncLock lockObj
                ' Bytes that arrive while no request is pending are discarded.
                If iAnswerType = 0 Then Return
                lstRecv.AddRange(btData)
                ' The frame is complete at length byte plus one bytes, e.g. {3, &H20, 0, &H23}
                ' needs 4; anything after it stays in lstRecv until the next request clears it.
                If lstRecv.Count < lstRecv(0) + 1 Then Return
                btAns = lstRecv.GetRange(0, lstRecv(0) + 1).ToArray()
                iType = iAnswerType
                iAnswerType = 0
            End SyncLock

            ' The shortest valid frame is length, type, status and checksum, 4 bytes.
            If btAns.Length < 4 OrElse btAns(1) <> iType OrElse checkSum(btAns.Take(btAns.Length - 1)) <> btAns.Last Then
                RaiseEvent Err(Me, E_FLASH_PROTOCOL_MSG.ERROR, iType, "bad answer")
            ElseIf btAns(2) <> 0 Then
                RaiseEvent Err(Me, E_FLASH_PROTOCOL_MSG.ERROR, btAns(2), "status error")
            Else
                handleAnswer(iType, btAns.Skip(3).Take(btAns.Length - 4).ToArray())
            End If
        End Sub

        Private Sub handleAnswer(ByVal iType As Integer, ByVal btData() As Byte)
            Select Case iType
                Case &H20
                    ' MAC アドレス: 空 (全 FF) なら TWE-Lite ではない
                    If btData.Length <> MAC_LENGTH Then
                        RaiseEvent Err(Me, E_FLASH_PROTOCOL_MSG.ERROR, iType, "bad answer")
                    ElseIf btData.All(Function(bt) bt = &HFF) Then
                        RaiseEvent Notify(Me, E_FLASH_PROTOCOL_MSG.FINISHED, 0, "TWE#-")
                    Else
                        ' Bytes 4 to 7 give the serial with the top bit set: MAC 001BC5010A1B2C3D
                        ' yields &H80000000 Or &HA1B2C3D = 8A1B2C3D.
                        Dim iSerial As Long = &H80000000L Or (CLng(btData(4) And &HF) << 24) Or (CLng(btData(5)) << 16) Or (CLng(btData(6)) << 8) Or btData(7)
                        RaiseEvent Notify(Me, E_FLASH_PROTOCOL_MSG.FINISHED, 0, "TWE#" & iSerial.ToString("X8"))
                    End If
                Case &H26
                    ' The answer must be exactly the two expected ID bytes.
                    If btData.Length = 2 AndAlso btData(0) = FLASH_MANUFACTURER AndAlso btData(1) = FLASH_DEVICE Then
                        RaiseEvent Notify(Me, E_FLASH_PROTOCOL_MSG.FINISHED, FLASH_TYPE_INTERNAL, Nothing)
                    Else
                        RaiseEvent Err(Me, E_FLASH_PROTOCOL_MSG.ERROR, iType, "unknown flash")
                    End If
                Case &HA
                    iWritePos += WRITE_CHUNK
                    If iWritePos < btFirm.Length Then
                        ' The next chunk goes out before PROGRESS is raised; the percentage is
                        ' truncated, e.g. 128 * 100 \ 20000 = 0 after the first chunk.
                        sendChunk()
                        RaiseEvent Notify(Me, E_FLASH_PROTOCOL_MSG.PROGRESS, iWritePos * 100 \ btFirm.Length, Nothing)
                    Else
                        RaiseEvent Notify(Me, E_FLASH_PROTOCOL_MSG.PROGRESS, 100, Nothing)
                        RaiseEvent Notify(Me, E_FLASH_PROTOCOL_MSG.FINISHED, 0, Nothing)
                    End If
                Case Else
                    ' Answers to baud change, flash select and erase carry nothing to check.
                    RaiseEvent Notify(Me, E_FLASH_PROTOCOL_MSG.FINISHED, 0, Nothing)
            End Select
        End Sub
    End Class

End Module
