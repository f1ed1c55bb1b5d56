' Stand-in for the engine's multivalue functions object (interop.pixieengine.FunctionsClass), whose
' COM server can't be had here. It does the work of each member that the wrappers in
' basPxFunctions.vb call. Marks: Chr(254) attribute, Chr(253) value, Chr(252) subvalue.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace interop.pixieengine

    Public Interface Functions
        Function CConvert(s As Object, sFrom As Object, sTo As Object) As String
        Sub Sleep(t As Object)
        Function DCount(s As Object, sDelimiter As Object) As Integer
        Function Field(s As Object, sDelimiter As Object, n As Object) As String
        Function Index(s As Object, sFind As Object, n As Object) As Integer
        Function Alpha(s As Object) As Integer
        Function Extract(s As Object, nAttr As Object, Optional nValue As Object = 0, Optional nSubvalue As Object = 0) As String
        Function RReplace(s As Object, nAttr As Object, a As Object, Optional b As Object = Nothing, Optional c As Object = Nothing) As String
        Function Insert(s As Object, nAttr As Object, a As Object, Optional b As Object = Nothing, Optional c As Object = Nothing) As String
        Function Dylete(s As Object, nAttr As Object, Optional a As Object = Nothing, Optional b As Object = Nothing) As String
        Function Locate(sFind As Object, sSep As Object, s As Object, Optional ByRef d0 As Object = Nothing, Optional ByRef d1 As Object = Nothing, Optional ByRef d2 As Object = Nothing, Optional ByRef d3 As Object = Nothing, Optional ByRef d4 As Object = Nothing) As Boolean
        Function Col1() As Integer
        Function Col2() As Integer
        Function NNot(x As Object) As Integer
        Function MCBool(x As Object) As Integer
        Function MVBool(a As Object, sOp As Object, b As Object) As Integer
        Function SStr(s As Object, n As Object) As String
        Function Seq(s As Object) As Integer
        Function OConv(s As Object, sCode As Object) As String
        Function IConv(s As Object, sCode As Object) As String
        Function MVOConv(s As Object, sCode As Object) As String
        Function MVIConv(s As Object, sCode As Object) As String
        Function MVW(s As Object) As String
        Function MVR(s As Object) As String
        Function Fmt(s As Object, sCode As Object) As String
        Function Matches(s As Object, sPattern As Object) As Boolean
    End Interface

    Public Class FunctionsClass
        Implements Functions

        Private Const Marks As String = "þýü"
        Private Shared ReadOnly DayZero As New Date(1967, 12, 31)
        Private mnCol1 As Integer
        Private mnCol2 As Integer

        Public Function CConvert(s As Object, sFrom As Object, sTo As Object) As String Implements Functions.CConvert
            Dim sb As New System.Text.StringBuilder
            Dim nAt As Integer
            For Each c As Char In CStr(s & "")
                nAt = InStr(sFrom & "", c)
                If nAt = 0 Then
                    sb.Append(c)
                ElseIf nAt <= Len(sTo & "") Then
                    sb.Append(Mid(sTo, nAt, 1))
                End If
            Next
            Return sb.ToString
        End Function

        Public Sub Sleep(t As Object) Implements Functions.Sleep
            Threading.Thread.Sleep(CInt(Val(t & "") * 1000))
        End Sub

        Public Function DCount(s As Object, sDelimiter As Object) As Integer Implements Functions.DCount
            If s & "" = "" Then Return 0
            Return Split(s, sDelimiter).Length
        End Function

        ''' <summary>
        ''' Sets Col1 to the position of the delimiter before the field (0 for the first) and Col2 to
        ''' the one after it (Len + 1 when none follows); both 0 when there is no such field.
        ''' </summary>
        Public Function Field(s As Object, sDelimiter As Object, n As Object) As String Implements Functions.Field
            Dim sIn As String = s & "", sDelim As String = sDelimiter & ""
            Dim nBefore As Integer = 0, nFrom As Integer = 1, nAfter As Integer
            mnCol1 = 0
            mnCol2 = 0
            If n < 1 OrElse sDelim = "" Then Return ""
            For i As Integer = 2 To n
                nBefore = InStr(nFrom, sIn, sDelim)
                If nBefore = 0 Then Return ""
                nFrom = nBefore + Len(sDelim)
            Next
            nAfter = InStr(nFrom, sIn, sDelim)
            If nAfter = 0 Then nAfter = Len(sIn) + 1
            mnCol1 = nBefore
            mnCol2 = nAfter
            Return Mid(sIn, nFrom, nAfter - nFrom)
        End Function

        Public Function Index(s As Object, sFind As Object, n As Object) As Integer Implements Functions.Index
            Dim nAt As Integer = 0
            If sFind & "" = "" Then Return 0
            For i As Integer = 1 To n
                nAt = InStr(nAt + 1, s & "", sFind)
                If nAt = 0 Then Return 0
            Next
            Return nAt
        End Function

        Public Function Alpha(s As Object) As Integer Implements Functions.Alpha
            Return If(s & "" <> "" AndAlso CStr(s).All(AddressOf Char.IsLetter), 1, 0)
        End Function

        ''' <summary>0 at a level takes the whole of that level; "" past the end.</summary>
        Public Function Extract(s As Object, nAttr As Object, Optional nValue As Object = 0, Optional nSubvalue As Object = 0) As String Implements Functions.Extract
            Dim sOut As String = s & ""
            Dim aPos As List(Of Integer) = Positions(nAttr, nValue, nSubvalue)
            For i As Integer = 0 To aPos.Count - 1
                If aPos(i) < 1 Then Exit For
                Dim aParts() As String = Split(sOut, Marks(i))
                sOut = If(aPos(i) <= aParts.Length, aParts(aPos(i) - 1), "")
            Next
            Return sOut
        End Function

        Public Function RReplace(s As Object, nAttr As Object, a As Object, Optional b As Object = Nothing, Optional c As Object = Nothing) As String Implements Functions.RReplace
            Return Change("R", s, nAttr, a, b, c)
        End Function

        Public Function Insert(s As Object, nAttr As Object, a As Object, Optional b As Object = Nothing, Optional c As Object = Nothing) As String Implements Functions.Insert
            Return Change("I", s, nAttr, a, b, c)
        End Function

        Public Function Dylete(s As Object, nAttr As Object, Optional a As Object = Nothing, Optional b As Object = Nothing) As String Implements Functions.Dylete
            Dim aPos As List(Of Integer) = If(a Is Nothing, Positions(nAttr), If(b Is Nothing, Positions(nAttr, a), Positions(nAttr, a, b)))
            Return Change(s & "", aPos, 0, "D", "")
        End Function

        ''' <summary>
        ''' The form Locate(find, "IN", s, "SETTING", pos): pos is the number of the attribute of s that
        ''' equals find, else the attribute count + 1.
        ''' </summary>
        Public Function Locate(sFind As Object, sSep As Object, s As Object, Optional ByRef d0 As Object = Nothing, Optional ByRef d1 As Object = Nothing, Optional ByRef d2 As Object = Nothing, Optional ByRef d3 As Object = Nothing, Optional ByRef d4 As Object = Nothing) As Boolean Implements Functions.Locate
            ' Only d0 and d1 are read in this stub, so a call that puts value or subvalue
            ' positions or a sort order (AL, AR, DL, DR) in d2 to d4 still searches the attributes
            ' only and ignores the order. Multivalue BASIC's LOCATE, by contrast, searches at the
            ' level given and, with an order, gives the sorted insertion point.
            Dim aAttrs() As String = If(s & "" = "", New String() {}, Split(s, Marks(0)))
            Dim nAt As Integer = Array.IndexOf(aAttrs, CStr(sFind & "")) + 1
            If UCase(d0 & "") = "SETTING" Then d1 = If(nAt = 0, aAttrs.Length + 1, nAt)
            Return nAt > 0
        End Function

        Public Function Col1() As Integer Implements Functions.Col1
            Return mnCol1
        End Function

        Public Function Col2() As Integer Implements Functions.Col2
            Return mnCol2
        End Function

        Public Function NNot(x As Object) As Integer Implements Functions.NNot
            Return If(x & "" = "" OrElse (IsNumeric(x) AndAlso Val(x) = 0), 1, 0)
        End Function

        Public Function MCBool(x As Object) As Integer Implements Functions.MCBool
            Return 1 - NNot(x)
        End Function

        Public Function MVBool(a As Object, sOp As Object, b As Object) As Integer Implements Functions.MVBool
            Dim nCompare As Integer
            If IsNumeric(a) AndAlso IsNumeric(b) Then
                nCompare = CDbl(a).CompareTo(CDbl(b))
            Else
                nCompare = Math.Sign(String.CompareOrdinal(a & "", b & ""))
            End If
            Select Case UCase(sOp & "")
                Case "=", "EQ" : Return If(nCompare = 0, 1, 0)
                Case "#", "<>", "NE" : Return If(nCompare <> 0, 1, 0)
                Case "<", "LT" : Return If(nCompare < 0, 1, 0)
                Case ">", "GT" : Return If(nCompare > 0, 1, 0)
                Case "<=", "LE" : Return If(nCompare <= 0, 1, 0)
                Case ">=", "GE" : Return If(nCompare >= 0, 1, 0)
            End Select
            Return 0
        End Function

        Public Function SStr(s As Object, n As Object) As String Implements Functions.SStr
            Return String.Concat(Enumerable.Repeat(s & "", Math.Max(0, CInt(Val(n & "")))))
        End Function

        Public Function Seq(s As Object) As Integer Implements Functions.Seq
            Return If(s & "" = "", 0, AscW(CStr(s)))
        End Function

        Public Function OConv(s As Object, sCode As Object) As String Implements Functions.OConv
            Return Conv(s & "", sCode & "", True)
        End Function

        Public Function IConv(s As Object, sCode As Object) As String Implements Functions.IConv
            Return Conv(s & "", sCode & "", False)
        End Function

        Public Function MVOConv(s As Object, sCode As Object) As String Implements Functions.MVOConv
            Return String.Join(Marks(1), Split(s & "", Marks(1)).Select(Function(v) Conv(v, sCode & "", True)))
        End Function

        Public Function MVIConv(s As Object, sCode As Object) As String Implements Functions.MVIConv
            Return String.Join(Marks(1), Split(s & "", Marks(1)).Select(Function(v) Conv(v, sCode & "", False)))
        End Function

        Public Function MVW(s As Object) As String Implements Functions.MVW
            Return CStr(s & "").Replace(Marks(0), "^").Replace(Marks(1), "]").Replace(Marks(2), "\")
        End Function

        Public Function MVR(s As Object) As String Implements Functions.MVR
            Return CStr(s & "").Replace("^", Marks(0)).Replace("]", Marks(1)).Replace("\", Marks(2))
        End Function

        ''' <summary>Code [width] L or R [decimals]: "R2", "5L", "4R".</summary>
        Public Function Fmt(s As Object, sCode As Object) As String Implements Functions.Fmt
            Dim sOut As String = s & ""
            ' Only width, L or R, and decimals are parsed in this stub. A code with a fill
            ' character such as 10'*'R, or a mask, fails this match, and the value comes back
            ' unformatted. Multivalue BASIC's FMT would instead pad with the fill character or
            ' apply the mask.
            Dim oCode As Match = Regex.Match(UCase(sCode & ""), "^(\d*)([LR])(\d*)$")
            If Not oCode.Success Then Return sOut
            If oCode.Groups(3).Value <> "" AndAlso IsNumeric(sOut) Then sOut = CDec(sOut).ToString("F" & oCode.Groups(3).Value, CultureInfo.InvariantCulture)
            If oCode.Groups(1).Value <> "" Then
                Dim nWidth As Integer = CInt(oCode.Groups(1).Value)
                sOut = If(oCode.Groups(2).Value = "L", sOut.PadRight(nWidth), sOut.PadLeft(nWidth))
            End If
            Return sOut
        End Function

        ''' <summary>n N digits, n A letters, n X anything, 'text' literally, 0 any count; Chr(253) separates alternatives.</summary>
        Public Function Matches(s As Object, sPattern As Object) As Boolean Implements Functions.Matches
            For Each sAlternative As String In Split(sPattern & "", Marks(1))
                Dim sb As New System.Text.StringBuilder("^")
                For Each oPart As Match In Regex.Matches(sAlternative, "(\d+)([NAX])|'([^']*)'|""([^""]*)""", RegexOptions.IgnoreCase)
                    If oPart.Groups(1).Success Then
                        Select Case UCase(oPart.Groups(2).Value)
                            Case "N" : sb.Append("[0-9]")
                            Case "A" : sb.Append("[A-Za-z]")
                            Case Else : sb.Append(".")
                        End Select
                        sb.Append(If(oPart.Groups(1).Value = "0", "*", "{" & CInt(oPart.Groups(1).Value) & "}"))
                    Else
                        sb.Append(Regex.Escape(oPart.Groups(3).Value & oPart.Groups(4).Value))
                    End If
                Next
                If Regex.IsMatch(s & "", sb.Append("$").ToString, RegexOptions.Singleline) Then Return True
            Next
            Return False
        End Function

        Private Shared Function Positions(ParamArray aPos() As Object) As List(Of Integer)
            ' A 0 below the attribute level takes the whole of that level, so it ends the list.
            Dim oPos As New List(Of Integer)
            For Each x As Object In aPos
                If CInt(Val(x & "")) = 0 AndAlso oPos.Count > 0 Then Exit For
                oPos.Add(CInt(Val(x & "")))
            Next
            Return oPos
        End Function

        Private Function Change(sMode As String, s As Object, nAttr As Object, a As Object, b As Object, c As Object) As String
            ' The form is told by which optional arguments are Nothing: (a, new), (a, v, new), (a, v, sv, new).
            If b Is Nothing Then Return Change(s & "", Positions(nAttr), 0, sMode, a & "")
            If c Is Nothing Then Return Change(s & "", Positions(nAttr, a), 0, sMode, b & "")
            Return Change(s & "", Positions(nAttr, a, b), 0, sMode, c & "")
        End Function

        ''' <summary>
        ''' Replaces (R), inserts before (I) or deletes (D) the element at aPos, level by level; a
        ''' position below 1 at the last level appends a new element.
        ''' </summary>
        Private Function Change(s As String, aPos As List(Of Integer), nLevel As Integer, sMode As String, sNew As String) As String
            Dim aParts As New List(Of String)
            Dim n As Integer = aPos(nLevel)
            If s <> "" Then aParts.AddRange(Split(s, Marks(nLevel)))
            If sMode = "D" AndAlso (n < 1 OrElse n > aParts.Count) Then Return s
            If n < 1 Then n = aParts.Count + 1
            Do While aParts.Count < n - 1
                aParts.Add("")
            Loop
            If nLevel < aPos.Count - 1 Then
                If aParts.Count < n Then aParts.Add("")
                aParts(n - 1) = Change(aParts(n - 1), aPos, nLevel + 1, sMode, sNew)
            ElseIf sMode = "D" Then
                aParts.RemoveAt(n - 1)
            ElseIf sMode = "I" OrElse aParts.Count < n Then
                aParts.Insert(n - 1, sNew)
            Else
                aParts(n - 1) = sNew
            End If
            Return String.Join(Marks(nLevel), aParts)
        End Function

        ''' <summary>
        ''' MCU, MCL, MD n / MR n (scaled by 10^n) and D2/ / D4/ (day 0 = 31 Dec 1967); "####" when such a
        ''' code can't convert the value; any other code gives the value back.
        ''' </summary>
        Private Function Conv(s As String, sCode As String, bOut As Boolean) As String
            Dim sC As String = UCase(Trim(sCode))
            Dim oCode As Match
            Dim dDate As Date
            If s = "" Then Return ""
            If sC = "MCU" Then Return UCase(s)
            If sC = "MCL" Then Return LCase(s)
            oCode = Regex.Match(sC, "^M[DR](\d?)")
            If oCode.Success Then
                Dim nPlaces As Integer = Val(oCode.Groups(1).Value)
                If Not IsNumeric(s) Then Return "####"
                If bOut Then Return (CDec(s) / CDec(10 ^ nPlaces)).ToString("F" & nPlaces, CultureInfo.InvariantCulture)
                Return Math.Round(CDec(s) * CDec(10 ^ nPlaces)).ToString(CultureInfo.InvariantCulture)
            End If
            oCode = Regex.Match(sC, "^D([24])/$")
            If oCode.Success Then
                If bOut Then
                    If Not IsNumeric(s) Then Return "####"
                    Return DayZero.AddDays(CInt(s)).ToString(If(oCode.Groups(1).Value = "2", "MM/dd/yy", "MM/dd/yyyy"), CultureInfo.InvariantCulture)
                End If
                If Not Date.TryParseExact(s, {"M/d/yy", "M/d/yyyy"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dDate) Then Return "####"
                Return CStr((dDate - DayZero).Days)
            End If
            Return s
        End Function

    End Class

End Namespace
