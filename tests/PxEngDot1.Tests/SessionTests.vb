Imports PxEngDot1
Imports Xunit

''' <summary>The TCL starting Test1, the command sentence, the terminal and scripted input.</summary>
Public Class SessionTests

    <Fact>
    Public Sub Test1RunsUntilQuitAndTheSentenceReadsBack()
        ' Test1 upper-cases each line it reads. " Quit " ends it at step 1, so the third line is
        ' never read and no step 2 runs.
        Dim h As New Harness("hello" & vbLf & " Quit " & vbLf & "never read" & vbLf)
        Dim sRead As Object = Nothing
        h.Program.CmdSentence = "RUN BP TEST1"
        h.Program.MainProcess()
        Dim sOut As String = h.Output.ToString
        Assert.Contains("Field(""aaa bbb ccc ddd"", "" "", 3) = ccc", sOut)
        Assert.Contains("DCount(""aaa bbb ccc ddd"", "" "") = 4", sOut)
        Assert.Contains("'HELLO'", sOut)
        Assert.Contains(" at step 1", sOut)
        Assert.DoesNotContain("step 2", sOut)
        Assert.EndsWith("Test1 ends, now returning to TCL" & Environment.NewLine, sOut)
        ' After the run, Sentence and TCLRead both give back the command sentence.
        Assert.Equal("RUN BP TEST1", CStr(Sentence()))
        TCLRead(sRead)
        Assert.Equal("RUN BP TEST1", CStr(sRead))
    End Sub

    <Fact>
    Public Sub TerminalCallsReachThePort()
        Dim h As New Harness("abcdef" & vbLf & "xyz" & vbLf & "Q" & vbLf & "k" & vbLf & "  yes " & vbLf & vbLf & "last" & vbLf)
        Dim s As Object = Nothing
        ' Crt with False writes no newline, and PPrint ends the line.
        Crt("one", False)
        PPrint("two")
        Assert.Equal("onetwo" & Environment.NewLine, h.Output.ToString)
        ' TTag takes column then row counted from 0 and gives a cursor escape counted from 1, so
        ' 4, 2 becomes row 3, column 5.
        Assert.Equal(Chr(27) & "[3;5H", TTag(4, 2))
        ' IInput with a length keeps the first 3 characters and drops the rest of the line. IIn
        ' and IInFor return the code of the first character of the next line.
        IInput(s, 3)
        Assert.Equal("abc", CStr(s))
        IIn(s)
        Assert.Equal(Asc("x"), s)
        Assert.True(IInFor(s, 5))
        Assert.Equal(Asc("Q"), s)
        IInputFor(s, 0, True, 5)
        Assert.Equal("k", CStr(s))
        IInputUT(s)
        Assert.Equal("YES", CStr(s))
        ' An empty line gives Nothing and no error detail.
        IInputUT(s)
        Assert.Null(s)
        Assert.Equal("", CStr(ErrorDetail()))
        IInput(s)
        Assert.Equal("last", CStr(s))
        ' Once input runs out, IInput returns the disconnect marker and drops the port.
        IInput(s)
        Assert.Equal("<&PORT_DISCONNECT>", CStr(s))
        Assert.Null(UserPort)
    End Sub

    <Fact>
    Public Sub ScriptedInputComesBeforeThePort()
        Dim h As New Harness("typed" & vbLf)
        Dim s As Object = Nothing
        ' Lines queued by DData are read before the port, even with no port, and DDataClear drops
        ' any left. With nothing queued and no port, phantom and web batch runs each give "".
        DData("a", "b")
        UserPort = Nothing
        IInput(s)
        Assert.Equal("a", CStr(s))
        IInput(s)
        Assert.Equal("b", CStr(s))
        DData("c")
        DDataClear()
        gbPhantom = True
        IInput(s)
        Assert.Equal("", CStr(s))
        gbPhantom = False
        gbWebBatch = True
        IInput(s)
        Assert.Equal("", CStr(s))
        gbWebBatch = False
        UserPort = h.Port
        IInput(s)
        Assert.Equal("typed", CStr(s))
    End Sub

    <Fact>
    Public Sub SStopRaises900AndDropsThePort()
        ' SStop raises error 900 with its arguments in the message and drops the port.
        Dim h As New Harness
        Try
            SStop("X", "Y")
            Assert.Fail("SStop returned")
        Catch ex As Exception
            Assert.Equal(900, Err.Number)
            Assert.Equal("SSTOP X, Y, in VAR app for return to TCL", ex.Message)
        End Try
        Assert.Null(UserPort)
    End Sub

End Class
