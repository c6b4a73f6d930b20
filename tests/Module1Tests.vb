''' <summary>
''' Checks the shared text helpers against worked inputs: sprintf and CFormatting with C-style
''' patterns, XMLEnclose and XMLTag as a write and read pair, the string cutters and templates, and
''' U2D's line-ending rewrite of a file. StringTake and XMLTag change the string variable they are
''' given, so the tests also check what is left in it.
''' </summary>
Public Class Module1Tests
    <Fact>
    Sub SprintfFormatsLikeC()
        Assert.Equal("Gain reduction (41)", sprintf("Gain reduction (%d)", 41))
        ' Each field pads on its own: 2 becomes 00002, 2 becomes 02 and 20 becomes 020.
        Assert.Equal("0000202020", sprintf("%05d%02d%03d", 2, 2, 20))
        Assert.Equal("-1.50 MHz", sprintf("%4.2f MHz", -1.5))
        Assert.Equal("0x1f and 17", sprintf("%#x and %o", 31, 15))
        ' The \t in the pattern becomes a real tab, which is replaced by a space here for the
        ' comparison.
        Assert.Equal("a  b", sprintf("%s\tb", "a ").Replace(vbTab, " "))
        Assert.Equal("no field", sprintf("no field", 1))
        ' Plain fields: the sign of a negative number, hex, and six places for a width alone.
        Assert.Equal("-5 1f", sprintf("%d %x", -5, 31))
        Assert.Equal("    2.500000", sprintf("%12f", 2.5))
    End Sub

    <Fact>
    Sub XmlTagsReadWhatXmlEncloseWrites()
        ' The VB literals hold a doubled backslash and a backslash followed by n. XMLTag gives
        ' them back as one backslash and a line feed.
        Dim s As String = XMLEnclose("C:\\data", "path") & XMLEnclose("1\n2", "text")
        Assert.Equal("C:\data", XMLTag(s, "path"))
        ' With discard, the text after the end tag is kept for the next read.
        Assert.Equal("1" & vbLf & "2", XMLTag(s, "text"))
        Assert.Equal("", s)
        Assert.Equal("", XMLTag("<a>1</a>", "b", False))
        Assert.Throws(Of ArgumentException)(Sub() XMLTag("<a>1", "a", False))
    End Sub

    <Fact>
    Sub StringHelpersFollowTheirRules()
        Dim l As String = "ABCDEF"
        Assert.Equal("ABC", StringTake(l, 3))
        Assert.Equal("DEF", l)
        ' Only letters count, so a1b-c gives a and b.
        Assert.Equal("ab", StringFirstLetters("a1b-c", 2))
        Assert.Equal("x-y-z", StringReplace("x.y.z", ".", "-"))
        Assert.Equal("Hello World", adjustcase("hello world"))
        Assert.Equal("Report", noperiod("report.txt"))
        Assert.Equal("c", LastSlash("a/b/c"))
        Assert.Equal("frame0012.png", CFormatting("frame%04d.png", 12))
        ' The quoted zeros set the number's width, and the part after the question mark is the
        ' range that StringIterationLimits reads.
        Assert.Equal("img007.png", StringTemplate("img%1""000"".png?1:5", 7))
        Assert.Equal("07.png", StringTemplate("%1""00"".png", 7))
        Assert.Equal({1, 5}, StringIterationLimits("img%1""000"".png?1:5"))
        Assert.Equal("mid", StringBounded("[mid] rest", "[", "]", False))
    End Sub

    <Fact>
    Sub U2DRewritesAFileNamedWithItsFolder()
        Dim file As String = IO.Path.Combine(NewFolder(), "a.txt")
        IO.File.WriteAllText(file, "a" & vbLf & "b" & vbCrLf & "c")
        U2D(file)
        Assert.Equal("a" & vbCrLf & "b" & vbCrLf & "c", IO.File.ReadAllText(file))
    End Sub
End Class
