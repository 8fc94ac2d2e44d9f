' Runs the chat window on the stand-ins: COM1 and COM2 in the folder SCOMM_PORTS names are the two
' ends of one null-modem cable, and the far end is played on COM2.
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Folder holding the port files; WriteLines, Lines and Dispose all build paths from it, so
    ''' every test needs SCOMM_PORTS to be set.
    ''' </summary>
    Private Shared ReadOnly Ports As String = Environment.GetEnvironmentVariable("SCOMM_PORTS")
    ''' <summary>
    ''' FromOle takes BGR order, but 808080 reads the same either way and gives RGB 128,128,128;
    ''' tests compare it with ToArgb because a colour built this way and a named colour can hold the
    ''' same value yet not be Equal.
    ''' </summary>
    Private Shared ReadOnly Grey As Color = ColorTranslator.FromOle(&H808080)
    ''' <summary>
    ''' Kept in a field rather than a local so Dispose can close the far end even when an assertion
    ''' fails part way.
    ''' </summary>
    Private Far As SCommLib.SComm

    Public Sub Dispose() Implements IDisposable.Dispose
        ' ToList copies the list first, because closing a form removes it from OpenForms while the
        ' loop runs.
        For Each form As Form In Application.OpenForms.Cast(Of Form)().ToList()
            form.Close()
        Next
        If Far IsNot Nothing Then Far.PortOpen = False
        ' Only files with an extension, such as COM1.in and COM1.out, are deleted, so the
        ' extensionless COM entries survive and each test starts with no line state left over.
        For Each file As String In Directory.GetFiles(Ports, "COM*").Where(AddressOf Path.HasExtension)
            IO.File.Delete(file)
        Next
    End Sub

    Private Shared Function ShowForm() As Form1
        Dim form As New Form1()
        form.Show()
        ' Lets the form handle its pending load and paint messages before the test touches it.
        Application.DoEvents()
        Return form
    End Function

    Private Shared Function OpenPort() As Form1
        Dim form As Form1 = ShowForm()
        ' Index 1 is the COM1 entry, the near end of the cable.
        form.cboPorts.SelectedIndex = 1
        form.btnOpenPort.PerformClick()
        Assert.True(form.SComm1.PortOpen)
        Return form
    End Function

    Private Function OpenFar() As SCommLib.SComm
        Far = New SCommLib.SComm()
        Far.CommPort = 2
        Far.PortOpen = True
        Return Far
    End Function

    Private Shared Sub Wait(done As Func(Of Boolean))
        ' Polls every 10 ms for up to three seconds while pumping messages, then asserts once more
        ' so a timeout fails the test.
        Dim until As Date = Date.Now.AddSeconds(3)
        While Not done() AndAlso Date.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Assert.True(done())
    End Sub

    Private Shared Sub WriteLines(file As String, text As String)
        ' Overwrites the whole file, so the text written is the complete line state, not an
        ' addition to it.
        IO.File.WriteAllText(Path.Combine(Ports, file), text)
    End Sub

    Private Shared Function Lines(port As Integer) As String
        ' Reads what the port raised, such as "DTR RTS"; Trim drops surrounding whitespace so an
        ' empty file compares equal to "".
        Return IO.File.ReadAllText(Path.Combine(Ports, "COM" & port & ".out")).Trim()
    End Function

    ''' <summary>Runs the action and returns the text of the message box it shows, closing the box.</summary>
    Private Shared Function Answer(action As Action) As String
        Dim text As String = Nothing
        ' The timer must start before the action, because a modal message box blocks the action
        ' until it closes; the box's own message loop still fires Tick, which reads the text and
        ' closes the box. If no box appears, the result stays Nothing.
        Dim timer As New Timer()
        timer.Interval = 100
        AddHandler timer.Tick,
            Sub()
                For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                    ' Reads the box text from its private msgbox_text field by reflection.
                    text = CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                    box.Close()
                Next
            End Sub
        timer.Start()
        action()
        timer.Dispose()
        Return text
    End Function

    Private Shared Sub Press(control As Control, key As Keys)
        ' OnKeyUp is protected, so reflection is the only way to raise KeyUp on a control from
        ' outside it.
        GetType(Control).GetMethod("OnKeyUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {New KeyEventArgs(key)})
    End Sub

    <Fact>
    Public Sub P1_Start()
        Dim form As Form1 = ShowForm()
        Assert.Equal("Simple Chat Program", form.Text)
        ' One placeholder entry plus ten ports.
        Assert.Equal(11, form.cboPorts.Items.Count)
        Assert.Equal("Select a Com Port", form.cboPorts.Items(0))
        Assert.EndsWith("(COM1)", CStr(form.cboPorts.Items(1)))
        Assert.EndsWith("(COM2)", CStr(form.cboPorts.Items(2)))
        Assert.Equal("Com3", form.cboPorts.Items(3))
        Assert.Equal(0, form.cboPorts.SelectedIndex)
        ' The about window is expected to appear on its own shortly after the form is shown.
        Wait(Function() Application.OpenForms.OfType(Of SCommLib.frmAbout)().Any())
    End Sub

    <Fact>
    Public Sub P2_OpenThePort()
        WriteLines("COM1.in", "CTS")
        Dim form As Form1 = ShowForm()
        Assert.Equal("You must select a valid port", Answer(AddressOf form.btnOpenPort.PerformClick))
        ' Index 5 is expected to fail to open, leaving the open light red and the list still
        ' enabled.
        form.cboPorts.SelectedIndex = 5
        Assert.StartsWith("Error", Answer(AddressOf form.btnOpenPort.PerformClick))
        Assert.Equal(Color.Red, form.txtPortOpenLED.BackColor)
        Assert.True(form.cboPorts.Enabled)
        form.cboPorts.SelectedIndex = 1
        form.btnOpenPort.PerformClick()
        Assert.True(form.SComm1.PortOpen)
        Assert.Equal("9600,n,8,1", form.SComm1.Settings)
        Assert.Equal(1, form.SComm1.RThreshold)
        ' Opening is expected to raise DTR and RTS on COM1.
        Assert.Equal("DTR RTS", Lines(1))
        Assert.Equal(Color.Green, form.txtPortOpenLED.BackColor)
        Assert.Equal(Color.GreenYellow, form.txtCtsLED.BackColor)
        Assert.Equal(Color.White, form.txtDsrLED.BackColor)
        Assert.Equal(Color.White, form.txtDcdLED.BackColor)
        Assert.False(form.cboPorts.Enabled)
        Assert.Equal("Port is already open - using Com1", Answer(AddressOf form.btnOpenPort.PerformClick))
    End Sub

    <Fact>
    Public Sub P3_Send()
        Dim form As Form1 = OpenPort()
        Dim far As SCommLib.SComm = OpenFar()
        ' What the Enter key leaves in the box is in the text when KeyUp comes.
        form.txtMsg.Text = "hello" & vbCrLf
        Press(form.txtMsg, Keys.Enter)
        ' Nine characters: "hello" (5), the CRLF typed in the box (2) and the CRLF appended on
        ' send (2).
        Wait(Function() far.InBufferCount = 9)
        Assert.Equal("hello" & vbCrLf & vbCrLf, far.Input)
        Assert.Contains("hello", form.txtHistory.Text)
        Assert.Equal("", form.txtMsg.Text)
        form.chkTxOnEnter.Checked = False
        form.txtMsg.Text = "there"
        form.btnSendData.PerformClick()
        ' "there" (5) has no typed CRLF, so the appended CRLF brings it to 7 and the extra pair to
        ' 9.
        Wait(Function() far.InBufferCount = 9)
        Assert.Equal("there" & vbCrLf & vbCrLf, far.Input)
        form.btnClosePort.PerformClick()
        Assert.Equal("Can't send data because the port is not open", Answer(AddressOf form.btnSendData.PerformClick))
    End Sub

    <Fact>
    Public Sub P4_Receive()
        Dim form As Form1 = OpenPort()
        OpenFar().Output = "ping"
        Wait(Function() form.txtHistory.Text.EndsWith("ping"))
        Assert.Equal(Color.Green, form.txtRxLED.BackColor)
        ' Selects just the last four characters, the received "ping", to read their colour.
        form.txtHistory.Select(form.txtHistory.TextLength - 4, 4)
        Assert.Equal(Color.Green.ToArgb(), form.txtHistory.SelectionColor.ToArgb())
        ' The receive light is expected to fade back to grey after a short while.
        Wait(Function() form.txtRxLED.BackColor.ToArgb() = Grey.ToArgb())
    End Sub

    <Fact>
    Public Sub P5_LineLights()
        Dim form As Form1 = OpenPort()
        Dim lights As TextBox() = {form.txtCtsLED, form.txtDsrLED, form.txtDcdLED}
        Dim words As String() = {"CTS", "DSR", "DCD"}
        For i As Integer = 0 To 2
            ' Each word is written alone, so the previous line drops; its light should fall back
            ' to grey.
            WriteLines("COM1.in", words(i))
            Dim light As TextBox = lights(i)
            Wait(Function() light.BackColor = Color.Red)
            If i > 0 Then Assert.Equal(Grey.ToArgb(), lights(i - 1).BackColor.ToArgb())
        Next
        ' An empty file drops every line, so the last red light, DCD, should go grey.
        WriteLines("COM1.in", "")
        Wait(Function() form.txtDcdLED.BackColor.ToArgb() = Grey.ToArgb())
    End Sub

    <Fact>
    Public Sub P6_SendOnEnter()
        Dim form As Form1 = ShowForm()
        Assert.False(form.btnSendData.Enabled)
        form.chkTxOnEnter.Checked = False
        Assert.True(form.btnSendData.Enabled)
        form.chkTxOnEnter.Checked = True
        Assert.False(form.btnSendData.Enabled)
    End Sub

    <Fact>
    Public Sub P7_Close()
        WriteLines("COM1.in", "CTS DSR DCD")
        Dim form As Form1 = OpenPort()
        form.btnClosePort.PerformClick()
        Assert.False(form.SComm1.PortOpen)
        ' Closing is expected to lower DTR and RTS, leaving the output file empty.
        Assert.Equal("", Lines(1))
        For Each light As TextBox In {form.txtCtsLED, form.txtDsrLED, form.txtDcdLED, form.txtPortOpenLED}
            Assert.Equal(Grey.ToArgb(), light.BackColor.ToArgb())
        Next
        Assert.True(form.cboPorts.Enabled)
        Assert.Equal("Can't close the port because it's not open", Answer(AddressOf form.btnClosePort.PerformClick))
        ' The list still selects COM1, so reopening needs no new selection.
        form.btnOpenPort.PerformClick()
        Assert.Equal("DTR RTS", Lines(1))
        ' Closing the form is expected to close the port as well.
        form.Close()
        Assert.False(form.SComm1.PortOpen)
        Assert.Equal("", Lines(1))
    End Sub
End Class
