' Main window of a serial flash writer: the user picks a COM port and a firmware image, and a
' timer-driven state machine takes the connected module through baud setup, serial-number read,
' flash identification and selection, erase and write. timerState feeds the machine a NEW_STATE
' message once after each state change and KICK otherwise, while the protocol object's Notify and
' Err events are marshalled onto the UI thread and fed in as further messages. Choosing a port
' runs a check-only pass that stops after flash selection (iStateMachineNumber = 1), while the
' program button, a file drop or an opened file runs the full write (0). Each run ends by throwing
' an exception whose message goes to lblStatus and whose handler returns the machine to NULL,
' where the next timer tick closes the port. The chosen firmware path is kept in btnFileOpen.Text
' and handed to the writer from there.
Imports System.IO

Public Class frmMain

    ''' <summary>
    ''' serObject owns the serial port; prtclObject is built on that same object at load and reports
    ''' back through its Notify and Err events.
    ''' </summary>
    Private WithEvents serObject As modComPort.clsComPort
    Private WithEvents prtclObject As modProtocolFlash.clsProtocol
    ''' <summary>
    ''' Keyed by port name such as "COM5"; rescanSerPorts rebuilds both this table and the numeric
    ''' list that fixes the order the ports appear in the combo box.
    ''' </summary>
    Dim lstComPorts As Hashtable
    Dim lstComPortsSortNum As List(Of Integer)

    Dim delegProtocolInfo As subDelegProtocolInfo

    Const MAX_FIRMWARE_SIZE As Long = 163844 ' これをより大きいファームは受け入れない

    Const TXT_LBL_SERIAL_BASE As String = "TWE-Lite シリアル番号: "
    Const TXT_LBL_SERIAL_NA As String = "- 未検出 -"
    Const TXT_LBL_WRONG_FIRMWARE As String = "TWE-Lite 用のファームウェアちゃいます"

    ''' <summary>
    ''' States are entered by appStateNewState in the order SET_BAUD, READ_MAC, IDENTIFY_FLASH,
    ''' SELECT_FLASH, ERASE_FLASH, FLASH_WRITE, FINISH; NULL is both the idle state and where every
    ''' run ends.
    ''' </summary>
    Private Enum E_APP_STATE
        NULL = 0
        SET_BAUD = 1
        READ_MAC = 2
        IDENTIFY_FLASH = 3
        SELECT_FLASH = 4
        ERASE_FLASH = 5
        FLASH_WRITE = 6
        FLASH_READ = 7
        FINISH = 8
    End Enum
    Dim eState As E_APP_STATE
    ''' <summary>
    ''' bStateNew is set on a state change and consumed by the next timer tick, which turns it into
    ''' a single NEW_STATE message; iStateMachineNumber is 1 for a check-only run and 0 for a full
    ''' write.
    ''' </summary>
    Dim bStateNew As Boolean
    Dim iStateMachineNumber As Integer

    ''' <summary>
    ''' Entry of the currently selected port; Nothing while the placeholder or the rescan item is
    ''' selected, which makes a START fail at once.
    ''' </summary>
    Dim serEnt As modComPort.clsComEntry

    ''' <summary>
    ''' One message into appStateMachine; bErr marks messages that came from the protocol object's
    ''' Err event.
    ''' </summary>
    Public Structure sProtocolInfo
        Public eId As modProtocolFlash.E_FLASH_PROTOCOL_MSG
        Public iParam As Integer
        Public strMsg As String
        Public bErr As Boolean
    End Structure
    Public Delegate Sub subDelegProtocolInfo(ByVal sDat As sProtocolInfo)

    ''' <summary>
    ''' Set only by checkFirmHeader; the timer hides the program button and progress bar while it is
    ''' False.
    ''' </summary>
    Dim bFileFound As Boolean

    ''' <summary>
    ''' Controls disabled while a run is in progress and re-enabled when the machine returns to
    ''' NULL.
    ''' </summary>
    Dim lstControls As List(Of Control)

