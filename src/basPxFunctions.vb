' Wraps a shared interop `Functions` object held in `PxFns`. Almost every routine here passes its
' arguments straight to the matching member of that object, so `PxFns` must be assigned before any
' of them is called. `Assigned`, `NullCheck`, `Num`, `MMod` and `RRnd` compute their results
' locally. `RReplace`, `Dylete`, `Insert` and `Locate` choose which `PxFns` overload to call from
' how many arguments are actually supplied.
Option Strict Off
Option Explicit On
Imports System.Math
Imports ADODB
Imports Scripting



Friend Module basPxFunctions
    ''' <summary>
    ''' Shared by every forwarding routine. While it is Nothing, each of those calls throws a
    ''' NullReferenceException.
    ''' </summary>
    Public PxFns As interop.pixieengine.Functions

    Function Assigned(ByRef v)
        ' Returns the integers 0 or 1, not a Boolean. `DBNull` is not Nothing, so it counts as
        ' assigned.
        If IsNothing(v) Then ' was checking for '<undefined>'
            Assigned = 0 'NO
        Else
            Assigned = 1 'YES
        End If
    End Function

    Function NullCheck(ByRef v)
        ' Only `DBNull` is mapped to an empty string. Nothing and every other value come back
        ' unchanged.
        If IsDBNull(v) Then
            NullCheck = ""
        Else
            NullCheck = v
        End If
    End Function

    ' ******  Formerly located in basPxSort; consolidated in basPxFunctions 11.18.08 ******
    Function CConvert(ByRef sString, ByRef s1, ByRef s2) As String
        CConvert = PxFns.CConvert(sString, s1, s2)
    End Function

    Sub Sleep(ByRef t)
        PxFns.Sleep(t)
    End Sub
    Sub RQM()
        PxFns.Sleep(1)
    End Sub

    Function DCount(ByRef Instring, ByRef Delimiter)
        DCount = PxFns.DCount(Instring, Delimiter)
    End Function

    Function Field(ByRef sString, ByRef sDelimiter, ByRef nSegmentNumber) As String
        Field = PxFns.Field(sString, sDelimiter, nSegmentNumber)
    End Function

    Function Index(ByRef s, ByRef sFind, ByRef nOccur) As Integer
        Index = PxFns.Index(s, sFind, nOccur)
    End Function

    Function Alpha(ByRef s) As Boolean
        Alpha = CBool(PxFns.Alpha(s))
    End Function

    Function Extract(ByRef s, ByRef nAttrib, Optional ByRef nValue = 0, Optional ByRef nSubvalue = 0)
        Extract = PxFns.Extract(s, nAttrib, nValue, nSubvalue)
    End Function

    Function RReplace(ByRef s, ByRef i254, ByRef a, Optional ByRef b = Nothing, Optional ByRef c = Nothing) As String
        ' `i254` is `ByRef`, so when it is 0 the caller's own variable is also changed to 1.
        If i254 = 0 Then i254 = 1
        ' The first of `b` and `c` that is Nothing decides the call. If `b` is Nothing, a supplied
        ' `c` is silently dropped.
        If IsNothing(b) Then 'Mode = empty
            RReplace = PxFns.RReplace(s, i254, a)
        Else
            If IsNothing(c) Then 'NEW implementation of mode version of Replace
                RReplace = PxFns.RReplace(s, i254, a, b)
            Else
                RReplace = PxFns.RReplace(s, i254, a, b, c)
            End If
        End If
    End Function

    Function Dylete(ByRef s, ByRef i254, Optional ByRef a = Nothing, Optional ByRef b = Nothing) As String

        If IsNothing(a) Then 'Mode = empty
            Dylete = PxFns.Dylete(s, i254)
        Else
            If IsNothing(b) Then 'NEW implementation of mode version
                Dylete = PxFns.Dylete(s, i254, a)
            Else
                Dylete = PxFns.Dylete(s, i254, a, b)
            End If
        End If
    End Function

    Function Insert(ByRef s, ByRef i254, ByRef a, Optional ByRef b = Nothing, Optional ByRef c = Nothing) As String

        If IsNothing(b) Then 'Mode = empty
            Insert = PxFns.Insert(s, i254, a)
        Else
            If IsNothing(c) Then 'NEW implementation of mode version
                Insert = PxFns.Insert(s, i254, a, b)
            Else
                Insert = PxFns.Insert(s, i254, a, b, c)
            End If
        End If
    End Function

    Function Locate(ByRef sFind, ByRef sSep, ByRef sStringIn, ParamArray d()) As Boolean
        ' `UBound` is the trailing-argument count minus one, so one extra argument gives case 0.
        ' With no extra arguments (-1), or more than five, no case matches and `Locate` returns
        ' False without calling `PxFns`.
        Select Case UBound(d)
            Case 0
                Locate = PxFns.Locate(sFind, sSep, sStringIn, d(0))
            Case 1
                Locate = PxFns.Locate(sFind, sSep, sStringIn, d(0), d(1))
            Case 2
                Locate = PxFns.Locate(sFind, sSep, sStringIn, d(0), d(1), d(2))
            Case 3
                Locate = PxFns.Locate(sFind, sSep, sStringIn, d(0), d(1), d(2), d(3))
            Case 4
                Locate = PxFns.Locate(sFind, sSep, sStringIn, d(0), d(1), d(2), d(3), d(4))
        End Select

    End Function

    ''' <summary>
    ''' The SETTING form: VB passes ParamArray arguments ByVal, so this form takes its two
    ''' trailing arguments ByRef for the position to come back.
    ''' </summary>
    Function Locate(ByRef sFind, ByRef sSep, ByRef sStringIn, ByRef d0, ByRef d1) As Boolean
        ' Because `d0` and `d1` are passed on by reference, whatever `PxFns.Locate` writes into
        ' them reaches the caller.
        Locate = PxFns.Locate(sFind, sSep, sStringIn, d0, d1)
    End Function

    Function Col1() As Integer
        ' Reads a value kept inside the shared `PxFns` object rather than computing anything here.
        Col1 = PxFns.Col1
    End Function

    Function Col2() As Integer
        Col2 = PxFns.Col2
    End Function

    Function Num(ByVal s As String)
        ' An empty string counts as numeric: `Num("")` = 1, `Num("12")` = 1, `Num("ab")` = 0.
        If s = "" OrElse IsNumeric(s) Then
            Num = 1
        Else
            Num = 0
        End If
    End Function

    Function MMod(ByRef Dividend, ByRef Divisor)
        ' `Val` reads the leading number and gives 0 for text, so `MMod("7","3")` = 1. A text or
        ' zero divisor gives NaN for these Doubles.
        MMod = Val(Dividend) Mod Val(Divisor)
    End Function

    Function NNot(ByRef arg)
        NNot = PxFns.NNot(arg)
    End Function
    Function RRnd(ByRef n)
        ' Replaces the caller's argument with its numeric value.
        n = Val(n)
        ' The result runs from 0 to n inclusive. For n = 5, `Rnd` below 1 times 5.99 stays under
        ' 5.99, so `Int` yields 0 through 5.
        RRnd = Int(Rnd() * (n + 0.99))
    End Function

    Function SStr(ByRef s, ByRef n)
        SStr = PxFns.SStr(s, n)
    End Function

    Function Seq(ByRef s)
        Seq = PxFns.Seq(s)
    End Function

    Function IConv(ByRef s, ByRef sProcessCode)
        IConv = PxFns.IConv(s, sProcessCode)
    End Function

    Function OConv(ByRef s, ByRef sProcessCode)
        OConv = PxFns.OConv(s, sProcessCode)
    End Function

    Function Fmt(ByRef s, ByRef sCode) As String
        Fmt = PxFns.Fmt(s, sCode)
    End Function

    Function Matches(ByRef s, ByRef ProcessCode) As Boolean
        Matches = PxFns.Matches(s, ProcessCode)
    End Function

    Function MCBool(ByRef arg)
        MCBool = PxFns.MCBool(arg)
    End Function

    Function MVBool(ByRef Arg1, ByRef Op, ByRef Arg2)
        MVBool = PxFns.MVBool(Arg1, Op, Arg2)
    End Function

    Function MVR(ByRef s) As String
        ' `DBNull` input returns Nothing, the String default, without calling `PxFns`.
        If IsDBNull(s) Then Exit Function
        MVR = PxFns.MVR(s)
    End Function

    Function MVW(ByRef s) As String
        MVW = PxFns.MVW(s)
    End Function

    Function MVOConv(ByRef s, ByRef sProcessCode) As String
        MVOConv = PxFns.MVOConv(s, sProcessCode)
    End Function

    Function MVIConv(ByRef s, ByRef sProcessCode) As String
        MVIConv = PxFns.MVIConv(s, sProcessCode)
    End Function

End Module
