Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Xunit

' The jobs through the connection window, as the program joins it. The modem and meter are
' stubs/modem.sh on /dev/ttyUSB0 (stubs/run starts it).
Public Class FormTests
    Implements IDisposable

    Private Const ModemPort As String = "/dev/ttyUSB0"
    Private ReadOnly Connection As New Form1

    Public Sub New()
        Connection.Show()
    End Sub

    ' Form1 calls End when it closes, so it is only hidden; the main window and its port close.
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Main As Form2 In Application.OpenForms.OfType(Of Form2).ToList
            Dim Link As RS232 = TryCast(Main.Tag, RS232)
            If Link IsNot Nothing Then
                ClosePort(Link)
            End If
            Main.Close()
        Next
        Connection.Hide()
    End Sub

    Private Function MainWindow() As Form2
        Dim Main As Form2 = Nothing
        WaitFor(Function()
                    Main = Application.OpenForms.OfType(Of Form2).FirstOrDefault(Function(f) f.Visible)
                    Return Main IsNot Nothing
                End Function)
        Return Main
    End Function

    Private Function Connect(ByVal Method As Integer, Optional ByVal Number As String = "") As Form2
        Connection.ComboBox2.SelectedItem = ModemPort
        Connection.ComboBox1.SelectedIndex = Method
        If Number <> "" Then Connection.TextBox1.Text = Number
        Connection.Button1.PerformClick()
        Assert.Equal("Connecting...", Connection.Label4.Text)
        Return MainWindow()
    End Function

    <Fact>
    Public Sub StartListsThePortsAndOfflineWork()
        Assert.Equal("Select Com port", Connection.Label3.Text)
        Dim Expected As New List(Of Object)(System.IO.Ports.SerialPort.GetPortNames)
        Expected.Add("Work offline")
        Assert.Equal(Expected, Connection.ComboBox2.Items.Cast(Of Object))
        Assert.Contains(ModemPort, Expected)
        Assert.False(Connection.Button1.Enabled)
    End Sub

    <Fact>
    Public Sub WorkOfflineOpensTheMainWindowWithNoPort()
        Connection.ComboBox2.SelectedItem = "Work offline"
        Assert.False(Connection.ComboBox1.Visible)
        Connection.Button1.PerformClick()
        Dim Main As Form2 = MainWindow()
        Assert.Equal(3US, Main.ConnectionType)
        Assert.Null(Main.Tag)
        Assert.False(Main.Button1.Enabled)
    End Sub

    <Fact>
    Public Sub LocalRSOpensTheMainWindowOnTheMetersAnswer()
        Dim Main As Form2 = Connect(0)
        Assert.Equal(0US, Main.ConnectionType)
        Dim Link As RS232 = Main.Tag
        Assert.Equal(ModemPort, Link.MyPortName)
        Assert.True(Link.Direction)
    End Sub

    <Fact>
    Public Sub RemoteCSDDialsAndConnects()
        Assert.Equal(1US, Connect(1, "0123456789").ConnectionType)
    End Sub

    <Fact>
    Public Sub RemoteGPRSConnectsToTheAddress()
        Dim Main As Form2 = Connect(2, "127.0.0.1:" & Environment.GetEnvironmentVariable("METER_PORT"))
        Assert.Equal(2US, Main.ConnectionType)
        ' the link is shut, so that its answer does not wait on the line for the next test
        Main.TextBox1.Text = "AT+CIPSHUT"
        Main.Button1.PerformClick()
        Assert.True(WaitFor(Function() Main.ListBox1.Items.Contains("1 ")))
    End Sub

    <Fact>
    Public Sub MainWindowSendsACommandAndListsTheReply()
        Dim Main As Form2 = Connect(0)
        Assert.Contains(ModemPort, Main.Text)
        Main.TextBox1.Text = "TS"
        Main.Button1.PerformClick()
        Assert.True(WaitFor(Function() Main.ListBox1.Items.Cast(Of String).Any(Function(s) s.StartsWith("10 TIME "))))
    End Sub
