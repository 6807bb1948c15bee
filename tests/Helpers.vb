Imports System.Windows.Forms

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Helpers
    ' Pumps the window messages until the condition holds; False when it still fails after the time.
    Function WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Integer = 10) As Boolean
        Dim Deadline As Date = Now.AddSeconds(Seconds)
        Do Until Condition()
            If Now > Deadline Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    ' PortClose closes on a thread of its own: this waits until the port is closed.
    Sub ClosePort(ByVal Link As RS232)
        Link.PortClose()
        WaitFor(Function() Not Link.MySerialPort.IsOpen)
    End Sub
End Module

' A serial line of the test's own: socat joins the port Name (listed by GetPortNames) to a far
' end that the test reads and writes in place of the device.
Friend Class FarEnd
    Implements IDisposable

    Public Const Name As String = "/dev/ttyUSB1"
    Private Const FarName As String = "/tmp/quametor-far-end"
    Private ReadOnly Socat As Process
    Private ReadOnly Port As System.IO.Ports.SerialPort

    Public Sub New()
        RemoveLinks()
        Socat = Process.Start("socat", "pty,raw,echo=0,link=" & Name & " pty,raw,echo=0,link=" & FarName)
        WaitFor(Function() IO.File.Exists(Name) AndAlso IO.File.Exists(FarName))
        Port = New System.IO.Ports.SerialPort(FarName, 9600)
        Port.ReadTimeout = 5000
        Port.Open()
    End Sub

    ' The next command that the program sent, without its CR LF.
    Public Function ReadCommand() As String
        Dim Line As String = ""
        Do While Line = ""
            Line = Port.ReadTo(vbCr).Replace(vbLf, "")
        Loop
        Return Line
    End Function

    Public Sub Write(ByVal Text As String)
        Port.Write(Text)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Port.Close()
        Socat.Kill()
        Socat.WaitForExit()
        RemoveLinks()
    End Sub

    ' socat, when killed, leaves its links behind
    Private Shared Sub RemoveLinks()
        IO.File.Delete(Name)
        IO.File.Delete(FarName)
    End Sub
End Class
