Public Module modComPort

    ''' <summary>
    ''' One serial port. The FTDI fields stay Nothing unless the port belongs to an FTDI adapter.
    ''' </summary>
    Public Class clsComEntry
        Public strName As String
        Public iBaud As Integer
        Public strFtdiSerial As String
        Public strFtdiDesc As String
        ' the adapter drives the module's PGM and RESET lines from its CBUS pins
        Public bIsFtdiCtl As Boolean
    End Class

    Public Class clsComPort
        ' 受信データ (受信スレッドから呼び出される)
        Public Event DataReceived(ByVal sender As Object, ByVal btData() As Byte)

        Const CBUS_RESET As Byte = &H8 ' CBUS3
        Const CBUS_PGM As Byte = &H4 ' CBUS2
        Const RESET_WAIT As Integer = 50 ' ms

        Private serPort As System.IO.Ports.SerialPort

        Public Function listAllComPorts() As Hashtable
            Dim lst As New Hashtable
            For Each strName As String In System.IO.Ports.SerialPort.GetPortNames()
                lst.Item(strName) = New clsComEntry With {.strName = strName}
            Next

            ' FTDI のアダプタを追加する
            Dim ftdi As New FTD2XX_NET.FTDI
            Dim iNum As UInteger
            ftdi.GetNumberOfDevices(iNum)
            Dim devList(CInt(iNum) - 1) As FTD2XX_NET.FTDI.FT_DEVICE_INFO_NODE
            ftdi.GetDeviceList(devList)
            For Each dev As FTD2XX_NET.FTDI.FT_DEVICE_INFO_NODE In devList
                Dim strCom As String = Nothing
                If ftdi.OpenBySerialNumber(dev.SerialNumber) = FTD2XX_NET.FTDI.FT_STATUS.FT_OK Then
                    ftdi.GetCOMPort(strCom)
                    ftdi.Close()
                End If
                If Not IsNothing(strCom) Then
                    lst.Item(strCom) = New clsComEntry With {.strName = strCom, .strFtdiSerial = dev.SerialNumber,
                        .strFtdiDesc = dev.Description, .bIsFtdiCtl = dev.Description.Contains("TWE")}
                End If
            Next
            Return lst
        End Function

        ''' <summary>
        ''' The numbers of the keys "COMn", ascending; other names are left out.
        ''' </summary>
        Public Function getComNumList(ByVal lst As Hashtable) As List(Of Integer)
            Dim lstNum As New List(Of Integer)
            Dim iNum As Integer
            For Each strName As String In lst.Keys
                If strName.StartsWith("COM") AndAlso Integer.TryParse(strName.Substring(3), iNum) Then
                    lstNum.Add(iNum)
                End If
            Next
            lstNum.Sort()
            Return lstNum
        End Function

        Public Sub doConnet(ByVal serEnt As clsComEntry)
            serPort = New System.IO.Ports.SerialPort(serEnt.strName, serEnt.iBaud, System.IO.Ports.Parity.None, 8, System.IO.Ports.StopBits.One)
            serPort.ReadTimeout = 50
            serPort.Open()

            ' Mono は DataReceived を発生させないので、受信スレッドで読む
            Dim thRead As New System.Threading.Thread(AddressOf readLoop)
            thRead.IsBackground = True
            thRead.Start(serPort)
        End Sub

        ''' <summary>
        ''' Reads until its own port is closed; closing never waits for it, as it may be waiting
        ''' for the window.
        ''' </summary>
        Private Sub readLoop(ByVal objPort As Object)
            Dim port As System.IO.Ports.SerialPort = objPort
            Dim btBuf(1023) As Byte
            Try
                Do While port.IsOpen
                    Try
                        Dim iLen As Integer = port.Read(btBuf, 0, btBuf.Length)
                        RaiseEvent DataReceived(Me, btBuf.Take(iLen).ToArray())
                    Catch e As TimeoutException
                    End Try
                Loop
            Catch e As Exception
                ' 切断された
            End Try
        End Sub

        Public Sub doSend(ByVal btData() As Byte)
            serPort.Write(btData, 0, btData.Length)
        End Sub

        Public Function isOpened() As Boolean
            Return Not IsNothing(serPort) AndAlso serPort.IsOpen
        End Function

        Public Sub doDisConnect()
            If Not IsNothing(serPort) Then
                serPort.Close()
                serPort = Nothing
            End If
        End Sub

        Public Sub doChangeBaudRate(ByVal iBaud As Integer)
            serPort.BaudRate = iBaud
        End Sub

        ''' <summary>
        ''' Resets the module on a TWELITE R adapter: RESET low with PGM low (bProgram: it restarts
        ''' in programming mode) or high, then RESET released, then PGM, then the pins back to
        ''' inputs. False when the adapter can't be opened.
        ''' </summary>
        Public Function resetLiteR(ByVal serEnt As clsComEntry, ByVal bProgram As Boolean) As Boolean
            Dim ftdi As New FTD2XX_NET.FTDI
            If ftdi.OpenBySerialNumber(serEnt.strFtdiSerial) <> FTD2XX_NET.FTDI.FT_STATUS.FT_OK Then
                Return False
            End If

            Dim btOut As Byte = (CBUS_RESET Or CBUS_PGM) << 4
            Dim btPgm As Byte = If(bProgram, 0, CBUS_PGM)
            For Each btLevel As Byte In New Byte() {btPgm, CBUS_RESET Or btPgm, CBUS_RESET Or CBUS_PGM}
                ftdi.SetBitMode(btOut Or btLevel, FTD2XX_NET.FTDI.FT_BIT_MODES.FT_BIT_MODE_CBUS_BITBANG)
                System.Threading.Thread.Sleep(RESET_WAIT)
            Next
            ftdi.SetBitMode(0, FTD2XX_NET.FTDI.FT_BIT_MODES.FT_BIT_MODE_CBUS_BITBANG)
            ftdi.Close()
            Return True
        End Function
    End Class

End Module
