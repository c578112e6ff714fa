' Reaches the control's handlers as a form does: through OnLeave, OnKeyPress, OnEnter and OnClick.
Public Class TestBox
    Inherits ValidTextBox
    ''' <summary>
    ''' Counts vtChanged raises, so a test can tell actions that report a change from ones that only
    ''' redisplay.
    ''' </summary>
    Public Changes As Integer

    Public Sub New()
        AddHandler vtChanged, Sub(sender) Changes += 1
    End Sub

    Public Sub LeaveBox()
        OnLeave(EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Returns Handled, so a test sees whether the box swallowed the key: a digit is left
    ''' unhandled, while Enter and any key on a locked box are handled.
    ''' </summary>
    Public Function Press(ByVal key As Char) As Boolean
        Dim e As New KeyPressEventArgs(key)
        OnKeyPress(e)
        Return e.Handled
    End Function

    Public Sub EnterBox()
        OnEnter(EventArgs.Empty)
    End Sub

    Public Sub ClickBox()
        OnClick(EventArgs.Empty)
    End Sub
End Class

Public Class ValidTextBoxTests
    Public Sub New()
        ' xUnit builds a new instance for each test, so every test parses and formats with "." as
        ' decimal separator, which expected strings such as "1.50" rely on.
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
    End Sub

    <Fact>
    Public Sub LeaveParsesClampsFormatsAndRaisesChanged()
        Dim box As New TestBox With {.vtFormat = "0.00", .Text = "1..5"}
        box.LeaveBox()
        Assert.Equal("1.50", box.Text)
        Assert.Equal(1.5, box.vtValue)
        Assert.Equal(1, box.Changes)
        ' With no limits set, "1 50" ends at 100.00 and "-3" at 0.00, and each leave raises
        ' vtChanged again.
        box.Text = "1 50"
        box.LeaveBox()
        Assert.Equal("100.00", box.Text)
        box.Text = "-3"
        box.LeaveBox()
        Assert.Equal("0.00", box.Text)
        Assert.Equal(3, box.Changes)
    End Sub

    <Fact>
    Public Sub EnterKeyValidatesAndIsHandled()
        Dim box As New TestBox With {.Text = "250"}
        Assert.False(box.Press("5"c))
        Assert.Equal("250", box.Text)
        Assert.True(box.Press(ControlChars.Cr))
        Assert.Equal("100", box.Text)
        Assert.Equal(1, box.Changes)
    End Sub

    <Fact>
    Public Sub UnparsableTextTakesDefault()
        Dim box As New TestBox With {.vtDefault = 7, .Text = "abc"}
        box.LeaveBox()
        Assert.Equal("7", box.Text)
        Assert.Equal(7, box.vtValue)
    End Sub

    <Fact>
    Public Sub ConversionClampsInDisplayUnitsAndStoresBaseUnits()
        ' With vtConv 2, the typed 250 is in display units and clamps to 200, twice the max of
        ' 100, then is stored as 100.
        Dim box As New TestBox With {.vtConv = 2, .vtFormat2 = "0.0", .vtConvIt = True, .Text = "250"}
        box.LeaveBox()
        Assert.Equal("200.0", box.Text)
        Assert.Equal(100, box.vtValue)
        ' With vtConv 123, 500 clamps to 212, the displayed form of the stored max 100.
        box.vtConv = 123
        box.Text = "500"
        box.LeaveBox()
        Assert.Equal("212.0", box.Text)
        Assert.Equal(100, box.vtValue)
        ' The test expects a zero factor to read back as 1, so text 30 stores 30 unchanged.
        box.vtConv = 0
        box.Text = "30"
        box.LeaveBox()
        Assert.Equal(1, box.vtConv)
        Assert.Equal(30, box.vtValue)
    End Sub

    <Fact>
    Public Sub SettingValueShowsItAndRaisesChanged()
        Dim box As New TestBox
        box.vtValue = 20
        Assert.Equal("20", box.Text)
        box.vtConv = 123
        box.vtConvIt = True
        box.vtValue = 100
        Assert.Equal("212", box.Text)
        Assert.Equal(2, box.Changes)
        ' No leave or Enter happens here, yet vtValue reads 0 for blank text.
        box.Text = " "
        Assert.Equal(0, box.vtValue)
    End Sub

    <Fact>
    Public Sub SwitchingConversionRedisplaysWithoutChanged()
        Dim box As New TestBox With {.vtConv = 2, .Text = "10"}
        box.LeaveBox()
        ' Toggling vtConvIt only redisplays the stored 10, as 20 and then 10, and Changes stays at
        ' the 1 from the leave.
        box.vtConvIt = True
        Assert.Equal("20", box.Text)
        box.vtConvIt = False
        Assert.Equal("10", box.Text)
        Assert.Equal(1, box.Changes)
    End Sub

    <Fact>
    Public Sub LockedBoxSwallowsEveryKey()
        Dim box As New TestBox With {.vtIsLocked = True, .Text = "500"}
        Assert.True(box.Press("1"c))
        Assert.True(box.Press(ControlChars.Cr))
        Assert.Equal("500", box.Text)
        Assert.Equal(0, box.Changes)
    End Sub

    <Fact>
    Public Sub NotOnLeaveSkipsValidation()
        ' With vtNotOnLeave set, leaving keeps out-of-range text and raises nothing; the other
        ' tests show Enter still validates.
        Dim box As New TestBox With {.vtNotOnLeave = True, .Text = "500"}
        box.LeaveBox()
        Assert.Equal("500", box.Text)
        Assert.Equal(0, box.Changes)
    End Sub

    <Fact>
    Public Sub EnterAndFirstClickSelectAll()
        Dim box As New TestBox With {.Text = "12345"}
        box.CreateControl()
        box.EnterBox()
        Assert.Equal(5, box.SelectionLength)
        box.Select(0, 2)
        box.ClickBox()
        Assert.Equal(2, box.SelectionLength)
        ' After a fresh Enter, a click with nothing selected selects all, while the click after it
        ' leaves the caret alone.
        box.EnterBox()
        box.Select(0, 0)
        box.ClickBox()
        Assert.Equal(5, box.SelectionLength)
        box.Select(0, 0)
        box.ClickBox()
        Assert.Equal(0, box.SelectionLength)
    End Sub

    <Fact>
    Public Sub EmptyFormatsShowWholeNumbers()
        ' With both formats empty, 1.5 shows as the whole number 2 but stays stored unrounded, so
        ' converting by 2 shows 3.
        Dim box As New TestBox With {.vtFormat = "", .vtFormat2 = "", .vtConv = 2, .Text = "1..5"}
        box.LeaveBox()
        Assert.Equal("2", box.Text)
        box.vtConvIt = True
        Assert.Equal("3", box.Text)
    End Sub

    <Fact>
    Public Sub EmptyTextTakesDefault()
        Dim box As New TestBox With {.vtDefault = 5, .vtFormat = "0.00", .Text = "42"}
        ' This first Enter commits 42, so the later empty text is replaced by the default rather
        ' than kept.
        box.Press(ControlChars.Cr)
        box.Text = ""
        box.Press(ControlChars.Cr)
        Assert.Equal("5.00", box.Text)
        Assert.Equal(5, box.vtValue)
        ' The default is in stored units: with conversion on, empty text shows 10.0 and stores 5,
        ' replacing the stored 100.
        box = New TestBox With {.vtDefault = 5, .vtConv = 2, .vtFormat2 = "0.0", .vtConvIt = True, .vtValue = 100, .Text = ""}
        box.LeaveBox()
        Assert.Equal("10.0", box.Text)
        Assert.Equal(5, box.vtValue)
    End Sub
End Class
