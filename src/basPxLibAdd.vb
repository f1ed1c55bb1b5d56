Option Strict Off
Option Explicit On

Imports System.Math
Imports ADODB
Imports Scripting


Friend Module basPxLibAdd

    Public gsProcBuffer1 As String

    ''' <summary>
    ''' Chr(253) separates values in sQVal and separate codes in sProcessCode.
    ''' </summary>
    Public Function CORRELATIVE_EVAL(ByVal sQVal As String, ByRef sProcessCode As String, ByRef sdItem As String, ByRef sId As String, ByRef sFV As String) As Object

        'INTENT: Allow the evaluation of prior to post item values, in effect replacing their server side data value with something else for the sake of the server side validation step where the value will be displayed and the user can decide whether to accept or replace their values as they see fit. The impetus came from the need to place the correlative answers before all other questions.

        Dim sVal As String, sAltVal As String
        Dim lVal As Integer
        Dim i As Integer, a() As String, sOperator As String, sdItemNP As String, k As Integer

        ' Several codes are applied in order, each one's output becoming the next one's input.
        If InStr(sProcessCode, Chr(253)) Then ' ********************* MV version ***************************
            For i = 1 To DCount(sProcessCode, Chr(253))
                sQVal = CORRELATIVE_EVAL(sQVal, Field(sProcessCode, Chr(253), i), sdItem, sId, sFV)
            Next
            CORRELATIVE_EVAL = sQVal
            Exit Function
        End If

        lVal = DCount(sQVal, Chr(253))
        If lVal = 0 Then lVal = 1 ' just string val, not really MV yet

        For i = 1 To lVal
            sdItemNP = Field(sQVal, Chr(253), i)  'MV'd portion of string (maintained for vals > 1)

            ' The prefix test is case-sensitive. Format is CUSTOMA;start;op;operand..., evaluated
            ' left to right without precedence, so CUSTOMA;10;+;5;*;2 gives 30. The result ignores
            ' the answer value, so every value gets the same one.
            If Left(sProcessCode, 8) = "CUSTOMA;" Then
                a = Split(sProcessCode, ";") '2.24.04 Update ********************* MV version ***************************
                sVal = a(1)
                ' A trailing operator with no operand is skipped.
                For k = 3 To UBound(a) Step 2
                    sOperator = a(k - 1)
                    If sOperator = "+" Then
                        sVal = CStr(Val(sVal) + Val(a(k)))
                    ElseIf sOperator = "-" Then
                        sVal = CStr(Val(sVal) - Val(a(k)))
                    ElseIf sOperator = "*" Then
                        sVal = CStr(Val(sVal) * Val(a(k)))
                    ElseIf sOperator = "/" Then
                        sVal = CStr(Val(sVal) / Val(a(k)))
                    ElseIf sOperator = "^" Then
                        sVal = CStr(Val(sVal) ^ Val(a(k)))
                    Else
                        ' An unrecognised operator appends its operand as a new value instead of
                        ' computing.
                        sVal = sVal & Chr(253) & a(k)
                    End If
                Next
            Else
                sVal = OConv(sdItemNP, sProcessCode)
            End If

            ' Results are rejoined with Chr(253) in input order.
            If i = 1 Then
                sAltVal = sVal
            Else
                sAltVal = sAltVal & Chr(253) & sVal
            End If

        Next
        CORRELATIVE_EVAL = sAltVal

    End Function

End Module