#Region "ドロップイベント"
    ''' <summary>
    ''' Accepts only file drops, shown with the copy cursor; anything else is refused.
    ''' </summary>
    Private Sub process_DragEnter(sender As Object, e As DragEventArgs)
        If (e.Data.GetDataPresent(DataFormats.FileDrop)) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Acts only while idle and only on the first dropped file; a file that fails the header check
    ''' replaces the path with an error text, so it cannot be written.
    ''' </summary>
    Private Sub process_DragDrop(sender As Object, e As DragEventArgs)
        Dim files() As String = e.Data.GetData(DataFormats.FileDrop, False)

        ' 最初の１つだけを取り扱う
        If eState = E_APP_STATE.NULL And (System.IO.File.Exists(files(0))) Then
            If checkFirmHeader(files(0)) Then
                btnFileOpen.Text = files(0)

                ' Only reached when idle; a write starts with a port chosen, otherwise the file
                ' is just kept for later.
                If Not IsNothing(serEnt) Then
                    ' プログラムを始める
                    iStateMachineNumber = 0
                    appStateSendMsg(modProtocolFlash.E_FLASH_PROTOCOL_MSG.START)
                End If
            Else
                btnFileOpen.Text = TXT_LBL_WRONG_FIRMWARE
            End If
        End If


    End Sub

    Private Sub btnFileOpen_DragDrop(sender As Object, e As DragEventArgs) Handles btnFileOpen.DragDrop
        process_DragDrop(sender, e)
    End Sub

    Private Sub btnFileOpen_DragEnter(sender As Object, e As DragEventArgs) Handles btnFileOpen.DragEnter
        process_DragEnter(sender, e)
    End Sub

    Private Sub txtTemp_DragEnter(sender As Object, e As DragEventArgs) Handles txtTemp.DragEnter
        process_DragEnter(sender, e)
    End Sub

    Private Sub txtTemp_DragDrop(sender As Object, e As DragEventArgs) Handles txtTemp.DragDrop
        process_DragDrop(sender, e)
    End Sub
#End Region

    ''' <summary>
    ''' Creates the port and protocol objects before anything can raise events, puts the machine in
    ''' NULL, then fills the port list.
    ''' </summary>
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' デフォルト設定など
        serObject = New modComPort.clsComPort()
        prtclObject = New modProtocolFlash.clsProtocol(serObject)

        ' デリゲートの設定
        delegProtocolInfo = New subDelegProtocolInfo(AddressOf handleDelegProtocolInfo)

        ' タイトルにバージョンを付与
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim name As System.Reflection.AssemblyName = asm.GetName()
        Me.Text = Me.Text + " (" + name.Version.ToString + ")"

        ' ステートマシンの初期化
        eState = E_APP_STATE.NULL
        bStateNew = False
        iStateMachineNumber = 0

        ' 初期画面を設定
        cmbComPort.Focus()
        lblStatus.Text = ""
        lblTweSerial.Text = TXT_LBL_SERIAL_BASE & TXT_LBL_SERIAL_NA

        ' disable 対象を登録
        lstControls = New List(Of Control)
        ' These are the controls enableControl toggles at the start and end of each run.
        lstControls.Add(btnProgram)
        lstControls.Add(cmbComPort)
        lstControls.Add(btnCheckTwe)
        lstControls.Add(btnFileOpen)
        lstControls.Add(cbxSafeSerial)
        lstControls.Add(btnReset)

        ' シリアルポートの再検索
        rescanSerPorts()

        ' Element 0 is the executable path, so args(1) is the first real argument; a valid
        ' firmware there is preloaded but no write is started.
        Dim args As String()
        args = System.Environment.GetCommandLineArgs()
        If args.Length > 1 Then
            If checkFirmHeader(args(1)) Then
                btnFileOpen.Text = args(1)

            End If

        End If
    End Sub

    ''' <summary>
    ''' Runs both on user selection and when code sets SelectedIndex (rescan, the check button), so
    ''' each such change restarts a check-only run.
    ''' </summary>
    Private Sub cmbComPort_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbComPort.SelectedIndexChanged
        ' 選択 COM ポート変更イベント
        lblTweSerial.Text = TXT_LBL_SERIAL_BASE & TXT_LBL_SERIAL_NA

        ' リストアップされていない場合は何もしない
        serEnt = Nothing
        ' Index 0 is the "-- COMポート --" placeholder, which leaves serEnt as Nothing.
        If IsNothing(lstComPorts) Or cmbComPort.SelectedIndex = 0 Then
            lblPortDesc.Text = "COMポートを選択してください"
            Exit Sub
        End If

        ' 再スキャンか？
        If cmbComPort.SelectedIndex = cmbComPort.Items.Count - 1 Then
            ' 再スキャン開始
            rescanSerPorts()
            Exit Sub
        End If


        ' 選択したポートをロードする
        Dim strSel As String
        Dim pos As Integer
        strSel = cmbComPort.Items(cmbComPort.SelectedIndex)
        ' Items read "name - description", so the text before the first space is the table key,
        ' e.g. "COM5 - desc" gives "COM5".
        pos = InStr(strSel, " ")
        If Not pos = 0 Then
            strSel = Mid(strSel, 1, pos - 1)
        End If

        Dim serE As modComPort.clsComEntry
        ' Hashtable.Item returns Nothing for a missing key, which ends the handler with no port
        ' selected.
        serE = lstComPorts.Item(strSel)
        If IsNothing(serE) Then
            Exit Sub
        End If

        ' シリアルオブジェクトとテキストボックスをセット
        serEnt = serE
        TextBox1.Text = serE.strName + vbNewLine
        lblPortDesc.Text = ""

        ' Safe serial (stay at 38400 baud) is the default and is cleared when the port reports a
        ' device serial number.
        cbxSafeSerial.Checked = True
        btnReset.Visible = serE.bIsFtdiCtl

        If Not IsNothing(serE.strFtdiSerial) Then
            TextBox1.Text = TextBox1.Text + "FTDI Ser#: " + serE.strFtdiSerial + vbNewLine
            lblPortDesc.Text = lblPortDesc.Text + "FTDI Ser#: " + serE.strFtdiSerial + vbNewLine
            cbxSafeSerial.Checked = False
        End If
        If Not IsNothing(serE.strFtdiDesc) Then
            TextBox1.Text = TextBox1.Text + "FTDI Desc: " + serE.strFtdiDesc + vbNewLine
            lblPortDesc.Text = lblPortDesc.Text + "FTDI Desc: " + serE.strFtdiDesc + vbNewLine
        End If
        If serE.bIsFtdiCtl Then
            TextBox1.Text = TextBox1.Text + "Control PGM/RESET" + vbNewLine
            lblPortDesc.Text = lblPortDesc.Text + "プログラムモード自動" + serE.strFtdiDesc + vbNewLine
        End If

        ' プログラムを始める
        iStateMachineNumber = 1
        ' The check run starts only when idle; during a run the new entry is stored but the
        ' current run keeps going.
        If eState = E_APP_STATE.NULL Then
            appStateSendMsg(modProtocolFlash.E_FLASH_PROTOCOL_MSG.START)
        End If
    End Sub

    ''' <summary>
    ''' Runs on the UI thread via Invoke; the log is prepended as "message/param:text", so the
    ''' newest line is at the top.
    ''' </summary>
    Private Sub handleDelegProtocolInfo(ByVal sPrtclInfo As sProtocolInfo)
        ' 状態を表示
        If Not IsNothing(sPrtclInfo.strMsg) Then
            ' シリアルポートの状態を反映（2015/6/2 修正）
            Me.TextBox1.Text = "" & sPrtclInfo.eId.ToString() & "/" & sPrtclInfo.iParam.ToString() & ":" & sPrtclInfo.strMsg & vbNewLine & TextBox1.Text
        End If

        ' 通信が開始された場合の処理
        appStateMachine(sPrtclInfo)


    End Sub

    ''' <summary>
    ''' Starts a full write when idle; with no port selected the START case fails and shows the
    ''' generic communication error.
    ''' </summary>
    Private Sub btnProgram_Click(sender As Object, e As EventArgs) Handles btnProgram.Click
        ' 強制再試行処理
        If eState = E_APP_STATE.NULL Then
            ' プログラムを始める
            iStateMachineNumber = 0
            appStateSendMsg(modProtocolFlash.E_FLASH_PROTOCOL_MSG.START)
        End If

    End Sub

    ''' <summary>
    ''' Each tick closes a port left open while idle, lets the protocol object handle its timeouts,
    ''' then drives the state machine; it also shows the program button only when a port is chosen
    ''' and a valid file is loaded.
    ''' </summary>
    Private Sub timerState_Tick(sender As Object, e As EventArgs) Handles timerState.Tick
        ' シリアルポート状態を更新

        ' シリアルがオープンしていて、状態がNullの時は強制切断
        If eState = E_APP_STATE.NULL Then
            If serObject.isOpened() Then
                serObject.doDisConnect()
            End If
        End If

        ' プロトコルオブジェクトに定期実行を委譲
        prtclObject.handleTick(timerState.Interval)

        ' メインステートマシンを動かす
        If bStateNew Then
            ' Cleared before sending, so NEW_STATE goes out exactly once per state change, even if
            ' the handler changes state again.
            bStateNew = False
            appStateSendMsg(modProtocolFlash.E_FLASH_PROTOCOL_MSG.NEW_STATE)
        Else
            ' Kick 状態
            appStateSendMsg(modProtocolFlash.E_FLASH_PROTOCOL_MSG.KICK)
        End If

        ' ボタンの状態を操作
        If cmbComPort.SelectedIndex = 0 Or Not bFileFound Then
            btnProgram.Visible = False
            pgrbWrite.Visible = False
            lblWarnFileOpen.Visible = True
        Else
            btnProgram.Visible = True
            pgrbWrite.Visible = True
            lblWarnFileOpen.Visible = False
        End If

        ' The check button needs only a port, not a firmware file.
        If (cmbComPort.SelectedIndex <> 0) Then
            btnCheckTwe.Visible = True
        Else
            btnCheckTwe.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Calls the state machine directly on the current thread; any state change it causes takes
    ''' effect on the next tick.
    ''' </summary>
    Private Sub appStateSendMsg(ByVal msg As modProtocolFlash.E_FLASH_PROTOCOL_MSG)
        ' メッセージの送信
        Dim cprInfo As sProtocolInfo
        cprInfo = New sProtocolInfo
        cprInfo.eId = msg

        ' イベント呼び出し
        appStateMachine(cprInfo)

    End Sub

    ''' <summary>
    ''' Re-entering the current state sets no flag, so no second NEW_STATE is sent.
    ''' </summary>
    Private Sub appStateNewState(ByVal stat As E_APP_STATE)
        ' 新しいステートを設定する
        Dim oldState As E_APP_STATE
        oldState = eState
        eState = stat
        If Not stat = oldState Then
            bStateNew = True
        End If
    End Sub

    ''' <summary>
    ''' Every ending, including successful ones, is signalled by throwing: a non-empty message is
    ''' shown as is, an empty one shows the generic failure text with a pink background.
    ''' </summary>
    Private Sub appStateMachine(ByRef sInfo As sProtocolInfo)
        ' プロトコル定期処理
        Try
            ' エラーは捕捉して、ステートは初期化する
            If sInfo.bErr AndAlso Not eState = E_APP_STATE.SET_BAUD Then
                ' 最初の通信エラーの時はタイムアウト
                Me.TextBox1.Text = "TWE not found!" & vbNewLine & Me.TextBox1.Text
                ' Errors during SET_BAUD are let through, because a reply lost after the baud
                ' change is expected there.
                Throw New Exception("")
            End If

            Select Case eState
                Case E_APP_STATE.NULL
                    ' 初期状態
                    If sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.START Then
                        ' 状態表示を初期化
                        txtTemp.BackColor = SystemColors.Control

                        ' COMポート確認し開く
                        If IsNothing(serEnt) Then
                            Throw New Exception("")
                        End If

                        lblStatus.Text = "TWE-Lite とシリアル通信中"
                        lblTweSerial.Text = TXT_LBL_SERIAL_BASE & TXT_LBL_SERIAL_NA
                        pgrbWrite.Value = 0

                        ' シリアルポートのリセット
                        serObject.doDisConnect()

                        ' Lite-R の場合、リセットをかける。（もし TWELITE R 版をつないでいたら、PCのCOMポートは再スキャンで消えていることだろう）
                        If serEnt.bIsFtdiCtl Then
                            ' Ports flagged bIsFtdiCtl get their module reset through the port
                            ' before reconnecting.
                            serObject.resetLiteR(serEnt, True)
                        End If

                        ' 強制的に低速通信を行う
                        Try
                            ' Every run opens at 38400 baud; exceptions from opening are ignored
                            ' here and judged by isOpened below.
                            serEnt.iBaud = 38400
                            serObject.doConnet(serEnt)
                        Catch e As Exception
                        End Try

                        ' Controls are disabled only once the port is open; the failure path below
                        ' re-enables them in the catch.
                        If serObject.isOpened Then
                            ' この設定は TWELITE R の場合にのみ行う。
                            ' TWELITE R の場合、リセットをかけるとあとは BOOT しなければならない。
                            appStateNewState(E_APP_STATE.SET_BAUD)
                            enableControl(False)
                        Else
                            Throw New Exception("COMポートが開けません(他のアプリケーションが使用していないか確認)")
                        End If
                    End If

                    Return

                Case E_APP_STATE.SET_BAUD
                    ' With safe serial on, the machine skips straight to READ_MAC and the port
                    ' stays at 38400.
                    If sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.NEW_STATE Then
                        If Not cbxSafeSerial.Checked Then
                            ' 通常通信の場合、ここで BAUD を変更する
                            prtclObject.changeBaud()
                        Else
                            ' セーフモードの場合、変更する必要はないのでスキップする
                            appStateNewState(E_APP_STATE.READ_MAC)
                        End If
                    End If

                    ' FINISHED or an error both mean the module has switched, so the PC side
                    ' follows at 1000000 baud.
                    If sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.FINISHED Or sInfo.bErr Then
                        ' BAUD の変更が完了した
                        ' プロトコルが一旦完了 or エラー（＝初回送信で BAUD が変わっている場合も通信が返らないことをエラーとみなす）

                        ' シリアルポートの BAUD を変更
                        serObject.doChangeBaudRate(1000000)

                        ' 次のステートへ
                        appStateNewState(E_APP_STATE.READ_MAC)
                    End If

                    Return

                Case E_APP_STATE.READ_MAC
                    ' MAC アドレスの読み出し
                    Select Case sInfo.eId
                        Case modProtocolFlash.E_FLASH_PROTOCOL_MSG.NEW_STATE
                            ' MAC読み出しコマンドの発行
                            prtclObject.readMac()
                        ' "TWE#-" marks an unsupported device; any other reply starting "TWE#"
                        ' carries the serial after the fourth character, e.g. "TWE#ABC" shows
                        ' "ABC".
                        Case modProtocolFlash.E_FLASH_PROTOCOL_MSG.FINISHED
                            ' MACを取得できた
                            If sInfo.strMsg = "TWE#-" Then
                                lblTweSerial.Text = "FAKE"
                                Throw New Exception("接続されているのは TWE-Lite ではありません")
                            ElseIf Mid(sInfo.strMsg, 1, 4) = "TWE#" Then
                                lblTweSerial.Text = TXT_LBL_SERIAL_BASE & Mid(sInfo.strMsg, 5)
                                appStateNewState(E_APP_STATE.IDENTIFY_FLASH)
                            Else
                                Throw New Exception("TWEシリアル番号取得に失敗しました。再試行してください。")
                            End If
                    End Select

                    Return

                Case E_APP_STATE.IDENTIFY_FLASH
                    ' フラッシュメモリの同定
                    Select Case sInfo.eId
                        Case modProtocolFlash.E_FLASH_PROTOCOL_MSG.NEW_STATE
                            ' フラッシュメモリ読み出しコマンドの発行
                            prtclObject.identfyFlash()
                        Case modProtocolFlash.E_FLASH_PROTOCOL_MSG.FINISHED
                            ' フラッシュメモリを特定できた
                            appStateNewState(E_APP_STATE.SELECT_FLASH)
                    End Select

                    Return

                Case E_APP_STATE.SELECT_FLASH
                    ' 目的のフラッシュメモリへの切り替え
                    Select Case sInfo.eId
                        Case modProtocolFlash.E_FLASH_PROTOCOL_MSG.NEW_STATE
                            prtclObject.selectFlash()
                        Case modProtocolFlash.E_FLASH_PROTOCOL_MSG.FINISHED
                            ' Check-only runs stop here, with success reported through the
                            ' exception message.
                            If iStateMachineNumber = 1 Then
                                ' テストプログラムの場合、ここで停止
                                Me.TextBox1.Text = "TWE connected!" & vbNewLine & Me.TextBox1.Text
                                Throw New Exception("TWE-Lite 接続OK")
                            End If
                            appStateNewState(E_APP_STATE.ERASE_FLASH)
                    End Select

                    Return

                Case E_APP_STATE.ERASE_FLASH
                    Select Case sInfo.eId
                        Case modProtocolFlash.E_FLASH_PROTOCOL_MSG.NEW_STATE
                            prtclObject.eraseFlash()
                        Case modProtocolFlash.E_FLASH_PROTOCOL_MSG.FINISHED
                            appStateNewState(E_APP_STATE.FLASH_WRITE)
                    End Select

                    Return

                Case E_APP_STATE.FLASH_WRITE
                    ' フラッシュの書き込み
                    Select Case sInfo.eId
                        Case modProtocolFlash.E_FLASH_PROTOCOL_MSG.NEW_STATE
                            ' Writes the file whose path is held in the button text.
                            prtclObject.writeFlash(btnFileOpen.Text)
                        Case modProtocolFlash.E_FLASH_PROTOCOL_MSG.PROGRESS
                            ' iParam goes straight into the bar; a value outside its range throws
                            ' and ends the run through the catch.
                            pgrbWrite.Value = sInfo.iParam
                        Case modProtocolFlash.E_FLASH_PROTOCOL_MSG.FINISHED
                            appStateNewState(E_APP_STATE.FINISH)
                    End Select

                    Return

                Case E_APP_STATE.FINISH
                    ' プログラム完了
                    Select Case sInfo.eId
                        ' The success colour is set before the throw, and the catch does not
                        ' repaint it because the message is non-empty.
                        Case modProtocolFlash.E_FLASH_PROTOCOL_MSG.NEW_STATE
                            txtTemp.BackColor = Color.Aqua
                            Throw New Exception("書き込みが完了しました")
                        ' A KICK still seen in FINISH ends the run through the empty-message path.
                        Case modProtocolFlash.E_FLASH_PROTOCOL_MSG.KICK
                            Throw New Exception("")
                    End Select

                Case E_APP_STATE.FLASH_READ
            End Select

        Catch e As Exception
            ' ひとまず通信終了

            ' メッセージ
            If (e.Message <> "") Then
                ' Only an empty message paints the status box pink; success texts leave its colour
                ' alone.
                lblStatus.Text = e.Message
            Else
                lblStatus.Text = "通信に失敗しました(TWE-Liteの接続とプログラムモードを確認)"
                txtTemp.BackColor = Color.LightPink
            End If

            ' オブジェクトの開放とコントロール有効化
            appStateNewState(E_APP_STATE.NULL)
            enableControl(True)
        End Try

    End Sub

    ' dll から呼び出される
    Private Sub prtclObject_Err(ByVal sender As Object, iId As Integer, iParam As Integer, strMsg As String) Handles prtclObject.Err
        ' Raised by the protocol object; the integer id is converted to the message enum, and
        ' Invoke blocks until the UI thread has run the state machine.
        Dim cprInfo As sProtocolInfo
        cprInfo = New sProtocolInfo
        cprInfo.bErr = True
        cprInfo.eId = iId
        cprInfo.iParam = iParam
        cprInfo.strMsg = strMsg

        ' コントロールのスレッドセーフなコール
        Me.Invoke(delegProtocolInfo, New Object() {cprInfo})

    End Sub

    ' dll から呼び出される
    Private Sub prtclObject_Notify(sender As Object, iId As Integer, iParam As Integer, strMsg As String) Handles prtclObject.Notify
        ' Same packing as the Err handler, with bErr False so the state machine treats it as a
        ' normal message.
        Dim cprInfo As sProtocolInfo
        cprInfo = New sProtocolInfo
        cprInfo.bErr = False
        cprInfo.eId = iId
        cprInfo.iParam = iParam
        cprInfo.strMsg = strMsg

        ' コントロールのスレッドセーフなコール
        Me.Invoke(delegProtocolInfo, New Object() {cprInfo})

    End Sub

    ''' <summary>
    ''' Same start rule as a file drop: a write begins only when idle with a port selected; the "all
    ''' files" filter is preselected.
    ''' </summary>
    Private Sub btnFileOpen_Click(sender As Object, e As EventArgs) Handles btnFileOpen.Click
        ' ファイル選択ダイアログを開く
        Dim ofd As New OpenFileDialog()

        '[ファイルの場所]ではなくカレントディレクトリを指定
        ofd.InitialDirectory = "."
        '[ファイルの種類]に表示される選択肢を指定する
        ofd.Filter = _
            "バイナリファイル(*.bin)|*.bin|すべてのファイル(*.*)|*.*"
        '[ファイルの種類]ではるじめに選択されるものを指定する
        '2番目の「すべてのファイル」が選択されているようにする
        ofd.FilterIndex = 2
        'タイトルを設定する
        ofd.Title = "開くファイルを選択してください"
        'ダイアログを閉じる前に、ディレクトリを復元するようセットする
        ofd.RestoreDirectory = True
        '存在しないファイルの名前が指定されたとき警告を表示する
        'デフォルトでTrueなので指定する必要はない
        ofd.CheckFileExists = True
        '存在しないパスが指定されたとき警告を表示する
        'デフォルトでTrueなので指定する必要はない
        ofd.CheckPathExists = True

        'ダイアログを表示する
        If ofd.ShowDialog() = DialogResult.OK Then
            If checkFirmHeader(ofd.FileName) Then
                btnFileOpen.Text = ofd.FileName

                ' A firmware chosen while no port is selected is kept until the program button is
                ' used.
                If eState = E_APP_STATE.NULL And Not IsNothing(serEnt) Then
                    ' プログラムを始める
                    iStateMachineNumber = 0
                    appStateSendMsg(modProtocolFlash.E_FLASH_PROTOCOL_MSG.START)
                End If
            Else
                btnFileOpen.Text = TXT_LBL_WRONG_FIRMWARE
            End If
        End If

    End Sub

    ''' <summary>
    ''' Accepts a file only if it is 4 bytes up to MAX_FIRMWARE_SIZE long and its first four bytes
    ''' match fixed values; it also updates bFileFound.
    ''' </summary>
    Private Function checkFirmHeader(ByRef strFileName As String) As Boolean
        ' ファームウェアのヘッダ部分をチェックする
        checkFirmHeader = False
        bFileFound = False
        ' Declared with upper bound 4, so five bytes; only the first four are read.
        Dim btHeader(4) As Byte

        Dim flsIn As FileStream = Nothing

        Try


            flsIn = New FileStream(strFileName, FileMode.Open, FileAccess.Read)
            Dim iLen As Integer
            ' A length beyond Integer range fails the conversion with an OverflowException, which
            ' the catch turns into False.
            iLen = flsIn.Length
            If iLen < 4 Or iLen > MAX_FIRMWARE_SIZE Then
                Throw New Exception()
            End If

            flsIn.Read(btHeader, 0, 4)

            checkFirmHeader = True
            ' All four bytes are checked rather than stopping at the first mismatch; any mismatch
            ' gives False.
            If btHeader(0) <> &H4 Then
                checkFirmHeader = False
            End If
            If btHeader(1) <> &H3 Then
                checkFirmHeader = False
            End If
            If btHeader(2) <> &H0 Then
                checkFirmHeader = False
            End If
            If btHeader(3) <> &H8 Then
                checkFirmHeader = False
            End If

            bFileFound = checkFirmHeader

            flsIn.Close()

        Catch e As Exception
            checkFirmHeader = False

        End Try

        ' Closed again outside the Try so early exits also release the file; errors from this
        ' second close are ignored.
        If Not IsNothing(flsIn) Then
            Try
                flsIn.Close()
            Catch e As Exception

            End Try
        End If
    End Function

    ''' <summary>
    ''' Rebuilds the combo box as placeholder, one item per known port in numeric order, then the
    ''' rescan item, and selects the first port flagged bIsFtdiCtl if there is one.
    ''' </summary>
    Private Sub rescanSerPorts()
        ' シリアルポートスキャン
        Dim iSel As Integer
        iSel = -1

        ' 選択のクリア
        cmbComPort.Items.Clear()

        lstComPorts = serObject.listAllComPorts()
        lstComPortsSortNum = serObject.getComNumList(lstComPorts)

        ' スキャン結果の反映
        cmbComPort.Items.Add("-- COMポート --")
        Dim serE As modComPort.clsComEntry

        For Each num As Integer In lstComPortsSortNum
            serE = lstComPorts.Item("COM" & num.ToString())
            If Not IsNothing(serE) Then
                ' リストの更新
                Dim strList As String
                strList = serE.strName
                If serE.bIsFtdiCtl Then
                    If iSel = -1 Then
                        ' The count before adding is the index the new item gets, e.g. placeholder
                        ' at 0 and COM3 at 1 puts a flagged COM7 at 2.
                        iSel = cmbComPort.Items.Count
                    End If
                    strList = strList & " - " & serE.strFtdiDesc
                End If

                cmbComPort.Items.Add(strList)
            End If
        Next
        cmbComPort.Items.Add("COMポートの再スキャン")

        ' 既定の選択
        cmbComPort.SelectedIndex = 0
        ' Selecting 0 first and then the flagged port makes the selection handler start a check
        ' run on it.
        If Not iSel = -1 Then
            cmbComPort.SelectedIndex = iSel
        End If

    End Sub

    ''' <summary>
    ''' Walks only the controls registered at load.
    ''' </summary>
    Private Sub enableControl(ByVal bEnabled As Boolean)
        ' すべてのコントロールを有効化/無効化
        Dim ctrl As Control
        For Each ctrl In lstControls
            ctrl.Enabled = bEnabled
        Next
    End Sub

    Private Sub btnCheckTwe_Click(sender As Object, e As EventArgs) Handles btnCheckTwe.Click
        ' 選択し直して接続を再チェック
        Dim iSel As Integer
        iSel = cmbComPort.SelectedIndex
        ' Going through index 0 forces a second change event, so the same port is checked again.
        cmbComPort.SelectedIndex = 0
        cmbComPort.SelectedIndex = iSel
    End Sub

    ''' <summary>
    ''' Manual reset, offered only for ports flagged bIsFtdiCtl; a False return means the port could
    ''' not be opened for it.
    ''' </summary>
    Private Sub btnReset_Click(sender As Object, e As EventArgs) Handles btnReset.Click
        ' リセット操作
        If Not IsNothing(serEnt) AndAlso serEnt.bIsFtdiCtl Then
            If Not serObject.resetLiteR(serEnt, False) Then
                txtTemp.BackColor = Color.LightPink
                lblStatus.Text = "！リセット制御用にCOMポートを開けません"
            Else
                txtTemp.BackColor = SystemColors.Control
                lblStatus.Text = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the vendor's web page with the system's default handler.
    ''' </summary>
    Private Sub pboxLogo_Click(sender As Object, e As EventArgs) Handles pboxLogo.Click
        System.Diagnostics.Process.Start("http://www.device-vendor.example/")

    End Sub
End Class
