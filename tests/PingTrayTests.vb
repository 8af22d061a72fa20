Imports System.IO
Imports System.Text
Imports System.Threading
Imports Xunit

''' <summary>
''' Each test starts the built PingTray.exe through stubs/run in a folder of its own, with its own
''' PingTray.ini, on the display that stubs/desktop gives, and drives it with xdotool. All tests
''' share that display and its tray, so they stay in this one class and run one at a time.
''' </summary>
Public Class PingTrayTests
    Implements IDisposable

    ''' <summary>
    ''' The stubs folder is found by walking four directories up from the test binaries' folder, so
    ''' the path depends on the build output layout.
    ''' </summary>
    Private Shared ReadOnly RunScript As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/run"))
    ''' <summary>
    ''' xUnit creates a new class instance for each test, so each test gets a fresh GUID-named
    ''' folder that Dispose removes.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "pingtray-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly LogDir As String = Root & "/logs/"
    ''' <summary>
    ''' This is computed once, when the instance is built, from the local date, so tests that
    ''' compare against it assume the date does not change during the test.
    ''' </summary>
    Private ReadOnly TodayDir As String = LogDir & "PingTray_" & Now.ToString("yyyyMMdd")
    Private App As Process

    Public Sub New()
        ' LOGDIR has to exist beforehand, because the only LOGDIR that the app should reject in
        ' these tests is the missing/ one.
        Directory.CreateDirectory(LogDir)
    End Sub

    ''' <summary>
    ''' The app process is ended and waited for before the folder tree is deleted, so its log and
    ''' CSV files are no longer being written.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If App IsNot Nothing Then
            If Not App.HasExited Then App.Kill()
            App.WaitForExit()
        End If
        Directory.Delete(Root, True)
    End Sub

    'LOGDIRとTARGET=127.0.0.1の前にiniの行を置いてPingTrayを起動する(キーが重複したときは最初の値が読まれる)。
    'noEchoのときはエコーに応えないネットワーク名前空間で、zoneのときはそのタイムゾーンファイルで
    Private Sub Start(ByVal ini As String, Optional ByVal noEcho As Boolean = False, Optional ByVal zone As String = "")
        ' A test's own lines come first, so they override the defaults. For example,
        ' Start("TARGET=nohost.invalid") writes two TARGET lines, and nohost.invalid is the one
        ' that is read.
        File.WriteAllText(Root & "/PingTray.ini", "[PingTray]" & vbLf & ini & vbLf & "LOGDIR=" & LogDir & vbLf & "TARGET=127.0.0.1" & vbLf)
        '出力はapp.logへ(テストホストの出力につなぐと、読まれないまま詰まって次の起動が止まる)
        Dim command = If(zone = "", "", "TZ=" & zone & " ") & "exec " & If(noEcho, "unshare -n sh -c 'ip link set lo up; sysctl -qw net.ipv4.icmp_echo_ignore_all=1; exec " & RunScript & "'", RunScript) & " > app.log 2>&1"
        ' The command holds only single quotes, so wrapping it in double quotes for bash -c keeps
        ' it as a single argument.
        App = Process.Start(New ProcessStartInfo("bash", "-c """ & command & """") With {.UseShellExecute = False, .WorkingDirectory = Root})
    End Sub

    Private Shared Function Sh(ByVal command As String) As String
        ' Standard error is discarded inside the shell. Standard output is read to the end before
        ' WaitForExit, so a full pipe cannot block the child.
        Dim p = Process.Start(New ProcessStartInfo("bash", "-c """ & command & " 2>/dev/null""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim output = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return output.Trim()
    End Function

    ''' <summary>
    ''' The condition is polled every 200 ms and is checked at least once. With the 20 s default,
    ''' that is roughly 100 checks before the method gives up with False.
    ''' </summary>
    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 20) As Boolean
        Dim limit = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > limit Then Return False
            Thread.Sleep(200)
        Loop
        Return True
    End Function

    'タイトルが一致する表示中のウィンドウ(なければNothing)。同じ文字の通知アイコンのツールチップは低いので除く
    Private Shared Function Shown(ByVal title As String) As String
        ' The search pattern is anchored to match the exact title. When nothing matches, the
        ' result is Nothing, which VB compares equal to "", so callers can test with "" either
        ' way.
        Return Sh("xdotool search --onlyvisible --name '^" & title & "$'").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).
            FirstOrDefault(Function(w) Geometry(w).Any(Function(kv) kv.Key = "HEIGHT" AndAlso kv.Value > 20))
    End Function

    Private Shared Function Geometry(ByVal window As String) As Dictionary(Of String, Integer)
        ' Each KEY=value line from --shell becomes an integer entry (X, Y, WIDTH, HEIGHT and so
        ' on).
        Return Sh("xdotool getwindowgeometry --shell " & window).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(l) l.Split("="c)).ToDictionary(Function(kv) kv(0), Function(kv) CInt(kv(1)))
    End Function

    'メッセージボックスを待ってキーで答える。押したキーは窓が閉じても離される
    '(key --windowだと放す側がBadWindowで失われ、キーが押されたままになる)
    Private Shared Function Answer(ByVal keys As String) As Boolean
        If Not WaitFor(Function() Shown("PingTray") <> "") Then Return False
        ' Shown is looked up again here because the window id may change after the wait.
        Sh("xdotool windowactivate --sync " & Shown("PingTray") & " key " & keys)
        Return True
    End Function

    Private Shared Sub DoubleClickTrayIcon()
        ' The pause gives the tray time to place the icon before the panel is measured.
        Thread.Sleep(1000)
        Dim panel = Geometry(Sh("xdotool search --onlyvisible --class trayer | head -1"))
        ' The click lands 8 px inside the panel's right edge at its vertical middle. For example,
        ' a panel with X=1000, WIDTH=100, Y=0 and HEIGHT=24 is clicked at 1092,12.
        Sh("xdotool mousemove " & (panel("X") + panel("WIDTH") - 8) & " " & (panel("Y") + panel("HEIGHT") \ 2) & " click --repeat 2 --delay 80 1")
    End Sub

    Private Function StartShown(Optional ByVal ini As String = "") As String
        Start(ini)
        Assert.True(WaitFor(Function() Shown("127.0.0.1") <> ""), "the form titled 127.0.0.1 did not show")
        ' The extra second lets the form finish appearing before its id is returned and clicked.
        Thread.Sleep(1000)
        Return Shown("127.0.0.1")
    End Function

    <Fact>
    Public Sub StartTitlesTheFormWithTargetAndPingsAtOnce()
        StartShown()
        Assert.True(Directory.Exists(TodayDir))
        ' Pings to loopback are answered here, so the day folder exists but no CSV rows are
        ' written.
        Assert.Empty(Directory.GetFiles(TodayDir))
    End Sub

    <Fact>
    Public Sub BadSettingsShowAMessageAndEndBeforeLogging()
        For Each bad In {"LOGDIR=" & Root & "/missing/", "INTERVAL=0", "TIMEOUT=0", "LOGDAY=0", "LOGINT=0"}
            ' Each bad line comes before the default LOGDIR, so it is the value that is read.
            Start(bad)
            Assert.True(Answer("Return"), "no message for " & bad)
            Assert.True(App.WaitForExit(10000), "still running after the message for " & bad)
            ' Apart from the logs folder itself, no directory may appear anywhere under Root,
            ' which means no day folder was created.
            Assert.Empty(Directory.GetDirectories(Root, "*", SearchOption.AllDirectories).Where(Function(d) d <> Root & "/logs"))
        Next
    End Sub

    <Fact>
    Public Sub EachFailedPingAppendsAShiftJisRow()
        Start("INTERVAL=1" & vbLf & "TIMEOUT=200", noEcho:=True)
        Dim csv = TodayDir & "/" & Now.ToString("yyyyMMdd") & ".csv"
        ' Rows are only counted here, so the default encoding is enough. The rows are then decoded
        ' as Shift-JIS to check the Japanese message.
        Assert.True(WaitFor(Function() File.Exists(csv) AndAlso File.ReadAllLines(csv).Length >= 2), "fewer than two rows")
        For Each row In File.ReadAllLines(csv, Encoding.GetEncoding("shift_jis"))
            Assert.Matches("^""" & Now.ToString("yyyy/MM/dd") & """,""\d\d:\d\d:\d\d"",""127\.0\.0\.1"",""TimedOut"",""要求がタイムアウトしました""$", row)
        Next
        App.Kill()
        '名前を解決できないTARGETも失敗として記録し、止まらない
        Start("TARGET=nohost.invalid", noEcho:=True)
        ' The same day's CSV is appended to, so the earlier TimedOut rows stay and only rows for
        ' nohost.invalid are counted.
        Assert.True(WaitFor(Function() File.ReadAllLines(csv).Count(Function(r) r.Contains("""nohost.invalid"",""Unknown"",""Unknown""")) >= 2), "no two rows for nohost.invalid")
        App.Kill()
        'タイムアウトを待つ間に日付が変わっても(ここでは-14時から+14時へ移るタイムゾーン)、始めた日のフォルダに書く
        Dim change = Date.UtcNow.AddSeconds(6)
        ' The zone runs at -14:00 until the change instant and at +14:00 after it. For a change at
        ' 10:00 UTC, local time jumps from 20:00 on the previous day to 00:00 on the next day.
        File.WriteAllText(Root & "/zone", "Zone Test -14:00 - AAA " & change.ToString("yyyy MMM dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "u" & vbLf & " 14:00 - BBB" & vbLf)
        Sh("zic -d " & Root & " " & Root & "/zone")
        ' A long TIMEOUT keeps a ping that starts before the change still pending after it.
        Start("TIMEOUT=10000", noEcho:=True, zone:=Root & "/Test")
        ' The change instant minus 14 hours gives the local day on which the ping started.
        Dim day = change.AddHours(-14).ToString("yyyyMMdd")
        Assert.True(WaitFor(Function() File.Exists(LogDir & "PingTray_" & day & "/" & day & ".csv")), "no row in the folder of the day the ping started")
    End Sub

    <Fact>
    Public Sub CleanupDeletesOnlyPingTrayFoldersOlderThanLogDay()
        Dim day = Function(n As Integer) Today.AddDays(-n).ToString("yyyyMMdd")
        ' These cover the cases checked below: 31 days old is deleted, 30 days is kept, another
        ' prefix is kept, and a non-date suffix is kept.
        For Each name In {"PingTray_" & day(31), "PingTray_" & day(30), "Backup_" & day(31), "PingTray_backup"}
            Directory.CreateDirectory(LogDir & name)
        Next
        ' A file inside the folder shows that deletion removes folders that are not empty.
        File.WriteAllText(LogDir & "PingTray_" & day(31) & "/" & day(31) & ".csv", "")
        ' StartShown returns only after the form shows, by which point the first cleanup has been
        ' checked as done.
        StartShown("LOGDAY=30" & vbLf & "LOGINT=1")
        Assert.False(Directory.Exists(LogDir & "PingTray_" & day(31)))
        Assert.True(Directory.Exists(LogDir & "PingTray_" & day(30)))
        Assert.True(Directory.Exists(LogDir & "Backup_" & day(31)))
        Assert.True(Directory.Exists(LogDir & "PingTray_backup"))
        Directory.CreateDirectory(LogDir & "PingTray_" & day(40))
        ' A folder created after startup must vanish within 5 s, which only a repeated cleanup can
        ' do.
        Assert.True(WaitFor(Function() Not Directory.Exists(LogDir & "PingTray_" & day(40)), 5), "LOGINT did not repeat the cleanup")
    End Sub

    <Fact>
    Public Sub MinimizeButtonHidesTheForm()
        Sh("xdotool mousemove --window " & StartShown() & " 30 12 click 1")
        Assert.True(WaitFor(Function() Shown("127.0.0.1") = "", 5))
    End Sub

    <Fact>
    Public Sub TrayDoubleClickTogglesTheFormAtTheBottomRight()
        StartShown()
        DoubleClickTrayIcon()
        Assert.True(WaitFor(Function() Shown("127.0.0.1") = "", 5), "a shown form was not minimized")
        DoubleClickTrayIcon()
        Assert.True(WaitFor(Function() Shown("127.0.0.1") <> "", 5), "a minimized form did not come back")
        Dim form = Geometry(Shown("127.0.0.1"))
        Dim screen = Sh("xdotool getdisplaygeometry").Split(" "c).Select(Function(n) CInt(n)).ToArray()
        ' getdisplaygeometry prints "width height". The form's top-left corner must lie in the
        ' lower-right quarter of the screen.
        Assert.True(form("X") > screen(0) \ 2 AndAlso form("Y") > screen(1) \ 2, "not at the bottom-right")
    End Sub

    <Fact>
    Public Sub CloseAsksFirstWithCancelAsDefault()
        Dim form = StartShown()
        ' Answering with Return picks the default button, and the form keeps the same window id,
        ' so it was neither closed nor recreated.
        Sh("xdotool mousemove --window " & form & " 100 12 click 1")
        Assert.True(Answer("Return"), "no question")
        Assert.True(WaitFor(Function() Shown("PingTray") = ""))
        Assert.Equal(form, Shown("127.0.0.1"))
        Sh("xdotool mousemove --window " & form & " 100 12 click 1")
        ' Left moves the focus to OK before Return, and this time the form must close.
        Assert.True(Answer("Left Return"), "no question")
        Assert.True(WaitFor(Function() Shown("127.0.0.1") = ""), "OK did not close the form")
    End Sub

End Class
