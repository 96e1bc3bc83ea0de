' Tests of the form's own code on a midaVo form that is never shown and whose timer is off, so
' that no port is scanned.
Public Class FormTests
    Private Shared Function NewForm() As Global.midaVo.midaVo
        Dim form As New Global.midaVo.midaVo()
        ' With tim off, the tests drive the form only through direct calls.
        form.tim.Enabled = False
        Return form
    End Function

    ''' <summary>
    ''' For example, +12.345E+3 OHMS shows 12.345 with kΩ; DC units put DC on a second line; the
    ''' unknown unit XYZ is shown unchanged; an empty unit leaves both labels empty.
    ''' </summary>
    <Theory>
    <InlineData("+1.2345E+0 VDC", "1.2345", "V " & vbCrLf & "DC")>
    <InlineData("-60.000E+0 HZ", "-60.000", "Hz ")>
    <InlineData("+12.345E+3 OHMS", "12.345", "kΩ ")>
    <InlineData("+1.2345E-6 ADC", "1.2345", "µA " & vbCrLf & "DC")>
    <InlineData("+1.0000E+0 XYZ", "1.0000", "XYZ")>
    <InlineData("+9.9999E+9 OHMS", "0@.", "MΩ ")>
    <InlineData("+9.9999E+9 VDC", "0@.", "mV " & vbCrLf & "DC")>
    <InlineData("+1.2E+0 ", "", "")>
    Public Sub SetValUnitShowsValueAndUnit(raw As String, value As String, unit As String)
        Using form = NewForm()
            form.SetValUnit(1, raw)
            Assert.Equal(value, form.lblValue1.Text)
            Assert.Equal(unit, form.lblUnit1.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SetValUnitKeepsRawValuesAndFillsTheDisplayItIsGiven()
        Using form = NewForm()
            ' Displays 1 and 2 are filled independently, and each keeps its raw value and unit,
            ' split at the space.
            form.SetValUnit(1, "+1.2345E+0 VDC")
            form.SetValUnit(2, "+60.000E+0 HZ")
            Assert.Equal("+1.2345E+0", form.VAL1RAW)
            Assert.Equal("VDC", form.UNIT1RAW)
            Assert.Equal("1.2345", form.lblValue1.Text)
            Assert.Equal("+60.000E+0", form.VAL2RAW)
            Assert.Equal("HZ", form.UNIT2RAW)
            Assert.Equal("60.000", form.lblValue2.Text)
            Assert.Equal("Hz ", form.lblUnit2.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ResizeScalesTheValueLabel()
        Using form = NewForm()
            ' Starts from a known 800-wide client area, so the next change has a fixed baseline.
            form.ClientSize = New Size(800, 400)
            ' Widening by 112 pixels at the same height gives a label of about 820 by 328; the
            ' ranges allow one pixel of rounding.
            form.ClientSize = New Size(912, 400)
            Assert.InRange(form.lblValue1.Width, 819, 821)
            Assert.InRange(form.lblValue1.Height, 327, 329)
            ' Wider but shorter, 1200 by 300, gives a smaller label of about 623 by 249.
            form.ClientSize = New Size(1200, 300)
            Assert.InRange(form.lblValue1.Height, 248, 250)
            Assert.InRange(form.lblValue1.Width, 621, 624)
            ' A request for 300 by 200 leaves the form at 450 by 250.
            form.Size = New Size(300, 200)
            Assert.Equal(New Size(450, 250), form.Size)
        End Using
    End Sub

    <Fact>
    Public Sub ClickOnAReadingOpensAboutCentredOnTheForm()
        Using form = NewForm()
            form.Location = New Point(100, 100)
            Dim about = ClickAndFindAbout(form)
            Assert.True(about.Visible)
            ' Centres are compared within one pixel, because halving odd widths can round.
            Assert.InRange(about.Left + about.Width / 2 - (form.Left + form.Width / 2), -1, 1)
            Assert.InRange(about.Top + about.Height / 2 - (form.Top + form.Height / 2), -1, 1)
            about.btnOK.PerformClick()
            Assert.False(about.Visible)

            ' Opened again after it was closed, and kept on the screen when the form is not.
            form.Location = New Point(-2000, -2000)
            about = ClickAndFindAbout(form)
            Assert.True(about.Visible)
            Assert.Equal(New Point(0, 0), about.Location)
            about.Close()
        End Using
    End Sub

    Private Shared Function ClickAndFindAbout(form As Global.midaVo.midaVo) As Global.midaVo.mdAbout
        ' OnClick is protected, so reflection raises the label's Click the way a user click would,
        ' without the form being shown.
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
            Invoke(form.lblValue1, {EventArgs.Empty})
        ' Single fails if more than one undisposed About dialog is owned, so an earlier closed
        ' dialog must not count.
        Return form.OwnedForms.OfType(Of Global.midaVo.mdAbout)().Single(Function(f) Not f.IsDisposed)
    End Function
End Class
