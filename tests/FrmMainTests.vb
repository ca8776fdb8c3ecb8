''' <summary>
''' Each job through the window, as a user works its controls; the window's messages are pumped
''' while a test waits.
''' </summary>
<Collection("StandIns")>
Public Class FrmMainTests
    Implements IDisposable

    ''' <summary>
    ''' Compared exactly with the window's status label after a passed check, a failed exchange and
    ''' a finished write.
    ''' </summary>
    Const TXT_CHECK_OK As String = "TWE-Lite 接続OK"
    Const TXT_FAILED As String = "通信に失敗しました(TWE-Liteの接続とプログラムモードを確認)"
    Const TXT_WRITTEN As String = "書き込みが完了しました"

    Private ReadOnly standIns As StandIns
    Private ReadOnly form As New frmMain

    Public Sub New(ByVal fixture As StandIns)
        standIns = fixture
        form.Show()
        ' Every test starts only once the window's own check of the preselected port has passed.
        waitFor(Function() form.lblStatus.Text = TXT_CHECK_OK)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' the timer's next tick closes the port of a finished run
        Dim tEnd As DateTime = DateTime.Now.AddMilliseconds(200)
        ' Waiting through waitFor pumps messages, so the window's timer ticks still run on this
        ' thread.
        waitFor(Function() DateTime.Now > tEnd)
        form.Close()
        form.Dispose()
    End Sub

    Private Shared Sub waitFor(ByVal cond As Func(Of Boolean))
        Dim tEnd As DateTime = DateTime.Now.AddSeconds(30)
        ' The window's events and timers run only while DoEvents pumps; after 30 seconds the final
        ' Assert fails the test if cond is still false.
        While Not cond() AndAlso DateTime.Now < tEnd
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
        Assert.True(cond())
    End Sub

    Private Sub choosePort(ByVal strItem As String)
        form.cmbComPort.SelectedItem = strItem
        ' The combo box being enabled again is the test's sign that the choice has been handled.
        waitFor(Function() form.cmbComPort.Enabled)
    End Sub

    Private Sub dropFile(ByVal strPath As String, Optional ByVal target As Control = Nothing)
        Dim data As New DataObject(DataFormats.FileDrop, New String() {strPath})
        ' Invokes the protected OnDragDrop through reflection, so the target's DragDrop handler
        ' runs without a real drag; the default target is btnFileOpen.
        GetType(Control).GetMethod("OnDragDrop", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(
            If(target, form.btnFileOpen), New Object() {New DragEventArgs(data, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)})
    End Sub

    Private Function makeFirmware(ByVal btHeader() As Byte, ByVal iLength As Integer) As String
        Dim btBody(iLength - 1) As Byte
        ' Seeding with the length makes equal lengths give equal bytes, and the file name also
        ' comes from the length.
        Dim rnd As New Random(iLength)
        rnd.NextBytes(btBody)
        Dim strPath As String = IO.Path.Combine(standIns.strDir, "firm" & iLength & ".bin")
        IO.File.WriteAllBytes(strPath, btHeader.Concat(btBody).ToArray())
        Return strPath
    End Function

    <Fact>
    Public Sub Window_opens_with_the_port_list_checks_the_TWELITE_R_port_and_checks_again()
        Assert.Equal("TWE-Lite プログラマ (1.0.0.0)", form.Text)
        Assert.Equal({"-- COMポート --", "COM3 - TWE-Lite-R", "COM4", "COM5", "COMポートの再スキャン"}, form.cmbComPort.Items.Cast(Of String)())
        Assert.Equal(1, form.cmbComPort.SelectedIndex)
        Assert.Equal("TWE-Lite シリアル番号: 8A1B2C3D", form.lblTweSerial.Text)

        form.btnCheckTwe.PerformClick()
        ' The status changes right after the click, before any answer.
        Assert.NotEqual(TXT_CHECK_OK, form.lblStatus.Text)
        waitFor(Function() form.lblStatus.Text = TXT_CHECK_OK)
    End Sub

    <Fact>
    Public Sub Choosing_a_port_shows_its_adapter_and_a_port_without_module_fails()
        form.cbxSafeSerial.Checked = True
        choosePort("COM4")
        Assert.Contains("FTDI Ser#: FT000004", form.TextBox1.Text)
        Assert.Contains("FTDI Desc: FT232R USB UART", form.TextBox1.Text)
        Assert.False(form.btnReset.Visible)
        Assert.False(form.cbxSafeSerial.Checked)
        ' The peer behind COM4 discards everything, so the check gets no answer and fails.
        Assert.Equal(TXT_FAILED, form.lblStatus.Text)
        Assert.Equal(Color.LightPink, form.txtTemp.BackColor)

        choosePort("COM3 - TWE-Lite-R")
        Assert.True(form.btnReset.Visible)
    End Sub

    <Fact>
    Public Sub Reset_drives_the_CBUS_pins_and_fails_when_the_adapter_is_gone()
        Dim stdout As IO.TextWriter = Console.Out
        Dim output As New IO.StringWriter
        Console.SetOut(output)
        Try
            form.btnReset.PerformClick()
        Finally
            Console.SetOut(stdout)
        End Try
        ' Outputs 1100 are CBUS3 and CBUS2; levels 0100 (RESET low, PGM high), then 1100 twice,
        ' then all pins back to inputs: a reset without programming mode.
        Assert.Equal({"FTDI TWE00003 CBUS output=1100 level=0100", "FTDI TWE00003 CBUS output=1100 level=1100",
                      "FTDI TWE00003 CBUS output=1100 level=1100", "FTDI TWE00003 CBUS output=0000 level=0000"},
                     output.ToString().Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries))
        Assert.Equal("", form.lblStatus.Text)

        ' With the link gone the adapter is no longer listed, so opening it fails.
        standIns.stopSocat("COM3")
        Try
            form.btnReset.PerformClick()
            Assert.Equal("！リセット制御用にCOMポートを開けません", form.lblStatus.Text)
            Assert.Equal(Color.LightPink, form.txtTemp.BackColor)
        Finally
            ' Later tests share the same StandIns and need the module behind COM3.
            standIns.startModule()
        End Try
    End Sub

    <Fact>
    Public Sub Dropped_firmware_is_written_and_rewritten_in_safe_mode()
        ' 20000 body bytes take 157 write requests.
        Dim strFirm As String = makeFirmware({4, 3, 0, 8}, 20000)
        Dim strFlash As String = IO.Path.Combine(standIns.strDir, "flash.bin")
        dropFile(strFirm)
        ' a file dropped on the status area while the run goes on is ignored
        dropFile(makeFirmware({4, 3, 0, 9}, 100), form.txtTemp)
        waitFor(Function() form.lblStatus.Text = TXT_WRITTEN)
        Assert.Equal(strFirm, form.btnFileOpen.Text)
        Assert.Equal(100, form.pgrbWrite.Value)
        ' flash.bin holds the flash up to its last programmed byte, which here is the body without
        ' its 4-byte header.
        Assert.Equal(IO.File.ReadAllBytes(strFirm).Skip(4), IO.File.ReadAllBytes(strFlash))

        ' Deleting it shows that the second run wrote the file again.
        IO.File.Delete(strFlash)
        form.cbxSafeSerial.Checked = True
        form.btnProgram.PerformClick()
        waitFor(Function() form.lblStatus.Text = TXT_WRITTEN)
        Assert.Equal(IO.File.ReadAllBytes(strFirm).Skip(4), IO.File.ReadAllBytes(strFlash))
    End Sub

    <Fact>
    Public Sub Firmware_with_another_header_is_refused()
        dropFile(makeFirmware({4, 3, 0, 9}, 100))
        Assert.Equal("TWE-Lite 用のファームウェアちゃいます", form.btnFileOpen.Text)
        Assert.False(form.btnProgram.Visible)
    End Sub

    <Fact>
    Public Sub Module_with_a_blank_MAC_is_no_TWELITE()
        ' The module behind COM5 answers the MAC read with all FF.
        choosePort("COM5")
        Assert.Equal("接続されているのは TWE-Lite ではありません", form.lblStatus.Text)
    End Sub
End Class
