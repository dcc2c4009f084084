' fox and foxORA: word lists, positions, padding, InList and the empty date mask.
Public Class FoxTests
    <Fact> Public Sub PositionsAndWords()
        ' Occurs counts characters: "banana" holds three a's.
        Assert.Equal(3, fox.Occurs("a"c, "banana"))
        ' At is 1-based, and its third argument picks the nth occurrence: "an" sits at 2 and 4,
        ' with no third, which gives 0.
        Assert.Equal(2, fox.At("an", "banana"))
        Assert.Equal(4, fox.At("an", "banana", 2))
        Assert.Equal(0, fox.At("an", "banana", 3))
        ' RAt counts occurrences from the end: the third "a" from the right is at 2, and a missing
        ' or too-rare string gives 0.
        Assert.Equal(4, fox.RAt("an", "banana"))
        Assert.Equal(6, fox.RAt("a", "banana", 1))
        Assert.Equal(2, fox.RAt("a", "banana", 3))
        Assert.Equal(0, fox.RAt("x", "banana", 1))
        Assert.Equal(0, fox.RAt("b", "banana", 2))
        ' GetWordNum keeps the empty word between two commas, while GetWordCount skips empty
        ' words: "a,,b" counts 2 and ",a" counts 1.
        Assert.Equal("a", fox.GetWordNum("a,,b", 1, ","c))
        Assert.Equal("", fox.GetWordNum("a,,b", 2, ","c))
        Assert.Equal("b", fox.GetWordNum("a,,b", 3, ","c))
        Assert.Equal(2L, fox.GetWordCount("a,,b", ","c))
        Assert.Equal(1L, fox.GetWordCount(",a", ","c))
    End Sub

    <Fact> Public Sub PaddingListAndDate()
        ' Padding 2 into 5 puts the odd extra space on the left; input longer than the width comes
        ' back unchanged.
        Assert.Equal("  ab ", fox.PadC("ab", 5))
        Assert.Equal("**ab*", fox.PadC("ab", 5, "*"c))
        Assert.Equal("abc", fox.PadC("abc", 2))
        Assert.Equal("   ab", fox.PadL("ab", 5))
        Assert.Equal("000ab", fox.PadL("ab", 5, "0"c))
        Assert.True(fox.InList(3, 1, 2, 3))
        ' A Long list does not match an Integer 3, so the comparison depends on type as well as
        ' value.
        Assert.False(fox.InList(3, 1L, 2L, 3L))
        Assert.False(fox.InList("x", "a", "b"))
        Assert.Equal("  /  /    ", fox.GetEmptyDate())
    End Sub

    <Fact> Public Sub OraclePositionsAndWords()
        Assert.Equal(3, foxORA.Occurs("a"c, "banana"))
        Assert.Equal(2, foxORA.At("an", "banana"))
        Assert.Equal(4, foxORA.At("an", "banana", 2))
        Assert.Equal(0, foxORA.At("an", "banana", 3))
        Assert.Equal("b", foxORA.GetWordNum("a,,b", 3, ","c))
        Assert.Equal("", foxORA.GetWordNum("a,,b", 2, ","c))
        Assert.Equal(2L, foxORA.GetWordCount("a,,b", ","c))
        Assert.Equal("  /  /    ", foxORA.GetEmptyDate())
    End Sub
End Class
