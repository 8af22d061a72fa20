' A Windows Forms tray tool that pings one target on a timer and logs every failed ping. At load,
' ExecReadIni reads PingTray.ini, checks the settings and sets both timer intervals. Load then
' runs one ping and one log cleanup. After that, Timer1 repeats ExecPing every INTERVAL seconds
' and Timer2 repeats ExecDeleteLog every LOGINT seconds. ExecReadIni must run first, because the
' other methods read the Option fields it fills. Failures are appended to a Shift_JIS CSV in a
' per-day folder under LOGDIR, and day folders older than LOGDAY days are removed.
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices

Public Class PingTray

    'INIファイルアクセスのAPI定義
    Private Declare Ansi Function GetPrivateProfileString _
        Lib "KERNEL32.DLL" Alias "GetPrivateProfileStringA" ( _
        ByVal lpApplicationName As String, _
        ByVal lpKeyName As String, _
        ByVal lpDefault As String, _
        ByVal lpReturnedString As System.Text.StringBuilder, _
        ByVal nSize As Integer, _
        ByVal lpFileName As String) As Integer

    '設定保存用
    Private OptionExePath As String
    ''' <summary>
    ''' Other code appends folder names straight onto this path, so it must end with a backslash, as
    ''' the default C:\TEMP\ does.
    ''' </summary>
    Private OptionLogDir As String
    Private OptionTarget As String
    ''' <summary>
    ''' Milliseconds to wait for each echo reply.
    ''' </summary>
    Private OptionTimeout As Integer
    ''' <summary>
    ''' Milliseconds between pings, which is INTERVAL seconds times 1000.
    ''' </summary>
    Private OptionInterval As Integer
    ''' <summary>
    ''' Number of days of day folders to keep.
    ''' </summary>
    Private OptionLogDay As Integer
    ''' <summary>
    ''' Milliseconds between cleanups, which is LOGINT seconds times 1000.
    ''' </summary>
    Private OptionLogInterval As Integer

    '指定されたセクション名およびキーワードに関連する文字列を、INIファイルから取得する
    Private Function GetIniFileValue(ByVal IniAppName As String, _
                                     ByVal IniKeyName As String, _
                                     ByVal IniDefValue As String) As String

        'INIファイルから文字列を取得するため、引数を設定してAPIを呼び出す
        Dim work As New System.Text.StringBuilder(256)
        ' The buffer holds 256 characters but only 200 is passed as nSize, so a value is cut to at
        ' most 199 characters. The INI path is built from the current working directory, not the
        ' executable's folder. A missing key returns IniDefValue.
        GetPrivateProfileString(IniAppName, IniKeyName, IniDefValue, work, 200, Directory.GetCurrentDirectory() & "\PingTray.ini")
        ' Trim removes surrounding spaces, so a value such as " 4000 " still converts to a number.
        GetIniFileValue = Trim(work.ToString)
    End Function

    '#####初期処理#####
    Private Sub PingTray_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '設定ファイルを読み込む
        Call ExecReadIni()

        'コントロールに適用
        Me.Text = OptionTarget
        ' Both the window title and the tray tooltip show the ping target.
        NotifyIcon1.Text = OptionTarget

        'Pingを実施
        Call ExecPing()

        'ログファイルの削除を実施
        Call ExecDeleteLog()

        '処理間隔タイマー開始
        Timer1.Enabled = True
        ' Both timers start only after the first ping and cleanup have finished inside Load, so
        ' the first tick comes one full interval later.
        Timer2.Enabled = True

    End Sub

    '####システムトレイアイコンをダブルクリック#####
    Private Sub NotifyIcon1_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick

        ' A double-click toggles the window: a hidden window is restored, and a shown one is
        ' hidden again.
        If Me.WindowState = FormWindowState.Minimized Then
            'ウィンドウが最小化されていれば復元
            MainWindowNormalize()
        Else
            MainWindowMinimize()
        End If

    End Sub

    '#####タイマーイベント#####
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        ' Turning the timer off and back on restarts its countdown, so the next ping begins a full
        ' interval after this one ends, even when Send waits for the whole timeout.
        Timer1.Enabled = False
        Debug.Print("Timer1 Tick")

        'Pingを実施
        Call ExecPing()

        Timer1.Enabled = True

    End Sub

    '#####タイマーイベント#####
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick

        ' The same restart as in Timer1 applies here, so the next cleanup begins a full LOGINT
        ' after this one finishes.
        Timer2.Enabled = False
        Debug.Print("Timer2 Tick")

        'ログファイルの削除を実施
        Call ExecDeleteLog()

        Timer2.Enabled = True

    End Sub

    '#####最小化ボタンをクリック#####
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Call MainWindowMinimize() 'ウィンドウを最小化

    End Sub

    '#####閉じるボタンをクリック#####
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

        ' DefaultButton2 makes Cancel the default, so pressing Enter does not quit.
        If MsgBox("PingTrayを終了しますか？", MsgBoxStyle.OkCancel Or MsgBoxStyle.DefaultButton2, "PingTray") = MsgBoxResult.Ok Then
            Me.Close()
        Else
            Exit Sub
        End If

    End Sub

    '#####ウィンドウの復元#####
    Private Sub MainWindowNormalize()

        Me.WindowState = FormWindowState.Normal
        ' Puts the window in the bottom-right corner of the primary screen's working area. For
        ' example, a 1920x1040 area and a 300x200 form give Left 1620 and Top 840.
        Me.Left = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width - Me.Width
        Me.Top = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height - Me.Height

        Me.ShowInTaskbar = True
        Me.Visible = True
        Me.Activate()

    End Sub

    '#####ウィンドウの最小化#####
    Private Sub MainWindowMinimize()

        ' The window is removed from the taskbar and hidden, so only the tray icon can bring it
        ' back.
        Me.ShowInTaskbar = False
        Me.Visible = False
        Me.WindowState = FormWindowState.Minimized

    End Sub

    '#####Pingの実行#####
    Private Sub ExecPing()

        'フォルダの作成
        ' The folder and file are named for the day the ping starts, so a ping that ends after
        ' midnight still writes into the folder made here.
        Dim today As String = Now.ToString("yyyyMMdd")
        ' CreateDirectory does nothing when the folder already exists, so calling it on every ping
        ' is harmless.
        Directory.CreateDirectory(OptionLogDir & "PingTray_" & today)

        'Pingを実行
        Dim ping As System.Net.NetworkInformation.Ping = New System.Net.NetworkInformation.Ping
        ' Send blocks the UI thread until a reply arrives or OptionTimeout milliseconds pass. A
        ' TARGET name that cannot be resolved throws instead, and is logged with status Unknown.
        Dim status As IPStatus = IPStatus.Unknown
        Try
            ' Only IPStatus.Success counts as a good ping. Any other reply status is logged below.
            status = ping.Send(OptionTarget, OptionTimeout).Status
        Catch ex As PingException
        Catch ex As System.Net.Sockets.SocketException
        End Try

        'ステータスをチェックし、エラーがある場合はログに追加
        If status <> IPStatus.Success Then
            'ログファイルに書き込み
            Dim fs As New StreamWriter(OptionLogDir & "PingTray_" & today & "\" & today & ".csv", True, System.Text.Encoding.GetEncoding("shift_jis"))
            ' Writes five quoted fields: date, time, target, status name and description. Now is
            ' read again here, so the time is when the line is written, not when the ping started.
            fs.WriteLine(Chr(34) & Now.ToString("yyyy/MM/dd") & Chr(34) & "," & Chr(34) & Now.ToString("HH:mm:ss") & Chr(34) & "," & Chr(34) & OptionTarget & Chr(34) & "," & Chr(34) & status.ToString & Chr(34) & "," & Chr(34) & PingDescription(status.ToString) & Chr(34))
            fs.Close()
        End If

        'ローカル変数を解放
        ping.Dispose()
        ping = Nothing

        '明示的にガベージコレクションを呼び出す
        GC.Collect()

    End Sub

    '#####ログファイル削除処理の実行#####
    Private Function ExecDeleteLog() As Integer

        '宣言
        Dim acnt As Long
        Dim filename As String
        Dim td As Date
        Dim ta As Date
        Dim files As String()

        '今日の日付
        td = Date.Parse(Now.ToString("yyyy/MM/dd"))

        '今日の日付から保管日数を減じた値を保存
        ta = td.AddDays(OptionLogDay * -1)

        'LOGDIRに定義されたパスの配下のフォルダのみ取得
        files = Directory.GetDirectories(OptionLogDir, "*.*")

        ' An empty LOGDIR gives an empty array, and the loop is skipped.
        If files.Count <> 0 Then
            For acnt = 0 To files.Count - 1

                filename = files.GetValue(acnt).ToString
                ' For a directory path, GetFileName returns the last segment, which is the
                ' folder's own name.
                filename = Path.GetFileName(filename)

                'ファイル名の左9文字が、"PingTray_"と一致するフォルダのみ対象
                If Microsoft.VisualBasic.Left(filename, 9) = "PingTray_" Then
                    '右8文字が数値であることを確認
                    If IsNumeric(Microsoft.VisualBasic.Right(filename, 8)) Then
                        '本日からOptionLogDay前の日付が、フォルダの"PingTray_YYYYMMDD"のYYYYMMDDより後である場合
                        ' The yyyyMMdd values compare correctly as integers because year, month and day
                        ' run from the most to the least significant digit.
                        If CInt(ta.ToString("yyyyMMdd")) > CInt(Microsoft.VisualBasic.Right(filename, 8)) Then
                            ' With LOGDAY 30, a folder dated exactly 30 days ago equals ta and is
                            ' kept. One dated 31 days ago is smaller and is deleted, together with
                            ' its CSV, because the delete is recursive.
                            Directory.Delete(files.GetValue(acnt).ToString, True)
                            Debug.Print("Delete:" & files.GetValue(acnt).ToString)
                        End If
                    Else
                        'フォルダを識別できない場合、何もしない
                    End If
                Else
                    'フォルダを識別できない場合、何もしない
                End If

            Next
        Else
            'フォルダがひとつもない状態だった場合、何もしない
        End If
    End Function

    '#####Ping結果要素の解説#####
    Private Function PingDescription(ByVal PingCode As String) As String

        'ステータスに応じてアクションを実行
        Select Case PingCode
            ' ExecPing passes status.ToString, which gives the member name for named values. The
            ' numeric labels therefore match only when the caller passes a bare number string.
            Case "BadDestination", "11018"
                PingDescription = "宛先が正しくありません"
            Case "BadHeader", "11042"
                PingDescription = "Bad Header"
            Case "BadOption", "11007"
                PingDescription = "オプションが正しくありません"
            Case "BadRoute", "11012"
                PingDescription = "無効なルートです"
            Case "DestinationHostUnreachable", "11003"
                PingDescription = "宛先ホストに到達できません"
            Case "DestinationNetworkUnreachable", "11002"
                PingDescription = "宛先ネットワークに到達できません"
            Case "DestinationPortUnreachable", "11005"
                PingDescription = "宛先ポートに到達できません"
            Case "DestinationProhibited", "11004"
                PingDescription = "宛先プロトコルに到達できません"
            ' These statuses have no numeric alias and only an English description.
            Case "DestinationProtocolUnreachable"
                PingDescription = "Destination Protocol Unreachable"
            Case "DestinationScopeMismatch"
                PingDescription = "Destination Scope Mismatch"
            Case "DestinationUnreachable"
                PingDescription = "Destination Unreachable"
            Case "HardwareError", "11008"
                PingDescription = "ハードウェア エラーです"
            Case "IcmpError"
                PingDescription = "ICMP Error"
            Case "NoResources", "11006"
                PingDescription = "リソースがありません"
            Case "PacketTooBig", "11009"
                PingDescription = "パケットが大きすぎます"
            Case "ParameterProblem", "11015"
                PingDescription = "パラメータに問題があります"
            Case "SourceQuench", "11016"
                PingDescription = "発信元が抑制されています"
            Case "TimedOut", "11010"
                PingDescription = "要求がタイムアウトしました"
            Case "TimeExceeded"
                PingDescription = "Time Exceeded"
            Case "TtlExpired", "11013"
                PingDescription = "転送中に TimeToLive 有効期限が切れました"
            Case "TtlReassemblyTimeExceeded", "11014"
                PingDescription = "再構築中に TimeToLive 有効期限が切れました"
            Case "Unknown"
                PingDescription = "Unknown"
            Case "UnrecognizedNextHeader"
                PingDescription = "Unrecognized Next Header"
            ' These codes match only in their numeric form.
            Case "11001"
                PingDescription = "バッファが小さすぎます"
            Case "11011"
                PingDescription = "要求が正しくありません"
            Case "11017"
                PingDescription = "オプションが大きすぎます"
            Case "11032"
                PingDescription = "IPSEC のネゴシエート中です"
            Case "11050"
                PingDescription = "一般エラーです"
            Case Else
                ' Any code not listed is still logged, with the raw text after an error prefix.
                PingDescription = "エラー:" & PingCode
        End Select

    End Function

    '#####設定ファイルの読み込み#####
    Private Sub ExecReadIni()

        'Iniファイルから設定を読み込み
        OptionLogDir = GetIniFileValue("PingTray", "LOGDIR", "C:\TEMP\")
        ' TARGET may be a host name or an IP address. It is handed to Ping.Send unchanged.
        OptionTarget = GetIniFileValue("PingTray", "TARGET", "www.google.co.jp")
        ' The string is converted to Integer implicitly, so non-numeric text throws at load,
        ' before any check runs.
        OptionTimeout = GetIniFileValue("PingTray", "TIMEOUT", "4000")
        ' For example, INTERVAL 5 gives 5000 ms. Zero or a negative value is rejected below.
        OptionInterval = CInt(GetIniFileValue("PingTray", "INTERVAL", "1")) * 1000
        OptionLogDay = GetIniFileValue("PingTray", "LOGDAY", "30")
        ' The default LOGINT of 360 gives 360000 ms, which is six minutes.
        OptionLogInterval = CInt(GetIniFileValue("PingTray", "LOGINT", "360")) * 1000

        'LogDirに指定されたフォルダの存在をチェック
        If Not Directory.Exists(GetIniFileValue("PingTray", "LOGDIR", "C:\TEMP\")) Then
            ' The tray icon is hidden before End, which stops the process at once without the
            ' normal form-closing steps. Each failed check ends the program after its own message.
            NotifyIcon1.Visible = False
            MsgBox("設定されているログフォルダが存在しません。設定(LOGDIR)を確認してください。", , "PingTray")
            End
        End If

        'INTERVALが0より大きいことを確認
        If OptionInterval <= 0 Then
            NotifyIcon1.Visible = False
            MsgBox("インターバルの設定値が異常です。設定(INTERVAL)を確認してください。", , "PingTray")
            End
        Else
            ' Timer intervals are set here and the timers are only enabled later in Load, so they
            ' never tick with their designer defaults.
            Timer1.Interval = OptionInterval
        End If

        'TIMEOUTが0より大きいことを確認
        If OptionTimeout <= 0 Then
            NotifyIcon1.Visible = False
            MsgBox("タイムアウトの設定値が異常です。設定(TIMEOUT)を確認してください。", , "PingTray")
            End
        End If

        'OptionLogDayが0より大きいことを確認
        If OptionLogDay <= 0 Then
            NotifyIcon1.Visible = False
            MsgBox("ログファイル保管日数の設定値が異常です。設定(LOGDAY)を確認してください。", , "PingTray")
            End
        End If


        'OptionLogIntervalが0より大きいことを確認
        If OptionLogInterval <= 0 Then
            NotifyIcon1.Visible = False
            MsgBox("ログインターバルの設定値が異常です。設定(LOGINT)を確認してください。", , "PingTray")
            End
        Else
            ' A valid LOGINT becomes Timer2's period. Since all the checks have passed by now,
            ' Load can go on to ping.
            Timer2.Interval = OptionLogInterval
        End If

    End Sub

End Class
