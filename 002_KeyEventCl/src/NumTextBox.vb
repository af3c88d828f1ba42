''' <summary>
''' Text box that drops unwanted keystrokes: digits and backspace pass, period and space pass only
''' when AllowPeriod or AllowSpace is set (both start false), and IntValue and DecimalValue parse
''' the current text each time they are read.
''' </summary>
Public Class NumTextBox
    Inherits TextBox

    Private SpaceOK As Boolean = False
    Private PeriodOK As Boolean = False

    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        MyBase.OnKeyPress(e)
        If Char.IsDigit(e.KeyChar) Then Return
        If PeriodOK AndAlso e.KeyChar = "."c Then Return
        If e.KeyChar = vbBack Then Return
        If SpaceOK AndAlso e.KeyChar = " "c Then Return
        ' Marking the event handled keeps every other character out of the text.
        e.Handled = True
    End Sub

    ReadOnly Property IntValue() As Integer
        Get
            ' Parse throws on empty or non-numeric text, and IntValue also throws on text with a
            ' period such as "1.5".
            Return Int32.Parse(Me.Text)
        End Get
    End Property

    ReadOnly Property DecimalValue() As Decimal
        Get
            Return Decimal.Parse(Me.Text)
        End Get
    End Property

    Property AllowSpace() As Boolean
        Get
            Return SpaceOK
        End Get
        Set(ByVal value As Boolean)
            SpaceOK = value
        End Set
    End Property

    Property AllowPeriod() As Boolean
        Get
            Return PeriodOK
        End Get
        Set(ByVal value As Boolean)
            PeriodOK = value
        End Set
    End Property

End Class
