''' <summary>
''' A serial terminal form that opens a port chosen from a list, sends typed lines, shows received
''' text and mirrors the modem status lines on coloured indicator boxes. Load fills the port list,
''' the open button configures and opens SComm1, and SendMessage and the OnComm handler then share
''' txtHistory as one log. Each OnComm event ends by starting Timer1, whose tick turns the Tx and Rx
''' indicators gray again and stops the timer, so activity shows as a short flash. Closing the form
''' or pressing the close button shuts the port.
''' </summary>
Public Class Form1
    Dim TextPointer As Integer
    Dim SendData As Boolean
    Dim PCent As Integer
    Dim cboArray() As Integer

    Private Sub Form1_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        cboPorts.Items.Clear()
        ' Entry 0 is a placeholder, so entry i maps to port number i; the open button relies on
        ' this to use SelectedIndex directly as CommPort.
        cboPorts.Items.Add("Select a Com Port")
        Dim portName As String
        Dim i As Integer
        For i = 1 To 10
            portName = SComm1.getPortName(i)
            ' When no name comes back for port i, a generic label is shown instead, keeping the
            ' list at exactly ten ports after the placeholder.
            If portName = "" Then
                cboPorts.Items.Add("Com" & i)
            Else
                cboPorts.Items.Add(portName)
            End If
        Next i
        cboPorts.SelectedIndex = 0
    End Sub
    Private Sub Form1_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        If SComm1.PortOpen Then
            SComm1.PortOpen = False
        End If

    End Sub

    Private Sub btnOpenPort_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnOpenPort.Click
        ' An index below 1 means the placeholder is still selected. Otherwise the index is the
        ' port number, so picking the third port entry opens CommPort 3.
        If cboPorts.SelectedIndex < 1 Then
            System.Windows.Forms.MessageBox.Show("You must select a valid port")
            Exit Sub
        End If

        If SComm1.PortOpen Then
            System.Windows.Forms.MessageBox.Show("Port is already open - using Com" & SComm1.CommPort)
            Exit Sub
        End If

        'erase old stuff
        txtHistory.Text = ""
        txtMsg.Text = ""

        'set port number and settings
        SComm1.CommPort = cboPorts.SelectedIndex
        ' Settings read as baud rate, parity, data bits and stop bits: 9600 baud, no parity, 8
        ' data bits, 1 stop bit.
        SComm1.Settings = "9600,n,8,1"
        'need this or OnComm event won't fire
        SComm1.RThreshold = 1

        'turn on handshaking (dont need event at all if handled by hardware automatically
        SComm1.RTSEnable = True
        SComm1.DTREnable = True

        ' Only the open call and the steps after it go to ErrHandler, so a failed open leaves the
        ' indicator red and the list still enabled.
        On Error GoTo ErrHandler

        SComm1.PortOpen = True

        txtPortOpenLED.BackColor = Color.Green
        ' Reads the current CTS, DSR and CD states right after opening, because OnComm only
        ' reports later changes.
        Call SetAllLEDs()
        ' The list stays locked while the port is open and is unlocked again in
        ' btnClosePort_Click.
        cboPorts.Enabled = False
        Exit Sub
