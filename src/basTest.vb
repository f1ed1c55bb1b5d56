Public Class BP
    Public WriteOnly Property CallBack() 'Don't change this interface please
        Set(ByVal NewValue)
            ' Registers the code-pages provider so that legacy code-page encodings can be used in
            ' .NET; this runs on every set, before the port is stored and a new FunctionsClass
            ' instance replaces PxFns.
            System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
            UserPort = NewValue
            PxFns = New interop.pixieengine.FunctionsClass
        End Set
    End Property
    Public WriteOnly Property CmdSentence() As String
        Set(ByVal Value As String)
            gsSentence = Value
        End Set
    End Property
    Public Sub MainProcess()
        ' Runs only Test1.
        Test1()
    End Sub
    Public Sub ProcProcess()
    End Sub
End Class
Module basTest

    Sub Test1()
        Dim n, sIn

        Crt("<TERMINAL>")
        Crt(TTag(-1))
        Crt(TTag(0) & "Starting with function tests")
        Crt("Field(""aaa bbb ccc ddd"", "" "", 3) = " & Field("aaa bbb ccc ddd", " ", 3))
        Crt("DCount(""aaa bbb ccc ddd"", "" "") = " & DCount("aaa bbb ccc ddd", " "))
        Crt(TTag(0, 7) & TTag(-39) & "Now in the test app, dotNet version.")
        Crt(TTag(-40))
        Crt(TTag(0, 9))
        Crt("App Starts - enter something! Enter 'x' to exit" & vbCrLf & "?")
        ' Ends when the trimmed, upper-cased input is X, OFF, EXIT or QUIT, so " exit " also stops
        ' the loop.
        Do
            IInput(sIn)
            Select Case UCase(Trim(sIn))
                Case "X", "OFF", "EXIT", "QUIT"
                    Exit Do
            End Select
            ' n starts as Nothing, so the first echo reports step 1; exit words are never counted.
            n = n + 1
            Crt("Echoing " & TTag(-37) & "'" & UCase(sIn) & "'" & TTag(-40) & " at step " & n & vbCrLf & "?")
        Loop
        Crt("Test1 ends, now returning to TCL")
    End Sub

End Module
