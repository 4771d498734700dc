''' <summary>
''' Types key sequences into a freshly loaded calculator by tapping key centres, redrawing before
''' each tap, then returns the outResult field for comparison. The cases cover each operator,
''' clearing, chained sums, overflow and an entry that gives Error.
''' </summary>
Public Class Part005Tests
    ' Key centres in the calculator's layout (40x40 keys, 2 apart): "=" and "C" to the right of the
    ' display, the operators under it, then the digits 0-4 and 5-9.
    Private Shared ReadOnly Keys As New Dictionary(Of Char, Point) From {
        {"="c, New Point(232, 22)}, {"C"c, New Point(232, 64)}, {"."c, New Point(22, 64)}, {"+"c, New Point(64, 64)},
        {"-"c, New Point(106, 64)}, {"x"c, New Point(148, 64)}, {":"c, New Point(190, 64)}}

    Private Shared Function Type(ByVal keysTyped As String) As String
        Dim calc As Object = Host.Load("WMDCalc")
        For Each key As Char In keysTyped
            Host.Draw(calc)
            Dim p As Point
            If Char.IsDigit(key) Then
                Dim d As Integer = AscW(key) - AscW("0"c)
                ' Digit keys sit in two rows of five, 42 apart: d Mod 5 gives the column and d \ 5
                ' the row, so 7 lands at (106, 148).
                p = New Point(22 + (d Mod 5) * 42, 106 + (d \ 5) * 42)
            Else
                p = Keys(key)
            End If
            Host.Tap(calc, p.X, p.Y)
        Next
        Return Host.GetField(calc, "outResult")
    End Function

    <Fact>
    Public Sub SumsTypedOnTheKeys()
        Assert.Equal("3.5", Type("1.5+2="))
        Assert.Equal("10", Type("0+10="))
        Assert.Equal("-6", Type("2-8="))
        Assert.Equal("0.33", Type("1:3="))
        Assert.Equal("12", Type("3x4="))
        Assert.Equal("0", Type("12C"))
        ' 2+3x4 gives 20, so operators apply left to right as typed; a digit typed after = starts
        ' a new sum.
        Assert.Equal("20", Type("2+3x4="))
        Assert.Equal("5", Type("2+3=4+1="))
    End Sub

    <Fact>
    Public Sub LongResultsOverflowAndBadEntriesGiveError()
        Assert.Equal("Overflow", Type("9999999x9999999="))
        Assert.Equal("Error", Type("9999999x9999999=+1="))
    End Sub
End Class
