''' <summary>
''' Checks ConsoleFrame's drawing by capturing Show and comparing the rows it prints.
''' </summary>
Public Class ConsoleFrameTests

    Private Shared Function Rows(frame As ConsoleFrame) As String()
        Return Capture(AddressOf frame.Show).Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Public Sub CrossingLinesGiveJunctionCharacters()
        Dim frame As New ConsoleFrame(5, 5)
        frame.AddLineHorizontal(2, False)
        frame.AddLineVertical(1, False)
        frame.AddLineVertical(3, True)

        ' Lines span the whole frame. Row 2 crossing the single line at column 1 gives ┼, and
        ' crossing the double line at column 3 gives ╫.
        Assert.Equal({" │ ║ ", " │ ║ ", "─┼─╫─", " │ ║ ", " │ ║ "}, Rows(frame))
    End Sub

    <Fact>
    Public Sub BorderAndTextAreDrawn()
        Dim frame As New ConsoleFrame(6, 3)
        frame.BorderStyle = ConsoleFrameBorderStyle.Double
        frame.AddText(1, 1, "abcdefg")

        ' Text is cut at the frame width, so "abcdefg" from column 1 keeps five letters over the
        ' right border.
        Assert.Equal({"╔════╗", "║abcde", "╚════╝"}, Rows(frame))
    End Sub

    <Fact>
    Public Sub InsertLinesAndIncreaseHeightCarryVerticalLinesOn()
        Dim frame As New ConsoleFrame(5, 3)
        frame.BorderStyle = ConsoleFrameBorderStyle.Single
        frame.AddLineVertical(2, False)
        frame.AddText(1, 1, "a")

        ' The new rows land below row 1, which keeps "a", so the height is 3 + 2 + 1 = 6.
        frame.InsertLines(1, 2)
        frame.IncreaseHeight(1)

        Assert.Equal(6, frame.Height)
        Assert.Equal({"┌─┬─┐", "│a│ │", "│ │ │", "│ │ │", "│ │ │", "└─┴─┘"}, Rows(frame))
    End Sub

End Class
