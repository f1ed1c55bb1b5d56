Imports PxEngDot1
Imports Xunit

''' <summary>The multivalue wrappers of basPxFunctions and CORRELATIVE_EVAL, as the program joins them.</summary>
Public Class FunctionsTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this Harness resets the shared globals and
    ''' attaches a port before every test.
    ''' </summary>
    Public Sub New()
        Dim h As New Harness
    End Sub

    ''' <summary>
    ''' Col1 and Col2 give the positions of the delimiters around the last Field result. For "b" in
    ''' "aþbþc" they are 2 and 4, and for the last field "c" Col2 is 6, one past the end. A field
    ''' past the end gives "" with both set to 0.
    ''' </summary>
    <Fact>
    Public Sub FieldCountsAndColumns()
        Assert.Equal("b", Field("aþbþc", "þ", 2))
        Assert.Equal(2, Col1())
        Assert.Equal(4, Col2())
        Assert.Equal("c", Field("aþbþc", "þ", 3))
        Assert.Equal(6, Col2())
        Assert.Equal("", Field("a b", " ", 5))
        Assert.Equal(0, Col1())
        Assert.Equal(0, Col2())
        ' DCount of an empty string is 0, not 1, while COUNT counts only the delimiters, so three
        ' values give 2.
        Assert.Equal(0, DCount("", ","))
        Assert.Equal(3, DCount("a,b,c", ","))
        Assert.Equal(2, COUNT("aýbýc", "ý"))
        ' Index takes the second occurrence: "bc" sits at 2 and 5 in "abcabc".
        Assert.Equal(5, Index("abcabc", "bc", 2))
        Assert.Equal(0, Index("abc", "x", 1))
    End Sub

    ''' <summary>
    ''' RReplace, Insert and Dylete take one, two or three positions for an attribute, a value or a
    ''' subvalue. A position of -1 appends, with no leading mark on an empty string, and a position
    ''' past the end pads with empty attributes, so "a" with 3 gives "aþþc".
    ''' </summary>
    <Fact>
    Public Sub ReplaceInsertAndDeleteInTheirForms()
        ' Passed in a variable, attribute 0 is written back as 1, the attribute that was replaced.
        Dim nAttr As Object = 0
        Assert.Equal("xþb", RReplace("aþb", nAttr, "x"))
        Assert.Equal(1, nAttr)
        Assert.Equal("k1", RReplace("", -1, "k1"))
        Assert.Equal("k1þk2", RReplace("k1", -1, "k2"))
        Assert.Equal("aþþc", RReplace("a", 3, "c"))
        Assert.Equal("aþbýX", RReplace("aþbýc", 2, 2, "X"))
        Assert.Equal("aþbýcüs", RReplace("aþbýc", 2, 2, 2, "s"))
        Assert.Equal("aþxþb", Insert("aþb", 2, "x"))
        Assert.Equal("aþxýbýc", Insert("aþbýc", 2, 1, "x"))
        Assert.Equal("aþz", Insert("a", -1, "z"))
        Assert.Equal("aþc", Dylete("aþbþc", 2))
        Assert.Equal("aþcþd", Dylete("aþbýcþd", 2, 1))
        Assert.Equal("aþbþd", Dylete("aþbücþd", 2, 1, 2))
        ' Deleting past the last attribute leaves the string unchanged.
        Assert.Equal("aþb", Dylete("aþb", 5))
    End Sub

    <Fact>
    Public Sub ExtractTakesEachLevel()
        Assert.Equal("b", CStr(Extract("aþbþc", 2)))
        ' Zero value and subvalue positions take the whole attribute.
        Assert.Equal("býcücc", CStr(Extract("aþbýcücc", 2, 0, 0)))
        Assert.Equal("cücc", CStr(Extract("aþbýcücc", 2, 2)))
        Assert.Equal("cc", CStr(Extract("aþbýcücc", 2, 2, 2)))
        Assert.Equal("", CStr(Extract("a", 5)))
    End Sub

    <Fact>
    Public Sub LocateHandsBackThePosition()
        Dim nAt As Integer
        Assert.True(Locate("b", "IN", "aþbþc", "SETTING", nAt))
        Assert.Equal(2, nAt)
        Assert.False(Locate("z", "IN", "aþbþc", "SETTING", nAt))
        ' When the value is absent, nAt is set to 4, one past the three attributes, where the
        ' value would be appended.
        Assert.Equal(4, nAt)
    End Sub

    <Fact>
    Public Sub ConversionsAndUnconvertibleValues()
        Assert.Equal("123.45", CStr(OConv("12345", "MD2")))
        Assert.Equal("12345", CStr(IConv("123.45", "MD2")))
        ' Day 0 of the date conversion is 12/31/1967, and D2 gives a two-digit year.
        Assert.Equal("12/31/1967", CStr(OConv("0", "D4/")))
        Assert.Equal("01/01/68", CStr(OConv("1", "D2/")))
        Assert.Equal("0", CStr(IConv("12/31/1967", "D4/")))
        Assert.Equal("ABC", CStr(OConv("abc", "MCU")))
        Assert.Equal("abc", CStr(OConv("ABC", "MCL")))
        ' Input that a code cannot convert gives "####" both ways, as with month 31. An unknown
        ' code such as ZZ passes the value through.
        Assert.Equal("####", CStr(OConv("x", "MD2")))
        Assert.Equal("####", CStr(IConv("31/31/1967", "D4/")))
        Assert.Equal("abc", CStr(OConv("abc", "ZZ")))
        ' The MV forms convert each value between value marks on its own.
        Assert.Equal("0.1ý0.2", MVOConv("1ý2", "MD1"))
        Assert.Equal("10ý20", MVIConv("1ý2", "MD1"))
    End Sub

    <Fact>
    Public Sub LogicFormatsAndPatterns()
        Assert.Equal(1, NNot(""))
        Assert.Equal(1, NNot("0"))
        Assert.Equal(0, NNot("x"))
        Assert.Equal(1, MCBool("5"))
        Assert.Equal(1, MVBool("10", "GT", "9"))
        ' Against "9x", which is not a number, GT gives 0, and "#" means not equal.
        Assert.Equal(0, MVBool("10", ">", "9x"))
        Assert.Equal(1, MVBool("a", "#", "b"))
        Assert.Equal("5.00", Fmt("5", "R2"))
        Assert.Equal("ab   ", Fmt("ab", "5L"))
        Assert.Equal("   7", Fmt("7", "4R"))
        Assert.True(Matches("12-AB", "2N'-'2A"))
        ' A value mark separates alternative patterns, so "x" fails 3N but matches 0X.
        Assert.True(Matches("x", "3NýX0X"))
        Assert.False(Matches("12A", "3N"))
        Assert.True(Alpha("abc"))
        Assert.False(Alpha("a1"))
    End Sub

    <Fact>
    Public Sub StringsAndMarks()
        ' Each character of the second string maps to the one at the same place in the third. "d"
        ' has no counterpart and is dropped.
        Assert.Equal("xbz", CConvert("abcd", "acd", "xz"))
        Assert.Equal("ababab", CStr(SStr("ab", 3)))
        Assert.Equal(65, Seq("A"))
        Assert.Equal("a^b]c\d", MVW("aþbýcüd"))
        Assert.Equal("aþbýcüd", MVR("a^b]c\d"))
        Assert.Equal(0, Assigned(Nothing))
        Assert.Equal(1, Assigned(""))
        Assert.Equal("", CStr(NullCheck(DBNull.Value)))
        Assert.Equal(1, Num(""))
        Assert.Equal(0, Num("1a"))
        Assert.Equal(1.0, MMod("7", "3"))
        Dim n As Object = "5"
        Assert.InRange(CInt(RRnd(n)), 0, 5)
        ' RRnd leaves its argument as the number 5.0 in place of the string "5".
        Assert.Equal(5.0, n)
    End Sub

    <Fact>
    Public Sub CorrelativesComputeConvertAndChain()
        ' The steps run left to right: 10 + 5 is 15, and times 2 gives 30.
        Assert.Equal("30", CStr(CORRELATIVE_EVAL("x", "CUSTOMA;10;+;5;*;2", "", "", "")))
        Assert.Equal("1ý7", CStr(CORRELATIVE_EVAL("x", "CUSTOMA;1;%;7", "", "", "")))
        Assert.Equal("ABC", CStr(CORRELATIVE_EVAL("abc", "MCU", "", "", "")))
        ' A value mark chains codes, so 2 times 3 gives 6 and MD1 turns it into 0.6. MCU likewise
        ' applies to each value.
        Assert.Equal("0.6", CStr(CORRELATIVE_EVAL("x", "CUSTOMA;2;*;3ýMD1", "", "", "")))
        Assert.Equal("AýB", CStr(CORRELATIVE_EVAL("aýb", "MCU", "", "", "")))
    End Sub

End Class
