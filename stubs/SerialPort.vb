' Stand-in for the serial driver's events under Mono (not part of the program): Mono's
' SerialPort never raises DataReceived. This SerialPort, in the root namespace where RS232's
' "New SerialPort" finds it, raises DataReceived from a background thread while the port is
' open and holds bytes to read. Compiled in only where the OS is not Windows.
Public Class SerialPort
    Inherits System.IO.Ports.SerialPort

    Public Shadows Event DataReceived As System.IO.Ports.SerialDataReceivedEventHandler

    Public Shadows Sub Open()
        MyBase.Open()
        Dim Watcher As New System.Threading.Thread(AddressOf Watch)
        Watcher.IsBackground = True
        Watcher.Start()
    End Sub

    Private Sub Watch()
        Try
            Do While IsOpen
                If BytesToRead > 0 Then RaiseEvent DataReceived(Me, Nothing)
                System.Threading.Thread.Sleep(10)
            Loop
        Catch ex As Exception When Not IsOpen
            'the port was closed while it was being read
        End Try
    End Sub
End Class
