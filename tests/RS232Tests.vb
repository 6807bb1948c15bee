Imports System.Collections.Concurrent
Imports Xunit

' RS232's rules, on a line of the test's own.
Public Class RS232Tests
    Implements IDisposable

    Private ReadOnly Line As New FarEnd
    Private WithEvents Link As New RS232
    Private ReadOnly Received1 As New BlockingCollection(Of String)
    Private ReadOnly Received2 As New BlockingCollection(Of String)

    Public Sub New()
        Link.PortOpen(FarEnd.Name, 9600)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ClosePort(Link)
        Line.Dispose()
    End Sub

    Private Sub Link_NewDataReceived1(ByVal value As Short, ByVal Msg As String) Handles Link.NewDataReceived1
        Received1.Add(value & " " & Msg)
    End Sub

    Private Sub Link_NewDataReceived2(ByVal value As Short, ByVal Msg As String) Handles Link.NewDataReceived2
        Received2.Add(value & " " & Msg)
    End Sub

    Private Function NextEvent(ByVal Received As BlockingCollection(Of String)) As String
        Dim Item As String = Nothing
        Received.TryTake(Item, 3000)
        Return Item
    End Function

    Private Function Answer(ByVal Text As String) As String
        Line.Write(Text & vbCr & vbLf)
        Return NextEvent(Received1)
    End Function

    <Fact>
    Public Sub ResultCodesAreParsed()
        ' in long-time mode the guard time (100 x 0.3 s) raises no NO ANSWER among the codes
        Link.LongTime = True
        Assert.Equal("1 ", Answer("OK"))
        Assert.Equal("5 ", Answer("CONNECT 9600"))
        Assert.Equal("0 ", Answer("BUSY"))
        Assert.Equal("0 ", Answer("NO CARRIER"))
        Assert.Equal("0 ", Answer("ERROR"))
        Assert.Equal("3 ", Answer("RING"))
        Assert.Equal("4 ", Answer("+CLIP: ""0123456789"",129"))
        ' with Talk off an information line raises nothing and is carried by the next code
        Line.Write("+CSQ: 20" & vbCr & vbLf)
        Assert.Equal("1 +CSQ: 20", Answer("OK"))
        ' a read that ends with a line's CR and the next reply's CR
        Line.Write("+CSQ: 22" & vbCr & vbLf & vbCr & vbLf)
        Threading.Thread.Sleep(200)
        Assert.Equal("1 +CSQ: 22", Answer("OK"))
        Link.Talk = True
        Assert.Equal("10 +CSQ: 21", Answer("+CSQ: 21"))
        ' a line split across two reads is joined
        Line.Write("O")
        Threading.Thread.Sleep(200)
        Assert.Equal("1 +CSQ: 21", Answer("K"))
    End Sub

    <Fact>
    Public Sub DirectionChoosesTheEvent()
        Link.LongTime = True
        Link.Direction = True
        Line.Write("OK" & vbCr & vbLf)
        Assert.Equal("1 ", NextEvent(Received2))
        Assert.Equal(0, Received1.Count)
    End Sub

    <Fact>
    Public Sub SendMessageOnAClosedPortAnswersAtOnce()
        ClosePort(Link)
        Link.SendMessage("ATE0" & vbCr & vbLf)
        Assert.Equal("-1 NO ANSWER", NextEvent(Received1))
        Link.Direction = True
        Link.SendMessage("ATE0" & vbCr & vbLf)
        Assert.Equal("10 NO ANSWER", NextEvent(Received2))
    End Sub

    <Fact>
    Public Sub PortOpenThrowsForAPortThatCannotBeOpened()
        Dim Other As New RS232
        Assert.ThrowsAny(Of Exception)(Sub() Other.PortOpen("/dev/ttyUSB-missing", 9600))
        Assert.Equal("/dev/ttyUSB-missing", Other.MyPortName)
    End Sub

    <Fact>
    Public Sub GuardTimeEndsInNoAnswer()
        ClosePort(Link)
        Link.NUTau = 100
        Link.PortOpen(FarEnd.Name, 9600)
        Link.LongTime = True
        Link.NULongWaitValue = 3
        Dim Clock As Stopwatch = Stopwatch.StartNew
        Link.SendMessage("ATE0" & vbCr & vbLf)
        Assert.Equal("ATE0", Line.ReadCommand())
        Assert.Equal("-1 NO ANSWER", NextEvent(Received1))
        Assert.True(Clock.ElapsedMilliseconds >= 250)
        ' the count starts again with each command, also after the timer was stopped mid-count
        Link.NULongWaitValue = 5
        Link.SendMessage("ATE0" & vbCr & vbLf)
        Threading.Thread.Sleep(300)
        Link.EndTimer()
        Clock.Restart()
        Link.SendMessage("ATE0" & vbCr & vbLf)
        Assert.Equal("-1 NO ANSWER", NextEvent(Received1))
        Assert.True(Clock.ElapsedMilliseconds >= 450)
        ' a reply whose line never ends still runs out
        Link.SendMessage("ATE0" & vbCr & vbLf)
        Line.Write(vbCr & vbLf & "CONNECT")
        Assert.Equal("-1 NO ANSWER", NextEvent(Received1))
    End Sub
End Class