End Class

' Cancel while connecting, on a line of the test's own that answers only what the test writes.
Public Class CancelTests
    <Theory>
    <InlineData(1, "0123456789", "ATD0123456789", "ATH")>
    <InlineData(2, "127.0.0.1:7", "AT+CIPSTART=""TCP"",""127.0.0.1"",7", "AT+CIPSHUT")>
    Public Sub CancelHangsUpAndResetsTheWindow(ByVal Method As Integer, ByVal Number As String, ByVal Dial As String, ByVal HangUp As String)
        Using Line As New FarEnd
            Dim Connection As New Form1
            Connection.Show()
            Connection.ComboBox2.SelectedItem = FarEnd.Name
            Connection.ComboBox1.SelectedIndex = Method
            Connection.TextBox1.Text = Number
            Connection.Button1.PerformClick()
            Assert.Equal("ATE0", Line.ReadCommand())
            Line.Write("OK" & vbCr & vbLf)
            Assert.Equal(Dial, Line.ReadCommand())
            ' Cancel comes once the dial is sent and its guard time started, as when a person
            ' presses it; between the two it would leave that timer running
            Threading.Thread.Sleep(200)
            Connection.Button2.PerformClick()
            Assert.Equal(HangUp, Line.ReadCommand())
            Assert.False(Connection.ComboBox1.Visible)
            Assert.Equal("", Connection.Label4.Text)
            Connection.Hide()
        End Using
    End Sub
End Class

' Closing the connection window ends the program, so it is tried on a program of its own.
Public Class ClosingTests
    <DllImport("libX11.so.6")>
    Private Shared Function XOpenDisplay(ByVal Name As IntPtr) As IntPtr
    End Function
    <DllImport("libX11.so.6")>
    Private Shared Function XInternAtom(ByVal Display As IntPtr, ByVal Name As String, ByVal OnlyIfExists As Boolean) As Long
    End Function
    <DllImport("libX11.so.6")>
    Private Shared Function XSendEvent(ByVal Display As IntPtr, ByVal Window As Long, ByVal Propagate As Boolean, ByVal Mask As Long, ByVal XEvent() As Long) As Integer
    End Function
    <DllImport("libX11.so.6")>
    Private Shared Function XCloseDisplay(ByVal Display As IntPtr) As Integer
    End Function

    ' The connection windows on the display, by their X window ids.
    Private Function Windows(ByVal Options As String) As String()
        Dim Search As New ProcessStartInfo("xdotool", "search " & Options & " --name ^Form1$")
        Search.UseShellExecute = False
        Search.RedirectStandardOutput = True
        Using Run As Process = Process.Start(Search)
            Return Run.StandardOutput.ReadToEnd.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    <Fact>
    Public Sub ClosingTheConnectionWindowEndsTheProgram()
        ' the tests' own connection windows are left out
        Dim Before() As String = Windows("")
        Dim Program As Process = Process.Start("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Quametor.exe") & """")
        Dim Window As Long
        Assert.True(WaitFor(Function() Long.TryParse(Windows("--onlyvisible").Except(Before).FirstOrDefault, Window)))
        ' what a window manager sends when the window's close box is pressed: a ClientMessage
        ' (33) of WM_PROTOCOLS with WM_DELETE_WINDOW, laid out as an XEvent of 24 longs
        Dim Display As IntPtr = XOpenDisplay(IntPtr.Zero)
        Dim XEvent(23) As Long
        XEvent(0) = 33
        XEvent(4) = Window
        XEvent(5) = XInternAtom(Display, "WM_PROTOCOLS", False)
        XEvent(6) = 32
        XEvent(7) = XInternAtom(Display, "WM_DELETE_WINDOW", False)
        XSendEvent(Display, Window, False, 0, XEvent)
        XCloseDisplay(Display)
        Dim Ended As Boolean = Program.WaitForExit(10000)
        If Not Ended Then Program.Kill()
        Assert.True(Ended)
        Assert.Equal(0, Program.ExitCode)
    End Sub
End Class
