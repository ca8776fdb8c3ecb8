''' <summary>
''' Checks that getComNumList keeps only COMn names and sorts numerically, so COM10 follows COM9.
''' </summary>
Public Class ComPortTests
    <Fact>
    Public Sub Port_numbers_are_ascending_and_only_of_COM_names()
        Dim lst As New Hashtable From {{"COM10", Nothing}, {"/dev/ttyS0", Nothing}, {"COM3", Nothing}, {"COM9", Nothing}}
        Assert.Equal({3, 9, 10}, New modComPort.clsComPort().getComNumList(lst))
    End Sub
End Class
