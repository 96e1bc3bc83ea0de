' Reads measurements from a serial-port instrument and shows them as two scaled readouts on this
' form. A timer tick either runs Connect, which probes each port with an identification query
' until a reply is recognised, or runs ReadStream, which collects bytes, splits them into lines
' with GetSentence, and sends each value field to SetValUnit. MODEL is the shared state that links
' these steps: Disconnect clears it, and an empty MODEL makes the next tick reconnect. When
' logging is on, raw bytes go to a .log file and each parsed reading goes to a .csv file, both
' named by the connect time.
Imports System.Text
Imports System.IO.Ports
Public Class midaVo
    ''' <summary>
    ''' Decoded text that has been received but not yet consumed. GetSentence removes one line at a
    ''' time from its front.
    ''' </summary>
    Public sInputBuffer As String
    Public Sentence As String
    Public sOutputFile As String
    Public comPort As String
    Public MODEL As String
    ''' <summary>
    ''' The raw value and unit text for each readout are kept here so they can be written to the CSV
    ''' next to the formatted label text.
    ''' </summary>
    Public VAL1RAW As String
    Public UNIT1RAW As String
    Public VAL2RAW As String
    Public UNIT2RAW As String
    ''' <summary>
    ''' The settings given here are only initial values, because Connect sets every port property
    ''' again before each Open.
    ''' </summary>
    Dim WithEvents ioSerialPort As New SerialPort("COM10", 9600, Parity.None, 8, StopBits.One)
    Dim encode As Encoding
    Dim cmdCom As String = ""
    Dim Logging As Boolean

    Private Sub midaVo_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Logging = True
        ' Arguments are upper-cased and trimmed, and one leading slash or dash is removed. An
        ' argument starting with COM fixes the port, N turns off logging, and D switches to the
        ' dark colour scheme.
        For Each StrArg As String In My.Application.CommandLineArgs
            Dim Arg = Trim(UCase(StrArg))
            If Arg <> "" Then
                If Arg.StartsWith("/") Or Arg.StartsWith("-") Then Arg = Trim(Arg.Substring(1))
            End If
            If Arg.StartsWith("COM") Then : cmdCom = Arg
            ElseIf Arg.StartsWith("N") Then : Logging = False
            ElseIf Arg.StartsWith("D") Then
                BackColor = Color.Black
                lblUnit1.ForeColor = Color.FromArgb(0, 255, 176)
                lblUnit2.ForeColor = Color.FromArgb(0, 255, 176)
                lblValue1.ForeColor = Color.FromArgb(0, 255, 176)
                lblValue2.ForeColor = Color.FromArgb(0, 255, 176)
            End If
        Next
        If cmdCom <> "" Then
            If cmdCom.StartsWith("/") Or cmdCom.StartsWith("-") Then cmdCom = Trim(cmdCom.Substring(1))
        End If

        ' Puts the placeholder text into the labels and makes sure no port is open before the
        ' first tick.
        Disconnect()
    End Sub
    Private Sub tim_Tick(sender As Object, e As EventArgs) Handles tim.Tick
        ' An empty MODEL means no instrument has answered yet, so the tick tries to connect
        ' instead of reading.
        If MODEL = "" Then Connect() Else ReadStream()
    End Sub
    Private Sub Connect()
        ' The timer is stopped so that ticks cannot re-enter Connect while it sleeps and polls the
        ' ports. It is started again at the end, whether or not a port answered.
        tim.Enabled = False
        sOutputFile = "midaVo_" & DateTime.Now.ToString("yyyyMMdd-HHmmss")
        MODEL = ""
        encode = Encoding.GetEncoding(28591)
        Dim COMs() As String
        If cmdCom = "" Then
            COMs = SerialPort.GetPortNames()
        Else
            COMs = {cmdCom}
        End If

        Dim header As String
        ' Each candidate port is opened and given the identification query. It is then polled 50
        ' times at 10 ms intervals. The first port whose reply sets MODEL is kept, and any other
        ' port is closed again.
        For Each aCOM As String In COMs
            Text = "midaVo - Connecting... (" & aCOM & ")"
            Try
                If ioSerialPort.IsOpen Then Me.Disconnect()
                With Me.ioSerialPort
                    .PortName = aCOM
                    .BaudRate = 9600
                    .Parity = Parity.None
                    .DataBits = 8
                    .StopBits = StopBits.One
                    .Encoding = encode
                    .DtrEnable = False
                    .Handshake = Handshake.None
                    .RtsEnable = False
                    .WriteTimeout = 200
                    .Open()
                    Wait(100)
                    .WriteLine("*IDN?")
                    For i As Integer = 1 To 50
                        Wait(10)
                        ReadStream()
                        If MODEL <> "" Then Exit For
                    Next
                    If MODEL <> "" Then
                        .WriteLine("FORMAT 2")
                        Text = "midaVo (" & aCOM & ")  " & MODEL
                        If Logging Then
                            header = "YYYYMMDD,HHmmss.mmm,Raw Value1,Raw Unit1,Value1,Unit1," &
                                "Raw Value2,Raw Unit2,Value2,Unit2" & vbCrLf
                            ' The header is written with append set to False, so each connection
                            ' starts a new CSV file.
                            My.Computer.FileSystem.WriteAllText(sOutputFile & ".csv", header, False)
                        End If
                        Exit For
                    End If
                    Disconnect()
                End With
            Catch ex As Exception
                Disconnect()
            End Try
        Next
        tim.Enabled = True
    End Sub
    Sub Disconnect()

        ' Clearing MODEL here makes tim_Tick call Connect on its next run, so a read failure leads
        ' to reconnection.
        MODEL = ""
        sInputBuffer = ""
        Sentence = ""
        lblValue1.Text = "-----"
        lblUnit1.Text = ""
        lblValue2.Text = "~    "
        lblUnit2.Text = ""
        Text = "midaVo - Connecting..."
        Try
            If ioSerialPort.IsOpen Then ioSerialPort.Close()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub ReadStream()
        Dim iNoOfBytes As Integer
        Try
            If ioSerialPort.IsOpen = False Then
                Me.Disconnect()
            End If
            ioSerialPort.ReadTimeout = 100
            ' Makes number and date formatting on this thread independent of the user's locale.
            System.Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
            iNoOfBytes = ioSerialPort.BytesToRead
            If iNoOfBytes > 0 Then
                Dim bytContent(iNoOfBytes - 1) As Byte
                ioSerialPort.Encoding = encode
                If (ioSerialPort.Read(bytContent, 0, iNoOfBytes)) > 0 Then
                    If Logging Then
                        ' The .log file gets exactly the bytes that were read, appended before any
                        ' decoding or line-ending changes.
                        My.Computer.FileSystem.WriteAllBytes(sOutputFile & ".log", bytContent, True)
                    End If
                    sInputBuffer &= System.Text.Encoding.Default.GetString(bytContent)
                    ' CR LF is replaced first so that a pair becomes one line feed and not two.
                    ' The bare CR that remains is then turned into a line feed.
                    sInputBuffer = sInputBuffer.Replace(vbCrLf, vbLf)
                    sInputBuffer = sInputBuffer.Replace(vbCr, vbLf)
                End If
            End If
        Catch ex As Exception
            Me.Disconnect()
        End Try
        Do While GetSentence()
            ' A line with the identification prefix sets MODEL. A line starting with a sign is
            ' taken as a reading. All other lines are dropped.
            If Sentence.StartsWith("FLUKE") Then
                MODEL = Sentence
            ElseIf Sentence.StartsWith("+") Or Sentence.StartsWith("-") Then
                ' The trailing comma added here means InStr always finds a comma. When there is no
                ' second field, the second SetValUnit call gets an empty string, and its readout
                ' is blanked.
                Sentence = Trim(Sentence) & ", "
                Dim idx As Integer = InStr(Sentence, ",") - 1
                SetValUnit(1, Sentence.Substring(0, idx))
                Sentence = Trim(Sentence.Substring(idx + 1)) & ", "
                idx = InStr(Sentence, ",") - 1
                SetValUnit(2, Sentence.Substring(0, idx))
                If Logging Then
                    Dim LOGLINE As String = DateTime.Now.ToString("yyyyMMdd,HHmmss.fff,") & VAL1RAW & "," & UNIT1RAW &
                        "," & lblValue1.Text & "," & lblUnit1.Text & "," & VAL2RAW & "," & UNIT2RAW & "," & lblValue2.Text & "," & lblUnit2.Text
                    ' The unit labels hold CR LF to show on two lines, so it is removed to keep
                    ' each CSV record on one line.
                    LOGLINE = LOGLINE.Replace(vbCrLf, "")
                    LOGLINE = LOGLINE.Replace("@", "L")
                    My.Computer.FileSystem.WriteAllText(sOutputFile & ".csv", LOGLINE & vbCrLf, True)
                End If
            End If
        Loop
    End Sub
    Private Function GetSentence() As Boolean
        Dim ok As Boolean = False
        If sInputBuffer.Length > 0 Then
            Dim idx As Integer = InStr(sInputBuffer, vbLf)
            If idx > 0 Then
                ' InStr gives the 1-based position of the line feed, so taking idx - 1 characters
                ' drops the line feed, which ReadStream has put in place of each CR LF or bare CR.
                ' For "ABCDE" plus LF, idx is 6 and Sentence is "ABCDE". A line of four characters
                ' or fewer is still removed from the buffer but returns False, which ends the
                ' parsing loop in ReadStream until the next tick.
                Sentence = sInputBuffer.Substring(0, idx - 1)
                ' Substring(idx) starts right after the line feed. When the line feed is the last
                ' character, the buffer is emptied instead.
                If sInputBuffer.Length >= idx + 1 Then
                    sInputBuffer = sInputBuffer.Substring(idx)
                Else
                    sInputBuffer = ""
                End If
                If Sentence.Length > 4 Then ok = True
            End If
        End If
        Return ok
    End Function
    Sub SetValUnit(nr As Integer, raw As String)
        Dim valText As String
        Dim valRaw As String
        Dim unit As String
        Dim unitRaw As String
        ' Fields of eight characters or fewer blank the readout. Longer fields are split at the
        ' first E into mantissa, exponent and unit. For "+1.234E+3 OHMS", idxE is 7, valText is
        ' "+1.234", valRaw is "+1.234E+3", and unitRaw is "OHMS" because the character after the
        ' exponent is skipped.
        If raw.Length > 8 Then
            Dim idxE As Integer = InStr(raw, "E")
            valText = raw.Substring(0, idxE - 1)
            valRaw = raw.Substring(0, idxE + 2)
            unitRaw = raw.Substring(idxE + 3)
            Select Case unitRaw
                Case "VDC" : unit = "V " & vbCrLf & "DC"
                Case "ADC" : unit = "A " & vbCrLf & "DC"
                Case "VAC" : unit = "V " & vbCrLf & "AC"
                Case "AAC" : unit = "A " & vbCrLf & "AC"
                Case "VACDC" : unit = "V " & vbCrLf & "AC+DC"
                Case "AACDC" : unit = "A " & vbCrLf & "AC+DC"
                Case "HZ" : unit = "Hz "
                Case "DB" : unit = "dB "
                Case "OHMS" : unit = "Ω "
                Case Else : unit = unitRaw
            End Select
            ' The two characters after E give the signed exponent, which picks the prefix. In the
            ' example above, "+3" gives 3, so the unit becomes "kΩ ". An exponent of 0 adds no
            ' prefix, and an exponent with no matching case leaves the unit unchanged.
            Select Case Val(raw.Substring(idxE, 2))
                ' An exponent of 9 replaces the value text with "0@.". For OHMS it adds M to the
                ' unit, and for VDC it adds m.
                Case 9 : valText = "0@." : If unitRaw = "OHMS" Then unit = "M" & unit Else If unitRaw = "VDC" Then unit = "m" & unit
                Case 6 : unit = "M" & unit
                Case 3 : unit = "k" & unit
                Case -3 : unit = "m" & unit
                Case -6 : unit = "µ" & unit
                Case -9 : unit = "n" & unit
            End Select
        Else
            valText = ""
            valRaw = ""
            unit = ""
            unitRaw = ""
        End If
        If nr = 1 Then
            ' A leading plus sign is removed for display, and a minus sign is kept.
            If valText.StartsWith("+") Then : lblValue1.Text = valText.Substring(1) : Else : lblValue1.Text = valText : End If
            lblUnit1.Text = unit
            VAL1RAW = valRaw
            UNIT1RAW = unitRaw
        Else
            If valText.StartsWith("+") Then : lblValue2.Text = valText.Substring(1) : Else : lblValue2.Text = valText : End If
            lblUnit2.Text = unit
            VAL2RAW = valRaw
            UNIT2RAW = unitRaw
        End If
    End Sub

    Sub Wait(ByVal ms As Integer)
        ' Sleeps on the calling thread, so the form does not respond to input during the waits in
        ' Connect.
        System.Threading.Thread.Sleep(ms)
    End Sub

    Private Sub midaVo_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        If Me.WindowState <> System.Windows.Forms.FormWindowState.Minimized Then
            ' The form has a minimum size of 450 by 250. The main value label is scaled to the
            ' client area, and the other labels are placed relative to it.
            If Me.Width < 450 Then Me.Width = 450
            If Me.Height < 250 Then Me.Height = 250
            Me.lblValue1.Top = Me.ClientSize.Height * 0.3
            ' Narrow windows size the label by width and wide windows by height, with height
            ' always 0.4 times width. For a client area of 900 by 300 the ratio is 3, so the
            ' height is 249 and the width is about 622. For 800 by 400 the width is 720 and the
            ' height 288.
            If Me.ClientSize.Width / Me.ClientSize.Height < 2.3 Then
                Me.lblValue1.Width = Me.ClientSize.Width * 0.9
                Me.lblValue1.Height = Me.lblValue1.Width * 0.4
            Else
                Me.lblValue1.Height = Me.ClientSize.Height * 0.83
                Me.lblValue1.Width = Me.lblValue1.Height / 0.4
            End If
            ' The label is centred, then moved left by 15 percent of its width, which leaves space
            ' for the unit label placed at 92 percent of its width.
            Me.lblValue1.Left = -Me.lblValue1.Width * 0.15 + (Me.ClientSize.Width - Me.lblValue1.Width) / 2
            Me.lblValue1.Font = New Font(Me.lblValue1.Font.Name, Me.lblValue1.Width * 0.24)
            Me.lblUnit1.Left = Me.lblValue1.Left + Me.lblValue1.Width * 0.92
            Me.lblUnit1.Top = Me.lblValue1.Top + Me.lblValue1.Height * 0.2
            Me.lblUnit1.Width = Me.lblValue1.Width * 0.3
            Me.lblUnit1.Height = Me.lblValue1.Height * 0.6
            lblUnit1.Font = New Font(lblUnit1.Font.Name, Me.lblValue1.Width * 0.045)

            ' The secondary readout is half the size of the main one and sits near the top,
            ' starting at 40 percent of the client width.
            Me.lblValue2.Top = Me.ClientSize.Height * 0.03
            Me.lblValue2.Width = Me.lblValue1.Width * 0.5
            Me.lblValue2.Height = Me.lblValue1.Height * 0.5
            Me.lblValue2.Left = Me.ClientSize.Width * 0.4
            Me.lblValue2.Font = New Font(Me.lblValue2.Font.Name, Me.lblValue2.Width * 0.24)

            Me.lblUnit2.Left = Me.lblValue2.Left + Me.lblValue2.Width * 0.92
            Me.lblUnit2.Top = Me.lblValue2.Top + Me.lblValue2.Height * 0.2
            Me.lblUnit2.Width = Me.lblValue2.Width * 0.3
            Me.lblUnit2.Height = Me.lblValue2.Height * 0.6
            lblUnit2.Font = New Font(lblUnit2.Font.Name, Me.lblValue2.Width * 0.045)
        End If
    End Sub

    Private Sub midaVo_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Closes the port when the form closes.
        Disconnect()
    End Sub

    Private Sub lbl_Click(sender As Object, e As EventArgs) Handles lblValue1.Click, lblUnit2.Click, lblValue2.Click, _
        lblUnit1.Click, MyBase.Click
        ' Shows mdAbout owned by this form and centres it over the form. Each coordinate is
        ' clamped at zero so it cannot open off the top or left edge of the screen.
        mdAbout.Show(Me)
        mdAbout.Location = New Point(Math.Max(Me.Location.X + (Me.Width - mdAbout.Width) / 2, 0), Math.Max(Me.Location.Y + (Me.Height - mdAbout.Height) / 2, 0))
    End Sub

End Class