ErrHandler:
        'User probably specified an invalid port number
        MsgBox("Error " & Err.Number & vbNewLine & Err.Description, MsgBoxStyle.Critical, "Comm64 Sample")
        txtPortOpenLED.BackColor = Color.Red

    End Sub

    Private Sub btnClosePort_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnClosePort.Click

        If SComm1.PortOpen Then
            SComm1.PortOpen = False
        Else
            System.Windows.Forms.MessageBox.Show("Can't close the port because it's not open")
        End If

        ' The indicators are reset to gray even when the port was not open.
        txtCtsLED.BackColor = System.Drawing.ColorTranslator.FromOle(&H808080)
        txtDsrLED.BackColor = System.Drawing.ColorTranslator.FromOle(&H808080)
        txtDcdLED.BackColor = System.Drawing.ColorTranslator.FromOle(&H808080)
        txtPortOpenLED.BackColor = System.Drawing.ColorTranslator.FromOle(&H808080)
        cboPorts.Enabled = True

    End Sub

    Private Sub btnSendData_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnSendData.Click
        SendMessage()
    End Sub
    Private Sub SendMessage()
        If SComm1.PortOpen = False Then
            System.Windows.Forms.MessageBox.Show("Can't send data because the port is not open")
            Exit Sub
        End If

        Dim msgStart As Integer
        Dim msg As String
        msgStart = txtHistory.TextLength
        ' Trim strips leading and trailing whitespace, including any line break left by the Enter
        ' key that triggered sending.
        msg = txtMsg.Text.Trim
        txtHistory.AppendText(msg & vbNewLine)
        txtHistory.ScrollToCaret()

        'output the characters to the port
        SComm1.Output = msg & vbNewLine & vbNewLine

        txtMsg.Text = ""
    End Sub
    Private Sub SetAllLEDs()
        ' Holding lines show GreenYellow and idle ones White, which differs from the red and gray
        ' that OnComm uses for later changes.
        If SComm1.CTSHolding Then
            txtCtsLED.BackColor = Color.GreenYellow
        Else
            txtCtsLED.BackColor = Color.White
        End If

        If SComm1.DSRHolding Then
            txtDsrLED.BackColor = Color.GreenYellow
        Else
            txtDsrLED.BackColor = Color.White
        End If

        If SComm1.CDHolding Then
            txtDcdLED.BackColor = Color.GreenYellow
        Else
            txtDcdLED.BackColor = Color.White
        End If

        txtTxLED.BackColor = Color.White
        txtRxLED.BackColor = Color.White
    End Sub

    Private Sub Timer1_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Timer1.Tick
        ' The timer runs once per start: it stops itself here, and OnComm starts it again.
        Timer1.Enabled = False
        txtTxLED.BackColor = System.Drawing.ColorTranslator.FromOle(&H808080)
        txtRxLED.BackColor = System.Drawing.ColorTranslator.FromOle(&H808080)
    End Sub
    Private Sub SComm1_OnComm(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SComm1.OnComm
        Dim msg As String
        Dim msgStart As Integer

        Select Case SComm1.CommEvent
            Case SCommLib.OnCommConstants.comEvReceive     'Receive
                'Read the input buffer and display it to the user
                msg = CStr(SComm1.Input)
                msgStart = txtHistory.TextLength
                txtHistory.AppendText(msg)
                txtHistory.ScrollToCaret()
                ' Received text is coloured green so that it stands apart from the lines sent from
                ' this form.
                txtHistory.Select(msgStart, msgStart + msg.Length)
                txtHistory.SelectionColor = Color.Green

                txtRxLED.BackColor = Color.Green       'Green
            Case SCommLib.OnCommConstants.comEvCTS           'Clear to Send line
                ' A raised line shows red here and a dropped line gray.
                If SComm1.CTSHolding Then
                    'red
                    txtCtsLED.BackColor = Color.Red
                Else
                    'gray
                    txtCtsLED.BackColor = System.Drawing.ColorTranslator.FromOle(&H808080)
                End If
            Case SCommLib.OnCommConstants.comEvDSR           'Data Set Ready line
                If SComm1.DSRHolding Then
                    'red
                    txtDsrLED.BackColor = Color.Red
                Else
                    'gray
                    txtDsrLED.BackColor = System.Drawing.ColorTranslator.FromOle(&H808080)
                End If
            Case SCommLib.OnCommConstants.comEvCD         'Carrier Detect line
                If SComm1.CDHolding Then
                    'red
                    txtDcdLED.BackColor = Color.Red
                Else
                    'gray
                    txtDcdLED.BackColor = System.Drawing.ColorTranslator.FromOle(&H808080)
                End If
        End Select

        ' Runs after every event type, not only receive, so the timer restarts even when no
        ' indicator colour changed.
        Timer1.Enabled = True
    End Sub

    Private Sub txtMsg_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtMsg.KeyUp
        ' KeyValue 13 is Enter. It sends only in Enter mode, which is the mode that disables the
        ' send button.
        If (e.KeyValue = 13) And (chkTxOnEnter.Checked) Then SendMessage()
    End Sub

    Private Sub chkTxOnEnter_CheckedChanged(sender As Object, e As EventArgs) Handles chkTxOnEnter.CheckedChanged
        ' Disabling the button in Enter mode leaves the Enter key as the only way to send.
        If chkTxOnEnter.Checked = True Then
            btnSendData.Enabled = False
        Else
            btnSendData.Enabled = True
        End If
    End Sub
End Class
