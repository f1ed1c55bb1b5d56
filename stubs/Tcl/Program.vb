' Stand-in for the engine's TCL command line, which can't be had here. It does the TCL's part in
' starting the library: a port on the console over the data folder (PXDATA, else "data" in the
' current folder), BP with CallBack and CmdSentence set, then MainProcess.
Module Program

    Sub Main(args As String())
        Dim sData As String = Environment.GetEnvironmentVariable("PXDATA")
        If String.IsNullOrEmpty(sData) Then sData = "data"
        Dim oBP As New PxEngDot1.BP
        oBP.CallBack = New interop.pixieengine.PortClass(sData)
        oBP.CmdSentence = String.Join(" ", args)
        Try
            oBP.MainProcess()
        Catch ex As Exception
            ' An error raised out of the application (SStop's 900 among them) ends at TCL.
            Console.WriteLine(ex.Message)
        End Try
    End Sub

End Module
