' A form hosting two ValidTextBoxes: type a number, then press Enter or Tab away.
Public Class ExampleForm
    Inherits Form

    Private ReadOnly Plain As New ValidTextBox With {.vtMin = 0, .vtMax = 100, .vtDefault = 50, .vtFormat = "0.00", .Top = 10, .Left = 10}
    Private ReadOnly Temperature As New ValidTextBox With {.vtMin = -40, .vtMax = 100, .vtDefault = 20, .vtConv = 123, .vtFormat = "0.0", .vtFormat2 = "0.0", .vtConvIt = True, .Top = 40, .Left = 10}
    Private ReadOnly ValueLabel As New Label With {.Top = 70, .Left = 10, .Width = 260}

    Public Sub New()
        Text = "ValidText example"
        Controls.AddRange(New Control() {Plain, Temperature, ValueLabel})
        AddHandler Plain.vtChanged, AddressOf Changed
        AddHandler Temperature.vtChanged, AddressOf Changed
        ' Set only after both handlers are attached, so vtChanged runs Changed and fills the label
        ' before the form is shown.
        Temperature.vtValue = 20
    End Sub

    Private Sub Changed(ByVal sender As Object)
        ' vtValue holds the stored value, not the converted text the Temperature box displays.
        ValueLabel.Text = "Plain: " & Plain.vtValue & "   Stored °C: " & Temperature.vtValue
    End Sub

    Public Shared Sub Main()
        Application.Run(New ExampleForm)
    End Sub
End Class
