''' <summary>
''' Numeric text box that keeps a value in base units and shows it either formatted with vtFormat
''' or, when vtConvIt is on, converted by vtConv and formatted with vtFormat2. ValidateIt parses
''' what the user typed, clamps it to the limits, rewrites the text and converts it back to base
''' units. It runs when Enter is pressed or when focus leaves (unless vtNotOnLeave is set), and
''' vtChanged is raised each time. Gaining focus selects all the text, and the first click after
''' that selects it again. vtIsLocked discards every key press.
''' </summary>
Public Class ValidTextBox
    Inherits System.Windows.Forms.TextBox

    ''' <summary>
    ''' Set on Enter and cleared by the next Click, so only the first click after gaining focus
    ''' re-selects the text.
    ''' </summary>
    Dim Entered As Boolean

#Region "Events"
    ''' <summary>
    ''' Raised by the vtValue setter and after each validation, but not when vtConvIt changes.
    ''' </summary>
    Public Event vtChanged(ByVal sender As Object)
#End Region

#Region "Element Properties"
    <System.ComponentModel.Localizable(False)> _
      Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal Value As String)
            MyBase.Text = Value
        End Set
    End Property

    <System.ComponentModel.Description("The actual value, converted if necessary")> _
    Public Property vtValue() As Double
        Get
            ' Blank text reads as 0, whatever the stored value or vtDefault.
            If Text.Trim = "" Then Return 0
            Return TheValue
        End Get
        Set(ByVal Value As Double)
            ' The stored value stays in base units and only the text is converted, e.g. value 10
            ' with vtConv 2.54 and format "0" shows "25".
            TheValue = Value
            If TheConvIt Then
                ' A factor of exactly 123 selects the formula value*9/5+32 instead of multiplying,
                ' e.g. 100 shows as 212.
                If TheConv = 123 Then
                    Text = (Me.TheValue * 9 / 5 + 32).ToString(vtFormat2)
                Else
                    Text = (Me.TheValue * Me.TheConv).ToString(vtFormat2)
                End If
            Else
                Text = Value.ToString(vtFormat)
            End If
            RaiseEvent vtChanged(Me)
        End Set
    End Property

    <System.ComponentModel.Description("The main format")> _
  Public Property vtFormat() As String
        Get
            Return Me.TheFormat
        End Get
        Set(ByVal Value As String)
            ' An empty format becomes "0", so the value is shown rounded to a whole number.
            If Value = "" Then Value = "0"
            Me.TheFormat = Value
        End Set
    End Property

    <System.ComponentModel.Description("The alternate format")> _
     Public Property vtFormat2() As String
        Get
            Return Me.TheFormat2
        End Get
        Set(ByVal Value As String)
            If Value = "" Then Value = "0"
            Me.TheFormat2 = Value
        End Set
    End Property

    <System.ComponentModel.Description("The default value")> _
  Public Property vtDefault() As Double
        Get
            Return Me.TheDefault
        End Get
        Set(ByVal Value As Double)
            Me.TheDefault = Value
        End Set
    End Property

    <System.ComponentModel.Description("The conversion value")> _
Public Property vtConv() As Double
        Get
            Return Me.TheConv
        End Get
        Set(ByVal Value As Double)
            Me.TheConv = Value
        End Set
    End Property

    Public Property vtIsLocked() As Boolean
        Get
            Return TheIsLocked
        End Get
        Set(ByVal Value As Boolean)
            TheIsLocked = Value
        End Set
    End Property

    <System.ComponentModel.Description("The conversion active")> _
Public Property vtConvIt() As Boolean
        Get
            Return TheConvIt
        End Get
        Set(ByVal Value As Boolean)
            TheConvIt = Value
            ' Redraws the current value in the new unit without raising vtChanged.
            If TheConvIt Then
                If TheConv = 123 Then
                    Text = (Me.TheValue * 9 / 5 + 32).ToString(vtFormat2)
                Else
                    Text = (Me.TheValue * Me.TheConv).ToString(vtFormat2)
                End If
            Else
                Text = (Me.TheValue).ToString(vtFormat)
            End If

        End Set
    End Property

    <System.ComponentModel.Description("The minimum value")> _
 Public Property vtMin() As Double
        Get
            Return Me.TheMin
        End Get
        Set(ByVal Value As Double)
            Me.TheMin = Value
        End Set
    End Property

    <System.ComponentModel.Description("The maximum value")> _
Public Property vtMax() As Double
        Get
            Return Me.TheMax
        End Get
        Set(ByVal Value As Double)
            Me.TheMax = Value
        End Set
    End Property

    <System.ComponentModel.Description("Don't do things on leaving the control")> _
 Public Property vtNotOnLeave() As Boolean
        Get
            Return DisallowOnLeave
        End Get
        Set(ByVal Value As Boolean)
            DisallowOnLeave = Value
        End Set
    End Property

    Dim TheFormat As String = "0"
    Dim TheFormat2 As String = "0"
    Dim TheDefault As Double = 0
    Dim TheMin As Double = 0
    Dim TheMax As Double = 100
    Dim TheConv As Double = 1
    Dim TheValue As Double = 0
    Dim DisallowOnLeave As Boolean
    Dim TheConvIt As Boolean
    Dim TheIsLocked As Boolean

#End Region

    Public Sub New()
        MyBase.new()
        InitializeComponent()
    End Sub

    Private Sub ValidTextBox_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Enter
        Entered = True
        SelectAll()
    End Sub

    ''' <summary>
    ''' Works in display units: the limits and the default are converted the same way as the value,
    ''' so clamping matches what the user sees.
    ''' </summary>
    Private Sub ValidateIt()
        Dim Min As Double
        Dim Max As Double
        Dim DisplayDefault As Double
        If TheConvIt Then
            ' A zero factor is permanently replaced by 1, so the division back to base units at
            ' the end never divides by zero.
            If TheConv = 0 Then TheConv = 1
            If TheConv = 123 Then
                Min = Me.TheMin * 9 / 5 + 32
                Max = Me.TheMax * 9 / 5 + 32
                DisplayDefault = Me.TheDefault * 9 / 5 + 32
            Else
                Min = Me.TheMin * Me.TheConv
                Max = Me.TheMax * Me.TheConv
                DisplayDefault = Me.TheDefault * Me.TheConv
            End If
        Else
            Min = Me.TheMin
            Max = Me.TheMax
            DisplayDefault = Me.TheDefault
        End If

        Dim InputText As String = Text
        If InputText.Length = 0 Then
            TheValue = DisplayDefault
        Else
            ' Doubled separators are collapsed and spaces removed before CDbl, which parses using
            ' the current culture; text it cannot parse falls back to the displayed default.
            InputText = Replace(InputText, "..", ".")
            InputText = Replace(InputText, ",,", ",")
            InputText = Replace(InputText, " ", "")
            Try
                Me.TheValue = CDbl(InputText)
                ' E.g. min 0, max 100, factor 2 gives display limits 0 to 200, so typing 250 is
                ' clamped to 200 and stored as 100.
                If TheValue < Min Then
                    TheValue = Min
                ElseIf TheValue > Max Then
                    TheValue = Max
                End If
            Catch
                TheValue = DisplayDefault
            End Try
        End If

        ' The text is rewritten from the clamped display value before that value is converted
        ' back, so the box shows the normalized number.
        If TheConvIt Then
            Text = Me.TheValue.ToString(Me.TheFormat2)
        Else
            Text = Me.TheValue.ToString(Me.TheFormat)
        End If

        ' Inverts the display conversion, e.g. 212 with factor 123 gives back 100.
        If TheConvIt Then
            If TheConv = 123 Then

                TheValue = (TheValue - 32) * 5 / 9
            Else
                TheValue = TheValue / TheConv
            End If
        End If
    End Sub

    Private Sub ValidTextBox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Leave
        ' With vtNotOnLeave set, leaving the box neither validates nor raises vtChanged; pressing
        ' Enter still does both.
        If DisallowOnLeave Then Exit Sub
        ValidateIt()
        RaiseEvent vtChanged(Me)
    End Sub

    Private Sub ValidTextBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        ' While locked, every key press, Enter included, is marked handled and never reaches the
        ' text.
        If TheIsLocked Then
            e.Handled = True
            Exit Sub
        End If
        If e.KeyChar <> ControlChars.Cr Then Exit Sub
        ValidateIt()
        RaiseEvent vtChanged(Me)
        ' Marking the Enter key handled stops it from being processed further as a typed
        ' character.
        e.Handled = True
    End Sub

    Private Sub ValidTextBox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        If Entered = False Then Exit Sub
        Entered = False
        ' A selection the user made with this click is kept; otherwise the whole text is selected.
        If SelectionLength > 0 Then Exit Sub
        SelectAll()
    End Sub
End Class
