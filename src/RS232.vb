Imports System.IO.Ports

Public Class RS232
    '**************************************************************************
    '*                                                                        *
    '*  Communication on the Serial Port                                      *
    '*                                                                        *
    '**************************************************************************
    '*  Values that can be modified by the Main program                       *
    '**************************************************************************
    '* Tau --> 20...2000 second time constant of message disposing            *
    '* LongWaitValue --> Value of Guard Time in MyTimer.Intervals             *
    '**************************************************************************
    '*                                                                        *
    '*  Form imports  --> MySerialPort, MyTimer, and both Events              *
    '*                                                                        *
    '**************************************************************************


    '*Events
    Public Event NewDataReceived1(ByVal value As Short, _
                                  ByVal Msg As String)
    ''' <summary>
    ''' NewDataReceived2 is raised instead of NewDataReceived1 when Direction is True. Except for
    ''' SendMessage with a closed port, both are raised on the serial port or timer thread, so form
    ''' handlers must marshal to the UI thread.
    ''' </summary>
    Public Event NewDataReceived2(ByVal value As Short, _
                                  ByVal Msg As String)
    Public Event ComNotOpen(ByVal Com As String)


    ''' <summary>
    ''' This is compared with MyCounter, which counts timer elapses, so the guard time is
    ''' LongWaitValue × Tau. For example, 100 × 300 ms gives 30 s.
    ''' </summary>
    Private LongWaitValue As UInt16 = 100 'Value of Guard time Timer in milliseconds

    '*In- and Out- Variables
    Private MyLongTime As Boolean = False '* Guard time for modem or radio operations
    Private MyTalk As Boolean = False     '* Talk/mute result output messages
    ''' <summary>
    ''' This selects which of the two events carries replies.
    ''' </summary>
    Private MyDir As Boolean = False      '* direction of communication
    Private TCP_F As Boolean = False      '* (Tx or Rx)  if TCP_F = true

    Private MyName As String              '* Com port name
    Private MyInMsg As String             '* latest edit message (=string-storage)
    Private MyOutMsg As String            '* Send this message out
    Private RSInMsg As String             '* in-coming message, characters collection

    Private Storage As String = ""        '* Storage for result messages


    '* Initialize Serial Port & Timer
    Public WithEvents MySerialPort As New SerialPort
    Private WithEvents MyTimer As New System.Timers.Timer

    '* Time Constant for message disposing
    Private Tau As Integer = 300   '0.3s seconds to dispose message in buffer

    Private MyCounter As Int16 = 0         '* Second counter

    Private F1Streamer As Byte
    Private retValue As Int16

    '**************************************************************************
    '*  Public functions                                                      *
    '*  January 2000                                                          *
    '**************************************************************************

    '*** Class Events & Properties

    ' =Lokalne spremenljivke za Public Properties
    Public Property Direction() As Boolean
        Get
            Return MyDir
        End Get

        Set(ByVal Value As Boolean)
            MyDir = Value
        End Set
    End Property


    Public Property TCPFlag() As Boolean
        Get
            Return TCP_F
        End Get

        Set(ByVal Value As Boolean)
            TCP_F = Value
        End Set
    End Property

    Public Property LongTime() As Boolean
        Get
            Return MyLongTime
        End Get

        Set(ByVal Value As Boolean)
            MyLongTime = Value
        End Set
    End Property

    Public Property Talk() As Boolean
        Get
            Return MyTalk
        End Get

        Set(ByVal Value As Boolean)
            MyTalk = Value
        End Set
    End Property

    ''' <summary>
    ''' Tau reaches the timer only in PortOpen, so a new value applies from the next open.
    ''' </summary>
    Public WriteOnly Property NUTau() As Integer
        Set(ByVal Value As Integer)
            Tau = Value
        End Set
    End Property

    Public WriteOnly Property NULongWaitValue() As Integer
        Set(ByVal Value As Integer)
            ' The value is narrowed to UInt16, so a negative value or one above 65535 throws
            ' OverflowException.
            LongWaitValue = Value
        End Set
    End Property


    'Text Read from the Serial Port
    Public ReadOnly Property InString() As String
        Get
            ' Unrecognized lines clear MyInMsg, so this holds the last result-code line or "".
            InString = MyInMsg
        End Get
    End Property

    Public WriteOnly Property OutString() As String
        Set(ByVal OutMsg As String)
            MyOutMsg = OutMsg
        End Set

    End Property

    'Serial Text Port Name
    Public Property MyPortName() As String
        Get
            Return MyName
        End Get  'ReadOnly

        Set(ByVal Name As String)
            MyName = Name
        End Set   'WriteOnly
    End Property

    '*** Public Subs

    Public Sub PortOpen(ByVal Name As String, ByVal BRset As UInteger)

        ' The name is stored before Open, so it stays set even if Open throws.
        MyPortName = Name

        ' The timer fires once per Start, and only long-time mode re-arms it from the Elapsed
        ' handler.
        MyTimer.AutoReset = False
        MyTimer.Interval = Tau         ' Disposal of messages after timer elapse Tau msec

        Try
            With MySerialPort      '*    Configure COM Port
                .PortName = Name
                .BaudRate = BRset  '* MEAS.9600 AT.19200
                .Parity = Parity.None
                .DataBits = 8
                .StopBits = StopBits.One
                .Handshake = Handshake.None
                .RtsEnable = False    'Request To Send, Send Enabled
            End With
            MySerialPort.Open()     '*    Open COM Port
        Catch ex As Exception
            Throw ex
        End Try

    End Sub
    '**************************************************************************
    '*  Routines not to be called externally                                  *
    '**************************************************************************

    Private Sub MySerialPortDataReceived(ByVal sender As System.Object, _
                                         ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) _
                                          Handles MySerialPort.DataReceived


        Dim StartPos As Integer = 0

        'To clear buffers into string
        Try

            'Zbiranje znakov v spremenljivko RSInMsg
            RSInMsg = RSInMsg & MySerialPort.ReadExisting.Replace(Chr(10), "")

        Catch ex As Exception
            Throw ex
        End Try

        'Clear first characters CR
        If (Len(RSInMsg) = 1 And RSInMsg = Chr(13)) Then RSInMsg = ""
        StartPos = 0

        '************************************************************************
        '*    First analysis of the word by scanning if <cr> characters present
        '*    Opening CR Character is deleted in the beginning of RSInMsg above
        '************************************************************************
        Do

            'Search for CR character in the Input String
            StartPos = InStr(RSInMsg, Chr(13))
            ' StartPos 0 means no complete line has arrived yet, and the text waits in RSInMsg.
            If ((StartPos <> 0) And (Len(RSInMsg)) > 0) Then   'CR Character found

                ' Removing LF leaves a CR before each line, so CR LF "OK" CR LF becomes CR "OK"
                ' CR. This branch drops that leading CR.
                If (StartPos = 1) Then
                    'If first character = CR  then Shift Message one position Left
                    RSInMsg = Mid(RSInMsg, 2)

                ElseIf StartPos > 1 Then
                    'Take the 1st part of the message until the CR Character and delete the CR
                    MyInMsg = Mid(RSInMsg, 1, StartPos).Replace(Chr(13), "")
                    ' Text after the CR is kept, so a line split across two DataReceived calls is
                    ' joined on the next call.
                    RSInMsg = Mid(RSInMsg, StartPos + 1) 'Drop MyInMsg with CR from RSInMsg
                    '****
                    retValue = -1
                    ' Whole-line matches are tried first. The InStr tests below match anywhere in
                    ' the line and the first hit wins, so a line holding both "NO " and "RING"
                    ' gives 0.
                    If StrComp(MyInMsg, "OK") = 0 Then
                        retValue = 1
                    ElseIf StrComp(MyInMsg, "SHUT OK") = 0 Then
                        retValue = 1
                    ElseIf StrComp(MyInMsg, "CONNECT OK") = 0 Then
                        retValue = 5
                    ElseIf StrComp(MyInMsg, "CONNECT 9600") = 0 Then
                        retValue = 5
                    ElseIf StrComp(MyInMsg, "BUSY") = 0 Then
                        retValue = 0
                    ElseIf InStr(MyInMsg, "NO ") > 0 Then
                        retValue = 0
                    ElseIf InStr(MyInMsg, "ERROR") > 0 Then
                        retValue = 0
                    ElseIf InStr(MyInMsg, "RING") > 0 Then
                        retValue = 3 'added input flag
                    ElseIf InStr(MyInMsg, "+CLIP") > 0 Then
                        retValue = 4 'added input flag
                    ElseIf InStr(MyInMsg, "+CME ERROR:") > 0 Then
                        retValue = 0
                    ElseIf InStr(MyInMsg, "CLOSED") > 0 Then
                        retValue = 0
                    End If
                    '***

                    If retValue = -1 Then
                        ' Storage keeps the last unrecognized line, so the next result code
                        ' carries it. For example, "+CSQ: 20" followed by "OK" raises code 1 with
                        ' "+CSQ: 20".
                        Storage = MyInMsg
                        MyInMsg = ""
                        If MyTalk Then
                            ' Code 10 marks an information line, and it is echoed only while Talk
                            ' is True.
                            retValue = 10 '' MsgRed '* Prikazi rdece z **
                            If MyDir Then
                                RaiseEvent NewDataReceived2(retValue, Storage)
                            Else
                                RaiseEvent NewDataReceived1(retValue, Storage)
                            End If
                        End If
                        ' Each unrecognized line restarts the timeout, so a long multi-line reply
                        ' is not cut off with "NO ANSWER".
                        RestartTimer()
                    Else
                        If MyDir Then
                            RaiseEvent NewDataReceived2(retValue, Storage)
                        Else
                            RaiseEvent NewDataReceived1(retValue, Storage)
                        End If
                    End If

                End If
            End If

        Loop Until (Len(RSInMsg) = 0 Or StartPos = 0)

    End Sub
    '* ------------------------------------------
    Public Sub EndTimer()
        MyTimer.Stop()
    End Sub
    '* -------------------------------------
    Public Sub RestartTimer()
        MyTimer.Stop()
        ' MyCounter is zeroed so the guard time counts from this moment.
        MyCounter = 0
        MyTimer.Start()
    End Sub
    '* ----------------------------
    Public Sub SendMessage(ByVal MyOutMsg As String)

        If MySerialPort.IsOpen Then
            Try
                MySerialPort.Write(MyOutMsg)       '*    Send the request
            Catch ex As Exception
                Throw ex
            End Try
            ' RestartTimer zeroes MyCounter, so each request gets the whole guard time.
            RestartTimer()         '*    Response timer started(MyTimer)
            MyOutMsg = ""            '*    List reset
            Storage = ""            '*    Reset input storage
            retValue = -1
        Else
            If MyDir Then
                ' With the port closed, the failure is reported at once. NewDataReceived2 gets 10
                ' and NewDataReceived1 gets -1.
                RaiseEvent NewDataReceived2(10, "NO ANSWER")
            Else
                RaiseEvent NewDataReceived1(-1, "NO ANSWER")
            End If
        End If

    End Sub

    Public Sub CloseCom()

        MySerialPort.Close()

    End Sub

    '* ----------------------------
    Public Sub PortClose()
        MyTimer.Stop()

        If MySerialPort.IsOpen Then
            Try
                ' Close runs on its own thread so the caller does not wait for it. IsOpen may
                ' still be True right after PortClose returns.
                Dim MyClosecom As Threading.Thread = New Threading.Thread(AddressOf CloseCom)
                MyClosecom.Start()
            Catch ex As Exception
                Throw ex
            End Try
        End If

    End Sub

    '* -------------------------
    Private Sub MyTimer_Tick(ByVal sender As System.Object, _
                             ByVal e As System.EventArgs) Handles MyTimer.Elapsed

        ' In long-time mode pending partial text does not stop the count, so a line that never
        ' ends still runs out at the guard time.
        If Len(RSInMsg) = 0 Or MyLongTime Then
            'Guard Time

            If MyLongTime Then
                'Nazadnje reagiraj na US in vrni true=ok za modem in radio
                MyCounter = MyCounter + 1

                If MyCounter >= LongWaitValue Then
                    MyCounter = 0
                    If MyDir Then
                        RaiseEvent NewDataReceived2(-1, "NO ANSWER")
                    Else
                        RaiseEvent NewDataReceived1(-1, "NO ANSWER")
                    End If
                Else
                    ' AutoReset is off, so each elapse must re-arm the timer to keep counting
                    ' toward the guard time.
                    MyTimer.Start()
                End If 'MyCounter>=LongWaitValue (MyTimer no longer reactivated)
            Else

                ' Without long-time mode, a single Tau interval with no pending text ends the
                ' wait.
                If MyDir Then
                    RaiseEvent NewDataReceived2(-1, "NO ANSWER")
                Else
                    RaiseEvent NewDataReceived1(-1, "NO ANSWER")
                End If

            End If
        Else

            ' Without long-time mode, pending partial text re-arms the timer for the rest of its line.
            MyTimer.Start()
        End If


    End Sub
End Class
