' Stand-in for FTDI's D2XX .NET wrapper (FTD2XX_NET.dll), with only the members that modComPort
' calls. The adapters plugged in are those of the environment variable FTDI_DEVICES
' ("COMn,serial,description" separated by ";"), each only while its port path COMn exists in the
' working directory. Each CBUS write is printed on standard output.
Public Class FTDI
    Public Enum FT_STATUS
        FT_OK = 0
        FT_DEVICE_NOT_FOUND = 2
    End Enum

    Public Class FT_BIT_MODES
        Public Const FT_BIT_MODE_CBUS_BITBANG As Byte = &H20
    End Class

    Public Class FT_DEVICE_INFO_NODE
        Public SerialNumber As String
        Public Description As String
    End Class

    ' port, serial number and description of the opened adapter
    Private strOpened() As String

    Private Shared Function pluggedDevices() As List(Of String())
        Dim lst As New List(Of String())
        For Each strDevice As String In (Environment.GetEnvironmentVariable("FTDI_DEVICES") & "").Split(";"c)
            Dim strFields() As String = strDevice.Split(","c)
            If strFields.Length = 3 AndAlso IO.File.Exists(strFields(0)) Then
                lst.Add(strFields)
            End If
        Next
        Return lst
    End Function

    Public Function GetNumberOfDevices(ByRef iDevCount As UInteger) As FT_STATUS
        iDevCount = pluggedDevices().Count
        Return FT_STATUS.FT_OK
    End Function

    Public Function GetDeviceList(ByVal devList() As FT_DEVICE_INFO_NODE) As FT_STATUS
        Dim lst As List(Of String()) = pluggedDevices()
        For i As Integer = 0 To Math.Min(lst.Count, devList.Length) - 1
            devList(i) = New FT_DEVICE_INFO_NODE With {.SerialNumber = lst(i)(1), .Description = lst(i)(2)}
        Next
        Return FT_STATUS.FT_OK
    End Function

    Public Function OpenBySerialNumber(ByVal strSerial As String) As FT_STATUS
        strOpened = pluggedDevices().Find(Function(d) d(1) = strSerial)
        Return If(strOpened Is Nothing, FT_STATUS.FT_DEVICE_NOT_FOUND, FT_STATUS.FT_OK)
    End Function

    Public Function GetCOMPort(ByRef strComPort As String) As FT_STATUS
        strComPort = strOpened(0)
        Return FT_STATUS.FT_OK
    End Function

    Public Function SetBitMode(ByVal btMask As Byte, ByVal btBitMode As Byte) As FT_STATUS
        ' upper nibble: CBUS3..0 directions (1 = output), lower nibble: their levels
        Console.WriteLine("FTDI {0} CBUS output={1} level={2}", strOpened(1),
                          Convert.ToString(btMask >> 4, 2).PadLeft(4, "0"c),
                          Convert.ToString(btMask And &HF, 2).PadLeft(4, "0"c))
        Return FT_STATUS.FT_OK
    End Function

    Public Function Close() As FT_STATUS
        strOpened = Nothing
        Return FT_STATUS.FT_OK
    End Function
End Class
