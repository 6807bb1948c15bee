Public Class Form2
    'the connection type set by Form1:
    '0=Local RS, 1=Remote RS via CSD, 2=Remote RS via GPRS, 3=work offline
    Public ConnectionType As UShort

    'the open link that Form1 hands on in Tag (none when offline)
    Private WithEvents MyCom As RS232

    Private Sub Form2_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim LinkName() As String = {"Local RS", "Remote CSD", "Remote GPRS", "Work offline"}
        Me.Text = LinkName(ConnectionType)

        If ConnectionType < 3 Then
            'from now on the replies come here and no longer to Form1
            MyCom = CType(Tag, RS232)
            MyCom.Direction = True
            Me.Text = Me.Text & " " & MyCom.MyPortName
        Else
            'no port: nothing to send
            TextBox1.Enabled = False
            Button1.Enabled = False
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        MyCom.SendMessage(TextBox1.Text & vbCr & vbLf)
    End Sub

    Private Sub MyComDataReceived(ByVal value As Short, ByVal RcvMsg As String) Handles MyCom.NewDataReceived2
        Invoke(New Action(Of String)(AddressOf AddReply), value & " " & RcvMsg)
    End Sub

    Private Sub AddReply(ByVal Reply As String)
        ListBox1.Items.Add(Reply)
    End Sub
End Class
