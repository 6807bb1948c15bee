''' <summary>
''' Drives a serial connection setup form: the user picks a COM port or "Work offline", then a
''' connection method, and for remote methods enters a phone number or IP:Port, which Button1
''' validates before opening the port through the RS232 instance MyCom. Replies arrive through
''' MyComDataReceived, which uses ConnType and the step counter Index to send the next AT command or
''' to give up. ErrorMsg carries the failure text to ErrorHandle, and Beggining resets the controls
''' and Index for a new attempt. On success GoToForm2 hands ConnType and, unless offline, MyCom over
''' to Form2.
''' </summary>
Public Class Form1
    'Define the component

    Dim MyForm2 As New Form2

    Private WithEvents MyCom As New RS232

    ''' <summary>
    ''' Set to 9600 by each ComboBox1 choice and passed to PortOpen; the offline path never sets it
    ''' because it never opens a port.
    ''' </summary>
    Dim MyBaudRate As UInteger
    'this variable is being use to indentify
    'the coneection type as follows:

    '0=Local RS
    '1=Remote RS via CSD
    '2=Remote RS via GPRS
    '3=work offline(no connection)
    Dim ConnType As UShort

    ''' <summary>
    ''' Number of IP segments checked in Button1: the first three must end in "." and the fourth in
    ''' ":".
    ''' </summary>
    Const NUMax As UShort = 4
    ''' <summary>
    ''' Handshake step for CSD and GPRS; it only moves forward on an expected reply value, and
    ''' Beggining resets it to 0 so a new attempt starts from the first step.
    ''' </summary>
    Dim Index As UShort = 0
    Dim NU() As String

    ''' <summary>
    ''' Filled in just before ErrorHandle is invoked, which shows it, so it must be set first.
    ''' </summary>
    Dim ErrorMsg As String = ""

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Fills the port list and puts every control into its starting state.
        Call Beggining()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        'Enable to do any thing if no connection type was selected
        'user wants to work offline

        'Check the Dial Number from the TextBox and se if its ok
        'Check if the dial number out put was right
        If ConnType < 3 Then
            If ConnType = 2 Then
                Dim I As UShort = 1
                Dim PlaceHolder As UShort
                Dim NUString As String
                Dim j As UShort = 1
                Do While j <= NUMax

                    If j < NUMax Then
                        PlaceHolder = InStr(I, TextBox1.Text, ".")
                    Else
                        PlaceHolder = InStr(I, TextBox1.Text, ":")
                    End If
                    If PlaceHolder = 0 Then
                        If System.Windows.Forms.MessageBox.Show("Check the IP number") = Windows.Forms.DialogResult.OK Then
                            TextBox1.Focus()
                            Exit Sub
                        End If
                    End If
                    NUString = Mid(TextBox1.Text, I, PlaceHolder - I)
                    If Not IsNumeric(NUString) OrElse CDbl(NUString) < 0 OrElse CDbl(NUString) > 255 Then
                        If System.Windows.Forms.MessageBox.Show("Check the IP number") = Windows.Forms.DialogResult.OK Then
                            TextBox1.Focus()
                            Exit Sub
                        End If
                    End If
                    I = PlaceHolder + 1
                    j += 1
                Loop
                ' The port is everything after the first ":". It must be present, numeric, and fit
                ' in 0 to 65535. CDbl is used so that values outside that range can still be
                ' compared.
                PlaceHolder = InStr(1, TextBox1.Text, ":")
                NUString = Mid(TextBox1.Text, PlaceHolder + 1)
                If PlaceHolder = 0 Or Len(NUString) = 0 Then
                    If System.Windows.Forms.MessageBox.Show("Check the Port number") = Windows.Forms.DialogResult.OK Then
                        TextBox1.Focus()
                        Exit Sub
                    End If
                Else
                    If (Not IsNumeric(NUString)) OrElse CDbl(NUString) < 0 OrElse CDbl(NUString) > System.UInt16.MaxValue Then
                        If System.Windows.Forms.MessageBox.Show("Check the Port number") = Windows.Forms.DialogResult.OK Then
                            TextBox1.Focus()
                            Exit Sub
                        End If
                    End If
                End If
            End If
            If ConnType = 1 Then 'The length of the telephone dial should be 10 digit
                ' The text must be all digits and at least 10 characters long.
                If (Not IsNumeric(TextBox1.Text)) Or Len(TextBox1.Text) < 10 Then
                    If System.Windows.Forms.MessageBox.Show("Check the tel. number") = Windows.Forms.DialogResult.OK Then
                        TextBox1.Focus()
                        Exit Sub
                    End If
                End If
            End If

            'Try to open com port,shows a message if fails
            Label4.Text = "Connecting..."
            ' Button1 stays disabled while connecting, so a second attempt can't start before this
            ' one ends or is reset.
            Button1.Enabled = False
            Try
                MyCom.PortOpen(CStr(ComboBox2.SelectedItem), MyBaudRate)

                ' These wait settings are raised later for the slower steps: 150 after dialing and
                ' 100 after the GPRS start reply.
                MyCom.LongTime = True
                MyCom.NULongWaitValue = 10

                MyCom.Direction = False

                'to enable user to cancel connection
                Button2.Enabled = True

                'Try to send BASIC AT command
                If ConnType > 0 Then
                    MyCom.Talk = False
                    MyCom.SendMessage("ATE0" & vbCr & vbLf)
                Else
                    MyCom.Talk = True
                    MyCom.SendMessage("TS" & vbCr & vbLf)
                End If

            Catch ex As Exception
                If System.Windows.Forms.MessageBox.Show("Can't open Port " & MyCom.MyPortName, "Port Error!") = Windows.Forms.DialogResult.OK Then
                    ' Running the load handler again calls Beggining, which resets the form and
                    ' reloads the port list.
                    Invoke(New EventHandler(AddressOf Form1_Load))
                End If

            End Try

        Else
            Call GoToForm2()
        End If
    End Sub
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        'Cancel the connection (doesnt seem to work because
        'it takes some secound for the modem to respond
        Try
            ' Before closing the port, a CSD call is hung up with ATH and a GPRS session is shut
            ' with AT+CIPSHUT; the local connection just closes.
            Select Case ConnType
                Case 1
                    MyCom.SendMessage("ATH" & vbCr & vbLf)
                Case 2
                    MyCom.SendMessage("AT+CIPSHUT" & vbCr & vbLf)
            End Select
            MyCom.PortClose()
            Invoke(New EventHandler(AddressOf Beggining))
        Catch ex As Exception
            If System.Windows.Forms.MessageBox.Show(ex.ToString, "Com Port Error") = Windows.Forms.DialogResult.OK Then
                MyCom.PortClose()
                Me.Close()
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Button1 stays disabled for CSD and GPRS until TextBox1_TextChanged sees more than 9
    ''' characters.
    ''' </summary>
    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        'Change the connection type according to selection
        'show or hide components according to selection

        If ComboBox1.SelectedIndex = 0 Then                     'Use Local RS
            Button1.Enabled = True
            TextBox1.Visible = False
            TextBox1.Enabled = False
            ComboBox2.Enabled = True
            ComboBox2.Visible = True
            MyBaudRate = 9600
            ConnType = 0
            NU = {"TS"}
        ElseIf ComboBox1.SelectedIndex = 1 Then                 'Use Remote RS CSD
            Button1.Enabled = False
            TextBox1.Visible = True
            TextBox1.Enabled = True
            TextBox1.Text = ""
            ComboBox2.Enabled = True
            ComboBox2.Visible = True
            Label2.Text = "Enter Dial number"
            MyBaudRate = 9600
            ConnType = 1
        Else                                                    'Use Remote RS GPRS
            Button1.Enabled = False
            TextBox1.Visible = True
            TextBox1.Enabled = True
            TextBox1.Text = ""
            ComboBox2.Enabled = True
            ComboBox2.Visible = True
            Label2.Text = "Enter IP:Port"
            MyBaudRate = 9600
            ConnType = 2
        End If

    End Sub
    ''' <summary>
    ''' Any port choice first resets the controls and shows ComboBox1 for the connection method, so
    ''' Button1 stays off until a method is picked.
    ''' </summary>
    Private Sub ComboBox2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox2.SelectedIndexChanged
        'load the selected comm port
        Label2.Text = ""
        Button1.Enabled = False
        TextBox1.Visible = False
        TextBox1.Enabled = False
        ComboBox1.Enabled = True
        ComboBox1.Visible = True
        ComboBox2.Enabled = True
        ComboBox2.Visible = True

        'if work offline is selected then never go to forst form
        If ComboBox2.SelectedItem = "Work offline" Then
            Button1.Enabled = True
            TextBox1.Visible = False
            TextBox1.Enabled = False
            ComboBox1.Enabled = False
            ComboBox1.Visible = False
            ComboBox2.Enabled = True
            ComboBox2.Visible = True
            ConnType = 3
        Else
            Label1.Text = "Select Communication Method"
        End If

    End Sub
    Private Sub TextBox1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox1.TextChanged
        ' Ten or more characters enable Button1; deleting text never disables it again, so Button1
        ' still validates the input.
        If TextBox1.TextLength > 9 Then
            Button1.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' value is a reply code from RS232 and is compared to the code expected for the current Index
    ''' step. Every UI change here goes through Invoke, and the 50 ms pause comes before each reply
    ''' is handled.
    ''' </summary>
    Private Sub MyComDataReceived(ByVal value As Short, ByVal RcvMsg As String) Handles MyCom.NewDataReceived1
        System.Threading.Thread.Sleep(50)

        If ConnType = 0 Then
            ' The local connection has a single step: reply 10 opens Form2, and anything else
            ' closes the port and reports an error.
            If value = 10 Then
                Invoke(New EventHandler(AddressOf GoToForm2))
            Else
                MyCom.PortClose()
                ErrorMsg = "COM Port problem"
                Invoke(New EventHandler(AddressOf ErrorHandle))
            End If

        End If
        If ConnType = 1 Then
            Select Case Index
                Case 0
                    ' Reply 1 to ATE0 means a modem answered, so the number in TextBox1 is dialed
                    ' with ATD and the wait is lengthened for the call.
                    If value = 1 Then
                        Index += 1
                        MyCom.NULongWaitValue = 150
                        Try
                            MyCom.SendMessage("ATD" & TextBox1.Text & vbCr & vbLf)
                        Catch ex As Exception
                            ErrorMsg = "COM Port problem"
                            Invoke(New EventHandler(AddressOf ErrorHandle))
                        End Try
                    Else
                        MyCom.PortClose()
                        ErrorMsg = "No Modem Found"
                        Invoke(New EventHandler(AddressOf ErrorHandle))

                        Exit Sub
                    End If
                Case 1
                    If value = 5 Then ' OK - connected
                        MyCom.Talk = True
                        Invoke(New EventHandler(AddressOf GoToForm2))
                    Else
                        ErrorMsg = "Can't Connect to Phone"
                        Try
                            MyCom.SendMessage("ATH" & vbCr & vbLf)
                        Catch ex As Exception
                        End Try
                        ' Unlike the other failures, this one ends the whole application with End
                        ' after the message instead of resetting through ErrorHandle.
                        If System.Windows.Forms.MessageBox.Show(ErrorMsg) = Windows.Forms.DialogResult.OK Then
                            End
                        End If
                        Exit Sub

                    End If
            End Select

        End If
        If ConnType = 2 Then
            Dim ConnCMD As String
            Dim ColonPos As UShort
            Select Case Index
                Case 0
                    ConnCMD = ""
                    If value = 1 Then
                        Index += 1
                        ColonPos = InStr(TextBox1.Text, ":")
                        ConnCMD = "AT+CIPSTART=" & Chr(34) & "TCP" & Chr(34) & "," & Chr(34) & Mid(TextBox1.Text, 1, ColonPos - 1) & Chr(34) & "," & Mid(TextBox1.Text, ColonPos + 1, Len(TextBox1.Text) - ColonPos)
                        Try
                            MyCom.SendMessage(ConnCMD & vbCr & vbLf)
                        Catch ex As Exception
                            MyCom.PortClose()

                            ErrorMsg = "COM Port problem"
                            Invoke(New EventHandler(AddressOf ErrorHandle))
                            Exit Sub
                        End Try

                    Else
                        MyCom.PortClose()
                        ErrorMsg = "No Modem Found"
                        Invoke(New EventHandler(AddressOf ErrorHandle))

                        Exit Sub
                    End If
                Case 1

                    ' Reply 1 to CIPSTART moves to step 2 and restarts the RS232 timer with wait
                    ' value 100 for the final reply.
                    If value = 1 Then
                        Index += 1
                        MyCom.NULongWaitValue = 100
                        MyCom.RestartTimer()
                    Else
                        ErrorMsg = "No GPRS"
                        Try
                            MyCom.SendMessage("AT+CIPSHUT" & vbCr & vbLf)
                        Catch ex As Exception
                        End Try
                        MyCom.PortClose()
                        Invoke(New EventHandler(AddressOf ErrorHandle))
                        Exit Sub
                    End If
                Case 2
                    If value = 5 Then ' OK - connected
                        MyCom.Talk = True

                        Invoke(New EventHandler(AddressOf GoToForm2))

                    Else
                        ErrorMsg = "Can't Connect to IP"
                        Try
                            MyCom.SendMessage("AT+CIPSHUT" & vbCr & vbLf)
                        Catch ex As Exception
                        End Try

                        ' The session is shut before the error is shown, and the timer is stopped
                        ' after the message handler has been invoked.
                        Invoke(New EventHandler(AddressOf ErrorHandle))

                        MyCom.EndTimer()
                        Exit Sub
                    End If
            End Select

        End If
    End Sub


    Private Sub GoToForm2()

        'open the second form
        'After Form 1 (Beggining the setup) everything will work just
        'like with local RS
        MyForm2.ConnectionType = ConnType
        ' Only a connection that opened a port passes the RS232 instance through Tag; offline
        ' Form2 gets ConnType 3 and no port.
        If ConnType < 3 Then MyForm2.Tag = MyCom
        MyForm2.Show()
    End Sub
    Private Sub ErrorHandle()

        ' After the message the form is reset, so the user can choose the port and method again.
        If System.Windows.Forms.MessageBox.Show(ErrorMsg) = Windows.Forms.DialogResult.OK Then
            Invoke(New EventHandler(AddressOf Beggining))
        End If

    End Sub
    ''' <summary>
    ''' Safe to call at any point in the handshake: it closes an open port and clears Index before
    ''' rebuilding the controls.
    ''' </summary>
    Private Sub Beggining()
        'set all the component back to normal and colsing the connection if it hangs

        If MyCom.MySerialPort.IsOpen Then
            MyCom.PortClose()
        End If

        Index = 0
        Label1.Text = ""
        Label2.Text = ""
        Button1.Enabled = False
        Button2.Enabled = False
        TextBox1.Visible = False
        TextBox1.Enabled = False
        ComboBox1.Enabled = False
        ComboBox1.Visible = False
        ComboBox2.Enabled = True
        ComboBox2.Visible = True
        ComboBox2.Items.Clear()

        Label4.Text = ""

        ' The port list is rebuilt from the ports present now, with "Work offline" always added
        ' last.
        Dim ComNumber() As String = System.IO.Ports.SerialPort.GetPortNames
        'Search for available Com ports and load them to combo box
        For I As Integer = 0 To ComNumber.Length - 1
            ComboBox2.Items.Add(ComNumber(I))
        Next
        ComboBox2.Items.Add("Work offline")
        Label3.Text = "Select Com port"
        ComboBox2.Select()

    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        ' Errors from closing the port are ignored so that shutdown always goes on.
        Try
            If MyCom.MySerialPort.IsOpen Then
                MyCom.PortClose()
            End If
        Catch ex As Exception
        End Try
        ' End stops the whole application, Form2 included, once this form closes.
        Dispose()
        End
    End Sub
End Class
