''' <summary>
''' Checks that Text.Wrap fills lines with words up to the width, cuts longer words into width-sized
''' pieces and breaks at existing line breaks.
''' </summary>
Public Class TextTests

    <Fact>
    Public Sub WrapFillsLinesUpToTheWidth()
        Assert.Equal({"aaa bbb", "ccc"}, Text.Wrap("aaa bbb ccc", 7))
        Assert.Equal({"short"}, Text.Wrap("short", 7))
    End Sub

    <Fact>
    Public Sub WrapCutsWordsLongerThanTheWidth()
        Assert.Equal({"abcd", "efgh", "ij"}, Text.Wrap("abcdefghij", 4))
    End Sub

    <Fact>
    Public Sub WrapBreaksAtLineBreaks()
        Assert.Equal({"one", "two"}, Text.Wrap("one" & vbCrLf & "two", 20))
    End Sub

End Class
