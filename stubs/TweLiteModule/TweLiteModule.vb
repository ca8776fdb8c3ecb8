' Stand-in for a TWE-Lite module in programming mode: plays its serial boot loader on standard
' input and output, as the far end of a pty that socat makes:
'   socat pty,raw,echo=0,link=COM3 EXEC:"mono TweLiteModule.exe MAC FLASHFILE"
' MAC is 16 hex digits (FFFFFFFFFFFFFFFF: a blank one). The 160 KiB internal flash is changed by
' erase and program requests, and saved up to its last programmed byte to FLASHFILE after each
' program request. A request with a bad checksum gets no answer.
Module TweLiteModule
    Const FLASH_SIZE As Integer = 160 * 1024
    Const MAC_ADDRESS As Integer = &H1001580

    Sub Main(ByVal args() As String)
        Dim btMac() As Byte = Enumerable.Range(0, 8).Select(Function(i) Convert.ToByte(args(0).Substring(i * 2, 2), 16)).ToArray()
        Dim strFlashFile As String = args(1)
        Dim btFlash(FLASH_SIZE - 1) As Byte
        Dim iFlashEnd As Integer = 0
        Dim stdIn As IO.Stream = Console.OpenStandardInput()
        Dim stdOut As IO.Stream = Console.OpenStandardOutput()

        Do
            Dim iLen As Integer = stdIn.ReadByte()
            If iLen < 0 Then Exit Do
            Dim btMsg(iLen) As Byte
            btMsg(0) = iLen
            Dim iRead As Integer = 1
            While iRead <= iLen
                Dim n As Integer = stdIn.Read(btMsg, iRead, iLen + 1 - iRead)
                If n <= 0 Then Exit Do
                iRead += n
            End While
            If iLen < 2 OrElse btMsg.Take(iLen).Aggregate(Function(a, b) a Xor b) <> btMsg(iLen) Then Continue Do

            Dim btType As Byte = btMsg(1)
            Dim btPayload() As Byte = btMsg.Skip(2).Take(iLen - 2).ToArray()
            Dim lstAns As New List(Of Byte) From {0}
            Select Case btType
                Case &H27, &H2C ' change baud rate, select flash
                Case &H1F ' RAM read: address, length
                    If BitConverter.ToInt32(btPayload, 0) = MAC_ADDRESS Then
                        lstAns.AddRange(btMac.Take(BitConverter.ToInt16(btPayload, 4)))
                    Else
                        lstAns(0) = &HFF
                    End If
                Case &H25 ' flash ID of the internal flash
                    lstAns.AddRange({&HCC, &HEE})
                Case &H7 ' erase
                    btFlash = Enumerable.Repeat(CByte(&HFF), FLASH_SIZE).ToArray()
                    iFlashEnd = 0
                Case &H9 ' program: address, data
                    Dim iAddr As Integer = BitConverter.ToInt32(btPayload, 0)
                    If iAddr + btPayload.Length - 4 > FLASH_SIZE Then
                        lstAns(0) = &HFF
                    Else
                        Array.Copy(btPayload, 4, btFlash, iAddr, btPayload.Length - 4)
                        iFlashEnd = Math.Max(iFlashEnd, iAddr + btPayload.Length - 4)
                        IO.File.WriteAllBytes(strFlashFile, btFlash.Take(iFlashEnd).ToArray())
                    End If
                Case Else
                    Continue Do
            End Select

            lstAns.Insert(0, btType + 1)
            lstAns.Insert(0, lstAns.Count + 1)
            lstAns.Add(lstAns.Aggregate(Function(a, b) a Xor b))
            stdOut.Write(lstAns.ToArray(), 0, lstAns.Count)
            stdOut.Flush()
        Loop
    End Sub
End Module
