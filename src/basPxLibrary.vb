' Wraps one Port object, UserPort, so BASIC-style programs can do terminal input and output, open,
' read, write and delete file items, run commands and step through select lists. Reads from a few
' listed files are cached in two parallel module fields: gsCacheID holds the keys and msCache
' holds the item text. The single-item write wrappers and Delete keep the matching cache entry in
' step when the port reports no error detail. ExecutePS resets the cursor that ReadNext advances,
' so a select-type command must run before ReadNext is called. ExecuteQuery and ExecuteQueryMV
' turn a listing query into an HTML table or delimited text, and IInput hands out answers queued
' by DData before it asks the port.
Imports interop.pixieengine

Module basPxLibrary

    ''' <summary>
    ''' Every terminal, file and command call in this module goes through this object. SStop, and a
    ''' "&lt;&amp;PORT_DISCONNECT&gt;" answer, set it to Nothing, and any later call made through it
    ''' then raises.
    ''' </summary>
    Public UserPort As Port
    Public XCommon As Scripting.Dictionary 'A common dictionary
    ''' <summary>
    ''' When true, or when gbPhantom is true, IInput returns "" instead of asking the port. This
    ''' applies only once the mock input queue is empty.
    ''' </summary>
    Public gbWebBatch As Boolean
    ''' <summary>
    ''' A queue of answers separated by Chr(254). DData appends to it, IInput takes answers from the
    ''' front, and DDataClear empties it.
    ''' </summary>
    Public gsMockInput As String 'Simulated input for non-interactive batch processes
    Public gbPhantom As Boolean
    Public gsSentence As String 'Passed to TCLREAD
    Public gsChain As String 'Use by CHAIN
    ''' <summary>
    ''' Uses the þ character as its separator. Each entry is a FileVariable, the ý character and an
    ''' ItemID. Locate's position for an entry is the index of that item's text in msCache, so
    ''' entries are never removed. Delete overwrites an entry with a marker so that later positions
    ''' stay aligned.
    ''' </summary>
    Public gsCacheID As String 'Holds a list of ODB-Opened FV-ItemID combos
    ''' <summary>
    ''' A value starting with "MV" keeps OOPen from rewriting file names. The same prefix sends
    ''' ExecuteQuery to ExecuteQueryMV.
    ''' </summary>
    Public gsDataStore As String 'Holds type of data store
    ''' <summary>
    ''' Controls whether Debuglog writes anything.
    ''' </summary>
    Public gbDebugLog As Boolean
    Public gsAccount As String 'Holds account of this program
    ''' <summary>
    ''' ExecutePS sets this to 0 or -2 after a select-type command. ReadNext increments it before
    ''' each fetch, so the first ID comes from row 1.
    ''' </summary>
    Private mnSelectResultIndex As Integer 'Holds the index of the last read key from the collection array
    ''' <summary>
    ''' Holds item text at the positions Locate reports within gsCacheID. RRead grows it with ReDim
    ''' Preserve when a new key is added.
    ''' </summary>
    Private msCache() As String 'Cache array for RREAD, WWRITE
    ''' <summary>
    ''' When true, MatWrite and MatWriteU raise error 940 instead of writing an element that
    ''' contains Chr(254). Such an element would split into extra attributes when the item is read
    ''' back.
    ''' </summary>
    Public MatWriteSafety As Boolean

    ''' <summary>
    ''' Sends s to System.Diagnostics.Trace only while gbDebugLog is set, so the wrappers below can
    ''' log freely.
    ''' </summary>
    Public Sub Debuglog(ByRef s)
        If gbDebugLog Then System.Diagnostics.Trace.WriteLine(s)
    End Sub

    ''' <summary>
    ''' Runs WHO and swaps the first two "*"-separated fields of the reply's first word, keeping the
    ''' rest of the reply unchanged. For example, "x*y rest" becomes "y x rest".
    ''' </summary>
    Function WhoPickFormat()
        Dim nSpace As Integer
        Dim sTemp As String
        Dim sRet As String
        Dim sTemp2 As String
        sTemp = ExecutePS("WHO")
        ' The reply must contain a space. When it has none, nSpace is 0 and Left is called with a
        ' length of -1, which raises.
        nSpace = InStr(sTemp, " ")
        sTemp2 = Mid(sTemp, nSpace)
        sTemp = Left(sTemp, nSpace - 1)
        sRet = Field(sTemp, "*", 2) & " " & Field(sTemp, "*", 1) & sTemp2
        Return sRet
    End Function

    Public Sub DData(ParamArray MockInput() As Object)
        Dim sMockInput As String
        ' The arguments of one call become Chr(254)-separated answers for IInput. A later call
        ' adds its answers after another Chr(254).
        sMockInput = Join(MockInput, Chr(254))
        ' If the queue is empty, the new answers become the whole queue. This way no leading
        ' separator is created, which would hand IInput an empty first answer.
        If gsMockInput = "" Then
            gsMockInput = sMockInput
        Else
            gsMockInput = gsMockInput & Chr(254) & sMockInput
        End If
    End Sub
    Public Sub DDataClear()
        gsMockInput = ""
    End Sub

    ''' <summary>
    ''' Builds the message from the optional notes and raises error 900 after dropping the port. For
    ''' example, SStop("a", "b") raises "SSTOP a, b, in VAR app for return to TCL".
    ''' </summary>
    Public Sub SStop(Optional ByVal ErrAddNote1 As Object = "", _
                     Optional ByVal ErrAddNote2 As Object = "")

        Dim sError As String = "SSTOP"
        If ErrAddNote1 > "" Then sError = sError & " " & ErrAddNote1
        If ErrAddNote2 > "" Then sError = sError & ", " & ErrAddNote2 & ","

        sError &= " in VAR app for return to TCL"
        UserPort = Nothing  'Disconnects Browser/TCL to resolve problem in TCL's Select List Processor
        Err.Raise(900, , sError)

    End Sub
    ''' <summary>
    ''' Does nothing. The brackets let the keyword serve as a method name, so callers can write
    ''' Continue as a statement.
    ''' </summary>
    Public Sub [Continue]()
        'Dummy Sub
    End Sub

    ''' <summary>
    ''' Returns one less than DCount's result. If DCount reports three delimited parts, this returns
    ''' 2.
    ''' </summary>
    Function COUNT(ByRef Instring, ByRef Delimiter)
        Return DCount(Instring, Delimiter) - 1
    End Function

    ''' <summary>
    ''' Returns the sentence stored in gsSentence. TCLRead hands out the same value through its
    ''' ByRef argument.
    ''' </summary>
    Public Function Sentence()
        Return gsSentence
    End Function

    Public Sub TCLRead(ByRef s)
        s = gsSentence
    End Sub

    ''' <summary>
    ''' Answers come first from the mock queue, then "" in web-batch or phantom mode, and only after
    ''' that from the port. The port is always called with -1 in the fourth argument.
    ''' </summary>
    Public Sub IInput(ByRef s As Object, _
          Optional ByVal a1 As Object = Nothing, _
          Optional ByVal a2 As Object = Nothing)


        'This function will try to accommodate different descripancies in user function calls
        'Function IINPUT(sAns,bCase,bEcho,tTimeFor)
        'If passed boolean value in bCase then will change bEcho to bCase and use whatever the bEcho will be set
        'And will also set bEcho to nothing so it will not be passed to TCL

        If gsMockInput > "" Then
            ' Takes the text up to the first Chr(254) as this answer and keeps the rest queued.
            ' For example, "Yþ42" gives "Y" now and "42" on the next call. A trailing empty answer
            ' is never delivered. DData("A", "") queues "Aþ", so the second call finds an empty
            ' queue and falls through to the port.
            Dim nChr254 As Integer
            nChr254 = InStr(gsMockInput, Chr(254))
            If nChr254 > 0 Then
                s = Left(gsMockInput, nChr254 - 1)
                gsMockInput = Mid(gsMockInput, nChr254 + 1)
            Else
                s = gsMockInput
                gsMockInput = ""
            End If
        Else
            ' Batch and phantom runs get an empty answer without touching UserPort, so they never
            ' block waiting for a user.
            If gbWebBatch Or gbPhantom Then
                s = ""
            Else
                ' With no a1, the port gets only the answer variable and True in the third slot.
                If IsNothing(a1) Then
                    UserPort.IInput(s, , True, -1)
                ElseIf IsNothing(a2) Then
                    ' A single extra argument is routed by type. Integer, Double and Long values
                    ' go in the second slot with True in the third. Booleans go in the third slot.
                    Select Case VarType(a1)
                        Case vbInteger, vbDouble, vbLong
                            UserPort.IInput(s, a1, True, -1)
                        Case vbBoolean
                            UserPort.IInput(s, , a1, -1)
                        Case vbString
                            Dim sCondition As String
                            sCondition = Trim(LCase(a1))
                            ' String a1 is compared trimmed and in lower case. "true" and "false"
                            ' are converted to Boolean for the third slot, and ":" becomes False
                            ' in that slot.
                            Select Case sCondition
                                Case "true", "false"
                                    UserPort.IInput(s, , CBool(a1), -1)
                                Case ":"
                                    UserPort.IInput(s, , False, -1)
                                Case Else
                                    ' Numeric text such as "5" is treated like a number and goes
                                    ' in the second slot. Any other text is passed as-is in the
                                    ' third slot.
                                    If IsNumeric(a1) Then
                                        UserPort.IInput(s, a1, True, -1)
                                    Else
                                        UserPort.IInput(s, , a1, -1)
                                    End If
                            End Select
                        ' Every other type, including Nothing-like variants not caught above, goes
                        ' in the third slot unchanged.
                        Case Else
                            UserPort.IInput(s, , a1, -1)
                    End Select
                Else
                    ' With both arguments given, a1 and a2 go in the second and third slots
                    ' exactly as passed, with no type routing.
                    UserPort.IInput(s, a1, a2, -1)
                End If
                ' An exact match is required here. IInputFor instead searches for the sentinel
                ' anywhere in the answer.
                If (s = "<&PORT_DISCONNECT>") Then
                    UserPort = Nothing  'Disconnects Browser/TCL to resolve problem in TCL's Select List Processor
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same argument routing as IInput, but never reads the mock queue or checks the batch
    ''' and phantom flags, so it always asks the port.
    ''' </summary>
    Public Sub IInputUT(ByRef s As Object, _
      Optional ByVal a1 As Object = Nothing, _
      Optional ByVal a2 As Object = Nothing)


        'This function will try to accommodate different descripancies in user function calls
        'Function IINPUT(sAns,bCase,bEcho,tTimeFor)
        'If passed boolean value in bCase then will change bEcho to bCase and use whatever the bEcho will be set
        'And will also set bEcho to nothing so it will not be passed to TCL

        If IsNothing(a1) Then
            UserPort.IInput(s, , True, -1)
        ElseIf IsNothing(a2) Then
            Select Case VarType(a1)
                Case vbInteger, vbDouble, vbLong
                    UserPort.IInput(s, a1, True, -1)
                Case vbBoolean
                    UserPort.IInput(s, , a1, -1)
                Case vbString
                    Dim sCondition As String
                    sCondition = Trim(LCase(a1))
                    Select Case sCondition
                        Case "true", "false"
                            UserPort.IInput(s, , CBool(a1), -1)
                        Case ":"
                            UserPort.IInput(s, , False, -1)
                        Case Else
                            If IsNumeric(a1) Then
                                UserPort.IInput(s, a1, True, -1)
                            Else
                                UserPort.IInput(s, , a1, -1)
                            End If
                    End Select
                Case Else
                    UserPort.IInput(s, , a1, -1)
            End Select
        Else
            UserPort.IInput(s, a1, a2, -1)
        End If

        ' The answer comes back trimmed and in upper case. An empty answer becomes Nothing, so
        ' callers test for Nothing rather than "".
        s = Trim(UCase(s))
        If (s = "") Then s = Nothing

        ' Upper-casing leaves the sentinel unchanged, so this check still matches after the
        ' normalisation above.
        If (s = "<&PORT_DISCONNECT>") Then
            UserPort = Nothing  'Disconnects Browser/TCL to resolve problem in TCL's Select List Processor
        End If


    End Sub

    ''' <summary>
    ''' Delegates to IInput with no extra arguments, so mock answers and batch or phantom handling
    ''' apply here too.
    ''' </summary>
    Function IInputFor(ByRef s As Object, ByVal nLen As Integer, ByVal bNewLine As Boolean, ByVal timeFor As Integer) As Boolean
        'bNewLine - true to add a new line to end of input
        'timeFor - Timeout for  in seconds
        'nLen - Character Length for input.
        IInput(s)
        ' Uses InStr, so an answer that merely contains the sentinel also drops the port.
        If InStr(s, "<&PORT_DISCONNECT>") > 0 Then
            UserPort = Nothing
        End If
    End Function

    ''' <summary>
    ''' Asks the port with -2 in the second slot. It returns the character code of a one-character
    ''' answer, so "A" gives 65. Any other length gives Nothing.
    ''' </summary>
    Public Sub IIn(ByRef sChr As Object)
        Dim sAns As String
        UserPort.IInput(sAns, -2, True, -1)
        If Len(sAns) = 1 Then
            sChr = Asc(sAns)
        Else
            sChr = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Like IIn, but passes 1 in the second slot and timeFor in the fourth. The function returns
    ''' whatever the port's IInput call returns.
    ''' </summary>
    Function IInFor(ByRef sChr As Object, ByVal timeFor As Integer) As Boolean
        Dim sAns As String
        IInFor = UserPort.IInput(sAns, 1, True, timeFor)
        If Len(sAns) = 1 Then
            sChr = Asc(sAns)
        Else
            sChr = Nothing
        End If
    End Function

    ''' <summary>
    ''' Passes straight to the port. PPrint below does the same through the port's PPrint.
    ''' </summary>
    Public Sub Crt(ByVal s As Object, Optional ByVal NEWLINE As Boolean = True)
        UserPort.CRT(s, NEWLINE)
    End Sub

    Public Sub PPrint(Optional ByRef s As Object = "", Optional ByVal NEWLINE As Boolean = True)
        UserPort.PPrint(s, NEWLINE)
    End Sub

    ''' <summary>
    ''' y defaults to -1 when the caller gives only x. Both values go to the port unchanged.
    ''' </summary>
    Public Function TTag(ByVal x As Integer, Optional ByVal y As Integer = -1) As String
        TTag = UserPort.TTag(x, y)
    End Function

    ''' <summary>
    ''' Returns the port's last error detail. The read, write and delete wrappers treat any
    ''' non-empty value as a failure: they log it and skip cache updates.
    ''' </summary>
    Public Function ErrorDetail()
        ErrorDetail = UserPort.ErrorDetail
    End Function

    ''' <summary>
    ''' For non-MV data stores the name is rewritten before opening, and because FFILE is ByRef the
    ''' caller sees the new name. For example, "DICT Cust.Master" becomes "dict cust_master" and
    ''' then "cust_master_dict".
    ''' </summary>
    Public Function OOPen(ByRef FFILE, ByRef FileVariable) As Boolean

        Dim sAlert As Object

        If Left(gsDataStore, 2) <> "MV" Then
            FFILE = LCase(FFILE)
            FFILE = Replace(FFILE, ".", "_")
            FFILE = Replace(FFILE, "-", "_")
            If Left(FFILE, 5) = "dict " Then FFILE = Trim(Mid(FFILE, 6)) & "_dict"
            Select Case FFILE
                ' The bare names "table" and "key" are mapped to "table_px" and "key_px". RRead's
                ' cache list includes "table_px".
                Case "table" : FFILE = "table_px"
                Case "key" : FFILE = "key_px"
            End Select
        End If

        OOPen = UserPort.OOPen(FFILE, FileVariable)
        If OOPen Then
            ' On success, every space is removed from the returned file variable. The cache keys
            ' built from it later never contain spaces.
            FileVariable = Replace(FileVariable, " ", "")
        Else
            sAlert = "OOpen ERROR! '" & FFILE & "' " & ErrorDetail()
            DEBUGLOG(sAlert)
        End If
    End Function

    Public Function CClose(ByRef FileVariable) As Boolean
        CClose = UserPort.CClose(FileVariable)
    End Function

    ''' <summary>
    ''' Asks the port for the data store on every call instead of reading gsDataStore. MV1 and MV2
    ''' get "DELETE file *", and anything else gets SQL "DELETE FROM table". The function returns
    ''' False only when the reply is exactly "ERROR".
    ''' </summary>
    Public Function ClearFile(ByRef FileTableName) As Boolean

        ClearFile = True
        Dim sDataStore As String
        sDataStore = ExecutePS("SYSTEM DATASTORE")
        Select Case sDataStore
            Case "MV1", "MV2"
                If ExecutePS("DELETE " & FileTableName & " *") = "ERROR" Then ClearFile = False
            Case Else
                If ExecutePS("DELETE FROM " & FileTableName) = "ERROR" Then ClearFile = False
        End Select
    End Function

    ''' <summary>
    ''' Returns True on a cache hit or a successful port read. An empty ItemID or FileVariable sets
    ''' ITEM to "" and returns False without calling the port.
    ''' </summary>
    Public Function RRead(ByRef ITEM, ByRef FileVariable, ByRef ItemID) As Boolean

        Dim nArrayIndex As Integer
        Dim bCache As Boolean
        Dim sFVItemID As String
        Dim sFVOnly As String
        Dim sAlert As Object

        If CStr(ItemID) = "" Then
            ITEM = ""
            sAlert = "RREAD ALERT, ItemID = '' so exit function (FV = '" & FileVariable & "')"
            DEBUGLOG(sAlert)
        ElseIf FileVariable = "" Then
            ITEM = ""
            sAlert = "RREAD ALERT, FileVariable = '' so exit function."
            DEBUGLOG(sAlert)
        Else
            ' The cache key joins the file variable and item ID with ý. The write wrappers, RReadV
            ' and Delete build the same key, so they find the same entry.
            sFVItemID = FileVariable & "ý" & ItemID
            ' On a hit the port is not called at all, so changes made to the item outside these
            ' wrappers are not seen.
            If Locate(sFVItemID, "IN", gsCacheID, "SETTING", nArrayIndex) Then
                ITEM = msCache(nArrayIndex)
                bCache = True
                sAlert = "   RREAD CACHED Item " & Left(ITEM, 40) & " ..."
                DEBUGLOG(sAlert)

            Else
                ' The port result is logged when ErrorDetail is non-empty, but only the Boolean
                ' result decides success and caching.
                RRead = UserPort.RRead(ITEM, FileVariable, ItemID)
                If (ErrorDetail() > "") Then
                    sAlert = "RREAD ErrorDetail = " & ErrorDetail() & vbNewLine & _
                    "    FV = " & FileVariable & ", ID = " & ItemID
                    DEBUGLOG(sAlert)
                End If
                bCache = RRead

                ' Only items that were read, from the files listed below, are added to the cache,
                ' chosen by the second dot-separated field of the file variable, compared in lower
                ' case.
                sFVOnly = LCase(Field(FileVariable, ".", 2))
                ' Clearing sFVOnly on a failed read keeps missing items out of the cache, because
                ' "" matches no case below.
                If Not RRead Then sFVOnly = ""
                Select Case sFVOnly
                    Case "table", "table_px", "w3html", "syscon", "w3syscon", "w3guests"
                        ' The key is passed with -1 as the position. The item text is then stored
                        ' at the index equal to the entry count, the position Locate reports for
                        ' the last entry. For example, with two keys already listed the new one is
                        ' entry 3 and goes into msCache(3).
                        gsCacheID = RReplace(gsCacheID, -1, sFVItemID, Nothing, Nothing)
                        nArrayIndex = DCount(gsCacheID, "þ")
                        ReDim Preserve msCache(nArrayIndex)
                        msCache(nArrayIndex) = ITEM
                End Select
            End If
        End If
        Return bCache
    End Function

    ''' <summary>
    ''' Writes through the port and then, if no error detail was reported, refreshes the cached
    ''' copy. Writes never add a new cache entry; they only update one already read by RRead.
    ''' </summary>
    Public Function WWrite(ByRef ITEM, ByRef FileVariable, ByRef ItemID) As Boolean

        Dim nArrayIndex As Integer
        Dim sAlert As String

        ' An empty ItemID skips the write, and the function returns False.
        If CStr(ItemID) = "" Then
            sAlert = "WWRITE ALERT, ItemID = '' so exit function (FV = '" & FileVariable & "')"
            DEBUGLOG(sAlert)
        Else
            WWrite = UserPort.WWrite(ITEM, FileVariable, ItemID)
            If (ErrorDetail() > "") Then
                sAlert = "WWRITE ErrorDetail = " & ErrorDetail()
                DEBUGLOG(sAlert)
            Else
                sAlert = FileVariable & "ý" & ItemID
                If Locate(sAlert, "IN", gsCacheID, "SETTING", nArrayIndex) Then
                    msCache(nArrayIndex) = ITEM
                End If
            End If
        End If
        Return WWrite
    End Function

    ''' <summary>
    ''' Passes the read straight to the port without cache, logging or empty-ID checks.
    ''' </summary>
    Public Function RReadTR(ByRef ITEM, ByRef FileVariable, ByRef ItemID) As Boolean
        'Read an item exactly; no translate
        RReadTR = UserPort.RReadTR(ITEM, FileVariable, ItemID)
    End Function

    ''' <summary>
    ''' Goes straight to the port with no cache lookup or cache insert. An empty ItemID sets ITEM to
    ''' "" and returns False.
    ''' </summary>
    Public Function RReadU(ByRef ITEM, ByRef FileVariable, ByRef ItemID) As Boolean
        Dim sAlert As Object
        If CStr(ItemID) = "" Then
            ITEM = ""
            sAlert = "RREADU ALERT, ItemID = '' so exit function (FV = '" & FileVariable & "')"
            DEBUGLOG(sAlert)
        Else
            RReadU = UserPort.RReadU(ITEM, FileVariable, ItemID)
            If (ErrorDetail() > "") Then
                sAlert = "RREADU ErrorDetail = " & ErrorDetail()
                DEBUGLOG(sAlert)
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads a single attribute. It uses the cached item when one exists and asks the port
    ''' otherwise. The return value is True on a cache hit or a successful port read.
    ''' </summary>
    Public Function RReadV(ByRef Value, ByRef FileVariable, ByRef ItemID, ByRef FieldNumber) As Boolean

        Dim i As Integer
        Dim bCache As Boolean
        Dim sAlert As Object

        If CStr(ItemID) = "" Then
            Value = ""
            sAlert = "RREADV ALERT, ItemID = '' so exit function (FV = '" & FileVariable & "')"
            DEBUGLOG(sAlert)
        Else
            ' A case-insensitive substring test is a quick pre-check. Locate then confirms an
            ' exact entry before the cached text is used.
            If InStr(1, gsCacheID, FileVariable & "ý" & ItemID, vbTextCompare) <> 0 Then
                If (Locate(FileVariable & "ý" & ItemID, "IN", gsCacheID, "SETTING", i)) Then
                    ' FieldNumber selects the attribute from the cached item, so no port call is
                    ' made. The GoTo skips the port read, and bCache carries the True result.
                    Value = Extract(msCache(i), FieldNumber, 0, 0)
                    bCache = True
                    GoTo S200
                End If
            End If

            RReadV = UserPort.RReadV(Value, FileVariable, ItemID, FieldNumber)
            If (ErrorDetail() > "") Then
                sAlert = "RREADV ErrorDetail = " & ErrorDetail()
                DEBUGLOG(sAlert)
            End If
            bCache = RReadV

S200:
        End If
        Return bCache
    End Function

    ''' <summary>
    ''' Goes straight to the port with no cache lookup. An empty ItemID sets Value to "" and returns
    ''' False.
    ''' </summary>
    Public Function RReadVU(ByRef Value, ByRef FileVariable, ByRef ItemID, ByRef FieldNumber) As Boolean

        Dim sAlert As Object
        If CStr(ItemID) = "" Then
            Value = ""
            sAlert = "RReadVU ALERT, ItemID = '' so exit function (FV = '" & FileVariable & "')"
            DEBUGLOG(sAlert)
        Else
            RReadVU = UserPort.RReadVU(Value, FileVariable, ItemID, FieldNumber)
            If (ErrorDetail() > "") Then
                sAlert = "RREADVU ErrorDetail = " & ErrorDetail()
                DEBUGLOG(sAlert)
            End If
        End If
        Return RReadVU
    End Function

    ''' <summary>
    ''' Same pattern as WWrite, but through the port's WWriteU. A cached copy is replaced with ITEM
    ''' only when no error detail was reported.
    ''' </summary>
    Public Function WWriteU(ByRef ITEM, ByRef FileVariable, ByRef ItemID) As Boolean

        Dim i As Integer
        Dim sAlert As Object

        If CStr(ItemID) = "" Then
            sAlert = "WWRITEU ALERT, ItemID = '' so exit function (FV = '" & FileVariable & "')"
            DEBUGLOG(sAlert)
        Else
            WWriteU = UserPort.WWriteU(ITEM, FileVariable, ItemID)
            If (ErrorDetail() > "") Then
                sAlert = "WWRITEU ErrorDetail = " & ErrorDetail()
                DEBUGLOG(sAlert)
            Else
                sAlert = FileVariable & "ý" & ItemID
                If Locate(sAlert, "IN", gsCacheID, "SETTING", i) Then
                    msCache(i) = ITEM
                End If
            End If
        End If
        Return WWriteU
    End Function

    ''' <summary>
    ''' Writes one attribute through the port. It then patches that attribute in any cached copy, so
    ''' RReadV and RRead return the new value.
    ''' </summary>
    Public Function WWriteV(ByRef Value, ByRef FileVariable, ByRef ItemID, ByRef FieldNumber) As Boolean

        Dim i As Integer
        Dim sAlert As Object

        If CStr(ItemID) = "" Then
            sAlert = "WWRITEV ALERT, ItemID = '' so exit function (FV = '" & FileVariable & "')"
            DEBUGLOG(sAlert)
        Else
            WWriteV = UserPort.WWriteV(Value, FileVariable, ItemID, FieldNumber)
            If (ErrorDetail() > "") Then
                sAlert = "WWRITEV ErrorDetail = " & ErrorDetail()
                DEBUGLOG(sAlert)
            Else
                sAlert = FileVariable & "ý" & ItemID
                If Locate(sAlert, "IN", gsCacheID, "SETTING", i) Then
                    ' FieldNumber is the attribute position inside the cached item, matching the
                    ' position written through the port.
                    msCache(i) = RReplace(msCache(i), FieldNumber, Value, Nothing, Nothing)
                End If
            End If
        End If
        Return WWriteV
    End Function

    ''' <summary>
    ''' Same as WWriteV, but through the port's WWriteVU.
    ''' </summary>
    Public Function WWriteVU(ByRef Value, ByRef FileVariable, ByRef ItemID, ByRef FieldNumber) As Boolean

        Dim i As Integer
        Dim sAlert As Object
        If CStr(ItemID) = "" Then
            sAlert = "WWRITEVU ALERT, ItemID = '' so exit function (FV = '" & FileVariable & "')"
            DEBUGLOG(sAlert)
        Else
            WWriteVU = UserPort.WWriteVU(Value, FileVariable, ItemID, FieldNumber)
            If (ErrorDetail() > "") Then
                sAlert = "WWRITEVU ErrorDetail = " & ErrorDetail()
                DEBUGLOG(sAlert)
            Else
                sAlert = FileVariable & "ý" & ItemID
                If Locate(sAlert, "IN", gsCacheID, "SETTING", i) Then
                    msCache(i) = RReplace(msCache(i), FieldNumber, Value, Nothing, Nothing)
                End If
            End If
        End If
        Return WWriteVU
    End Function

    ''' <summary>
    ''' Both arguments default to "", and the values are passed to the port as given. The cache is
    ''' not touched, and the call is always logged.
    ''' </summary>
    Public Sub RELEASE(Optional ByVal FileVariable As Object = "", _
                       Optional ByVal ItemID As Object = "")
        Dim sAlert As Object
        UserPort.RRelease(FileVariable, ItemID)
        sAlert = "RELEASE FV = " & FileVariable & ", ID = " & ItemID
        DEBUGLOG(sAlert)

    End Sub

    ''' <summary>
    ''' Deletes through the port. When no error detail was reported, it retires the cache entry so a
    ''' later RRead goes back to the port.
    ''' </summary>
    Public Function Delete(ByRef FileVariable, ByRef ItemID) As Boolean

        Dim i As Integer
        Dim sAlert As Object
        sAlert = "Delete FV = " & FileVariable & ", ID = " & ItemID
        DEBUGLOG(sAlert)

        Delete = UserPort.Delete(FileVariable, ItemID)
        If (ErrorDetail() > "") Then
            sAlert = "Delete ERROR on Delete = " & ErrorDetail()
            DEBUGLOG(sAlert)
        Else
            sAlert = FileVariable & "ý" & ItemID
            If Locate(sAlert, "IN", gsCacheID, "SETTING", i) Then
                ' The key is overwritten with a marker instead of being removed. Removing it would
                ' shift the positions of later keys and break their link to msCache indexes.
                gsCacheID = RReplace(gsCacheID, i, "##Deleted##", Nothing, Nothing)
            End If
        End If
        sAlert = "   delete end function"
        DEBUGLOG(sAlert)

    End Function

    ''' <summary>
    ''' Runs a command through the port and returns its reply. For SELECT, PSELECT, QSELECT,
    ''' SSELECT, SORT and LIST (checked on the upper-cased first word) it also resets the ReadNext
    ''' cursor.
    ''' </summary>
    Function ExecutePS(ByVal sCmd As String) As String

        Dim sVerb As String

        ExecutePS = UserPort.ExecutePS(sCmd)
        sVerb = UCase(Trim(Field(sCmd, " ", 1)))
        Select Case sVerb
            Case "SELECT", "PSELECT", "QSELECT", "SSELECT", "SORT", "LIST"
                ' The cursor is set to 0 only when the reply has at least two Chr(254)-delimited
                ' parts, so the next ReadNext fetches row 1. Otherwise it stays at -2, and the
                ' first ReadNext asks for row -1.
                mnSelectResultIndex = -2
                If (DCount(ExecutePS, Chr(254)) >= 2) Then mnSelectResultIndex = 0
        End Select
    End Function

    ''' <summary>
    ''' Returns the raw query reply. On return, sTable holds the rendered report and sAlert holds
    ''' any warning. A "HTML" delimiter gives an HTML table; any other value gives lines separated
    ''' by vbCr with columns split by that delimiter. nLimit of 0 or less means no item limit.
    ''' </summary>
    Function ExecuteQuery(ByRef sQuery As Object, ByRef sTable As Object, ByRef sAlert As Object, Optional ByVal sDelimiter As String = "HTML", Optional ByVal nLimit As Integer = 500)
        If (Left(gsDataStore, 2) = "MV") Then
            Return ExecuteQueryMV(sQuery, sTable, sAlert, sDelimiter, nLimit)
        End If

        sAlert = ""
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim m As Integer
        Dim x As Integer
        Dim nAttr As Integer
        Dim nCount As Integer
        Dim nValues As Integer
        Dim nNotRRead As Integer
        Dim nWidth As Integer
        Dim nItemCount As Integer
        Dim bAddIDCol As Integer
        Dim s As String
        Dim s1 As String
        Dim sNewBrk As String
        Dim sFType As String
        Dim sItem As String
        Dim sAll As String
        Dim sFields As String
        Dim sData As String
        Dim sFileVariable As String
        Dim sFVDict As String
        Dim sItemID As String
        Dim sVar As String
        Dim bFound As Boolean
        Dim bSubTotals As Boolean
        Dim bBreak As Boolean
        Dim bTotals As Boolean
        Dim aJustify() As String
        Dim aRow() As String
        Dim aData() As String
        Dim aBreaks() As String
        Dim aTotals(,) As System.Decimal
        Dim sb As System.Text.StringBuilder

        ' In the reply, attribute 3 lists the requested fields (Chr(253)-separated), attribute 5
        ' holds options checked for ID-SUPP, and attribute 6 holds the query tokens searched for
        ' TOTAL and BREAK-ON.
        Dim sQueryResult As String = ExecutePS(sQuery)
        ExecuteQuery = sQueryResult

        sFields = Extract(sQueryResult, 3, 0, 0)
        ' Wrapping the token list in ý lets the searches below match whole tokens. For example,
        ' "ýTOTALýAMTý" cannot match inside "ýTOTALýAMT2ý".
        sAll = "ý" & Extract(sQueryResult, 6, 0, 0) & "ý"
        ' Double spaces are collapsed until none are left, so Field(s, " ", 2) reliably gives the
        ' file name. "LIST  dict  cust" becomes "LIST dict cust".
        s = Replace(Trim(sQuery), "  ", " ")
        Do
            bFound = False
            If InStr(s, "  ") Then
                s = Replace(s, "  ", " ")
                bFound = True
            End If
        Loop Until (bFound = False)
        sTable = Field(s, " ", 2)

        ' The "dict name" form is rewritten into one word. "LIST dict cust NAME" becomes "LIST
        ' cust_dict NAME", so sTable becomes "cust_dict".
        If LCase(sTable) = "dict" Then
            s = Replace(s, " dict " & Field(s, " ", 3), " " & Field(s, " ", 3) & "_dict", 1, 1, vbTextCompare)
            sTable = Field(s, " ", 2)
        End If

        'OOpen the table
        If Not OOPen(sTable, sFileVariable) Then
            ' If the file cannot be opened, only sAlert is set, sTable keeps the file name, and no
            ' report is built.
            sAlert = "Can not open file/table '" & sTable & "', System message(if any) = '" & ErrorDetail() & "'"
        Else
            'OOpen the relavant dictionary
            OOPen("DICT " & sTable, sFVDict)

            'Get the attributes/fields and build the report
            nCount = DCount(sFields, Chr(253))
            ' Each requested field is resolved to a dictionary item in aData(1..nCount). Those
            ' items supply attribute 1 type, 2 attribute number, 3 heading, 7 conversion, 8
            ' correlative, 9 justification and 10 width.
            If (nCount >= 1) Then
                ReDim aData(nCount)
                For nAttr = 1 To nCount
                    sItem = Field(sFields, Chr(253), nAttr)
                    If (RRead(aData(nAttr), sFVDict, sItem) = False) Then
                        'This is NOT an attribute number or name
                        '   Check if underscore char is used in place of dot char
                        If InStr(sItem, ".") Then
                            ' A name containing a dot is retried with underscores. OOPen rewrites
                            ' dots to underscores the same way for non-MV stores.
                            Call RRead(aData(nAttr), sFVDict, Replace(sItem, ".", "_"))
                        ElseIf UCase(Left(sItem, 1)) = "A" And IsNumeric(Mid(sItem, 2)) Then
                            ' A name such as "A7" with no dictionary item gets a made-up item of
                            ' type A that reads attribute 7, with "A7" as its heading.
                            aData(nAttr) = "Aþ" & Mid(sItem, 2) & "þ" & UCase(sItem) & "þþþþþþþþþþ"
                        End If
                    End If
                    If (aData(nAttr) > "") Then
                        ' A blank heading falls back to the field name as typed in the query.
                        If (Trim(Extract(aData(nAttr), 3, 0, 0)) = "") Then
                            aData(nAttr) = RReplace(aData(nAttr), 3, sItem, Nothing, Nothing)
                        End If

                        'Poor mans method of determing if this field is a total
                        j = InStr(1, sAll, "ýTOTALý" & sItem & "ý", vbTextCompare)
                        ' Attribute 4 of the dictionary copy is overwritten with the Tø marker for
                        ' total columns, and any TOTAL field turns on totals for the whole report.
                        ' A match must start after position 1.
                        If (j > 1) Then
                            aData(nAttr) = RReplace(aData(nAttr), 4, "Tø", Nothing, Nothing)
                            bTotals = True
                        End If
                        'Poor mans method of determing if this field is a BREAK-ON field
                        j = InStr(1, sAll, "ýBREAK-ONý" & sItem & "ü", vbTextCompare)
                        ' BREAK-ON needs the ü character right after the field name, while TOTAL
                        ' needs ý. When it matches, attribute 5 is overwritten with the Bø marker.
                        If (j > 1) Then
                            aData(nAttr) = RReplace(aData(nAttr), 5, "Bø", Nothing, Nothing)
                        End If

                    Else
                        ' An unresolved field gets type "ERROR". Its first letter is not A, D or
                        ' S, so its cells stay empty while the heading shows "ERROR(name)".
                        aData(nAttr) = "ERRORþþERROR(" & sItem & ")"
                    End If
                    ' Runs on every column, including ERROR placeholders. It only changes items
                    ' whose correlative qualifies.
                    Call CORREL_PROCESS(aData(nAttr), sFVDict)
                Next
            Else
                ' With no field list, dictionary items 1, 2, 3 and so on become the columns, up to
                ' 1000. Misses are counted in total, not in a row, so the fourth missing number
                ' anywhere ends the scan.
                nNotRRead = 0
                nAttr = 0
                ReDim aData(0)
                i = 1
                Do
                    If RRead(sVar, sFVDict, i) Then
                        nAttr += 1
                        ReDim Preserve aData(nAttr)
                        aData(nAttr) = sVar
                        Call CORREL_PROCESS(aData(nAttr), sFVDict)
                    Else
                        nNotRRead += 1
                        If (nNotRRead = 4) Then Exit Do
                    End If
                    i += 1
                Loop While i <= 1000
                nCount = nAttr
            End If

            'Build report header
            sb = New System.Text.StringBuilder
            ' The HTML header row opens the table. In delimited mode the header has no leading
            ' line break, and each body line starts with vbCr.
            If sDelimiter = "HTML" Then
                sb.Append("<table border=1 bordercolor=""#f0f0f0"" cellspacing=0 cellpadding=1 style=""background-Color:white;font-family:arial;font-size:12px"">" & vbNewLine)
                sb.Append("<tr style=""background-color:navy;color:white;font-weight:bold"">" & vbNewLine)
            End If

            bAddIDCol = 0
            ' The ItemID column is added unless the options attribute contains ID-SUPP. bAddIDCol
            ' is numeric (0 or 1) because it is added into array indexes and column counts.
            If InStr(1, Extract(sQueryResult, 5, 0, 0), "ID-SUPP", vbTextCompare) = 0 Then
                If sDelimiter = "HTML" Then
                    sb.Append("<td width=15%>ItemID</td>" & vbNewLine)
                Else
                    sb.Append("ItemIDýLý15")
                End If
                bAddIDCol = 1
            End If

            ' bAddIDCol is 0 or 1 and shifts every column index: field i goes into slot i - 1 +
            ' bAddIDCol of aJustify and aRow, with slot 0 holding the ID when it is shown.
            ReDim aJustify(nCount - 1 + bAddIDCol)
            ReDim aRow(nCount - 1 + bAddIDCol)
            ReDim aBreaks(nCount)
            ReDim aTotals(nCount, 1)
            For i = 1 To nCount
                ' A missing or zero width falls back to 10.
                nWidth = Val(Extract(aData(i), 10, 0, 0))
                aJustify(i - 1 + bAddIDCol) = Extract(aData(i), 9, 0, 0)
                If (nWidth = 0) Then nWidth = 10
                If sDelimiter = "HTML" Then
                    sb.Append("<td valign=top style=""width:" & nWidth & "%"">" & System.Net.WebUtility.HtmlEncode(CStr(Extract(aData(i), 3, 1, 0))) & "</td>")
                Else
                    If (i > 1 Or bAddIDCol = 1) Then sb.Append(sDelimiter)
                    ' A delimited heading cell is the heading (its ý separators turned into ü),
                    ' then ý, the justification, ý and the width. For example, "Cust", "L" and 20
                    ' give "CustýLý20".
                    sb.Append(Replace(Extract(aData(i), 3, 0, 0), Chr(253), Chr(252)) & Chr(253) & aJustify(i - 1 + bAddIDCol) & Chr(253) & nWidth)
                End If
            Next
            If sDelimiter = "HTML" Then sb.Append("</tr>" & vbNewLine)

            'Output body of report
            nItemCount = 0
            ' IDs come from the select list left by the query through ExecutePS. ReadNext returns
            ' False when fetching the next row fails, which ends the loop.
            Do While ReadNext(sItemID, 0)
                nItemCount += 1
                ' A listed item that cannot be read stops the whole report with error 914 in
                ' sAlert. The rows built so far are still output.
                If Not RRead(sData, sFileVariable, sItemID) Then
                    sAlert = "ERROR [914] Item '" & sItemID & "' not found in table/file '" & sTable & "'"
                    Exit Do
                End If
                If bAddIDCol = 1 Then aRow(0) = sItemID
                m = 1
                bSubTotals = False

                'Prepare arrays with data:
                For i = 1 To nCount
                    sNewBrk = ""
                    ' Only dictionary types A, D and S produce a value. Any other type leaves
                    ' sNewBrk empty for that cell.
                    sFType = UCase(Left(Extract(aData(i), 1, 0, 0), 1))
                    Select Case sFType
                        Case "A", "D", "S"
                            ' Attribute number 0 shows the item ID. Any other number extracts that
                            ' attribute from the item.
                            If Extract(aData(i), 2, 0, 0) = "0" Then
                                sNewBrk = sItemID
                            Else
                                sNewBrk = Extract(sData, Val(Extract(aData(i), 2, 0, 0)), 0, 0)
                            End If
                            ' A non-blank correlative in attribute 8 is evaluated against the
                            ' whole item before conversion, totals and break checks.
                            s = Trim(Extract(aData(i), 8, 0, 0))
                            If s > "" Then
                                sNewBrk = CORRELATIVE_EVAL(sNewBrk, s, sData, sItemID, sFileVariable)
                            End If

                            'This is where totals are accumulated on current page
                            If bTotals Then
                                ' Every value of a multivalued cell is added to both the grand
                                ' total (column 0) and the running subtotal (column 1). For
                                ' example, "5ý7" adds 12 to each. Val gives 0 for text that is not
                                ' numeric.
                                If (Extract(aData(i), 4, 0, 0) = "Tø") Then
                                    For x = 1 To DCount(sNewBrk, Chr(253))
                                        aTotals(i, 0) += Val(Extract(sNewBrk, 1, x, 0))
                                        aTotals(i, 1) += Val(Extract(sNewBrk, 1, x, 0))
                                    Next
                                End If

                                'Break of some sort?
                                If (Extract(aData(i), 5, 0, 0) = "Bø") Then
                                    ' A subtotal row is output when a break column's value changes
                                    ' after the first item, and at most once per item. Columns are
                                    ' handled left to right, so total columns before the break
                                    ' column already include the current item.
                                    If (sNewBrk <> aBreaks(i)) And (nItemCount > 1) And (bSubTotals = False) Then
                                        bSubTotals = True
                                        bBreak = True
                                        'Output subtotals:
                                        If (sDelimiter = "HTML") Then
                                            sb.Append("<tr style=font-weight:bold><td>SubTotal(s)</td>")
                                        Else
                                            sb.Append(vbCr & "SubTotal(s)")
                                        End If
                                        ' The "SubTotal(s)" label takes the first cell. Slot l
                                        ' maps to field l + 1 - bAddIDCol. With the ID column, l =
                                        ' 1 is field 1. Without it, the label covers field 1's
                                        ' slot and l = 1 is field 2.
                                        For l = 1 To nCount - 1 + bAddIDCol
                                            ' Only Tø columns print a value, and their subtotal is
                                            ' reset to 0 once printed. The grand total in column 0
                                            ' keeps growing.
                                            If (Extract(aData(l + 1 - bAddIDCol), 4, 0, 0) = "Tø") Then
                                                s = aTotals(l + 1 - bAddIDCol, 1)
                                                aTotals(l + 1 - bAddIDCol, 1) = 0
                                                s1 = Trim(Extract(aData(l + 1 - bAddIDCol), 7, 0, 0))
                                                If s1 > "" Then s = OConv(s, s1)
                                            Else
                                                s = ""
                                            End If

                                            If sDelimiter = "HTML" Then
                                                If s = "" Then s = "&nbsp;"
                                                If (aJustify(l) = "R") Then
                                                    sb.Append("<td align=right>" & s & "</td>")
                                                Else
                                                    sb.Append("<td>" & s & "</td>")
                                                End If
                                            Else
                                                sb.Append(sDelimiter & s)
                                            End If
                                        Next
                                        If sDelimiter = "HTML" Then sb.Append("</tr>" & vbNewLine)
                                    End If
                                    ' The new break value is stored even on the first item, so the
                                    ' second item is compared against it.
                                    aBreaks(i) = sNewBrk
                                End If
                            End If

                            ' Each value is converted separately with the column's conversion. A
                            ' "####" result keeps the raw value instead.
                            s = Trim(Extract(aData(i), 7, 0, 0))
                            If s > "" Then
                                For x = 1 To DCount(sNewBrk, Chr(253))
                                    s1 = OConv(Extract(sNewBrk, 1, x, 0), s)
                                    If s1 <> "####" Then
                                        sNewBrk = RReplace(sNewBrk, 1, x, s1, Nothing)
                                    End If
                                Next
                            End If

                            'Account for Multivalue fields:
                            If (InStr(sNewBrk, Chr(253)) <> 0) Then
                                ' m becomes the largest value count among this item's columns, and
                                ' that many lines are output for the item.
                                nValues = DCount(sNewBrk, Chr(253))
                                If (nValues > m) Then m = nValues
                            End If
                    End Select
                    ' Stored at the shifted slot, so with the ID column field 1 goes to aRow(1)
                    ' and the ID sits in aRow(0).
                    aRow(i - 1 + bAddIDCol) = sNewBrk
                Next

                'Build report Item line(s):
                For k = 1 To m
                    If sDelimiter = "HTML" Then
                        ' Line k of an item takes the k-th value of every column. An odd item
                        ' count gives a yellow background, so items alternate colours. For
                        ' example, a column "aýbýc" with m = 3 gives three lines.
                        If nItemCount / 2 = nItemCount \ 2 Then
                            s = "<tr>"
                        Else
                            s = "<tr style=""background-color:#ffffa0"">"
                        End If
                        sb.Append(s)
                    Else
                        sb.Append(vbCr)
                    End If

                    For l = 0 To nCount - 1 + bAddIDCol
                        s = Extract(aRow(l), 1, k, 0)
                        If (sDelimiter = "HTML") Then
                            s = System.Net.WebUtility.HtmlEncode(s)
                            If s = "" Then s = "&nbsp;"
                            If (aJustify(l) = "R") Then
                                sb.Append("<td align=right>" & s & "</td>")
                            Else
                                sb.Append("<td>" & s & "</td>")
                            End If
                        Else
                            If l > 0 Then
                                sb.Append(sDelimiter & s)
                            Else
                                sb.Append(s)
                            End If
                        End If
                    Next
                Next
                If sDelimiter = "HTML" Then sb.Append("</tr>" & vbNewLine)

                ' When the limit is reached, the loop stops after outputting that item and leaves
                ' a note in sAlert.
                If nLimit > 0 AndAlso nItemCount >= nLimit Then
                    sAlert = "Report cut short as it is over its reasonable display limit of " & nLimit & " items."
                    Exit Do
                End If
            Loop

            ' If any break happened, a final subtotal row closes the last group, using the same
            ' layout as the rows output inside the loop.
            If bBreak Then
                'Output subtotals:
                If (sDelimiter = "HTML") Then
                    sb.Append("<tr style=font-weight:bold><td>SubTotal(s)</td>")
                Else
                    sb.Append(vbCr & "SubTotal(s)")
                End If
                For l = 1 To nCount - 1 + bAddIDCol
                    If (Extract(aData(l + 1 - bAddIDCol), 4, 0, 0) = "Tø") Then
                        s = aTotals(l + 1 - bAddIDCol, 1)
                        aTotals(l + 1 - bAddIDCol, 1) = 0
                        s1 = Trim(Extract(aData(l + 1 - bAddIDCol), 7, 0, 0))
                        If s1 > "" Then s = OConv(s, s1)
                    Else
                        s = ""
                    End If

                    If sDelimiter = "HTML" Then
                        If s = "" Then s = "&nbsp;"
                        If (aJustify(l) = "R") Then
                            sb.Append("<td align=right>" & s & "</td>")
                        Else
                            sb.Append("<td>" & s & "</td>")
                        End If
                    Else
                        sb.Append(sDelimiter & s)
                    End If
                Next
                If (sDelimiter = "HTML") Then
                    sb.Append("</tr>" & vbNewLine)
                End If
            End If

            ' In HTML, a label row spans all nCount + bAddIDCol columns, and the totals row
            ' follows it. In delimited mode, "TOTAL(S)" is followed by one empty cell per
            ' remaining column. The values line then starts on the next vbCr without a leading
            ' delimiter.
            If (bTotals) Then
                If (sDelimiter = "HTML") Then
                    sb.Append("<tr style=font-weight:bold><td colspan=" & nCount + bAddIDCol & ">Total(s)</td></tr>")
                    sb.Append(vbNewLine & "<tr style=font-weight:bold>")
                Else
                    sb.Append(vbCr & "TOTAL(S)")
                    For l = 1 To nCount - 1 + bAddIDCol
                        sb.Append(sDelimiter)
                    Next
                    sb.Append(vbCr)
                End If

                ' Slot 0 is the ID column when it is shown, and it maps to aData(0), which is
                ' never filled, so it gets no total. Tø columns print their grand total, converted
                ' with attribute 7 if that is set.
                For l = 0 To nCount - 1 + bAddIDCol
                    If (Extract(aData(l + 1 - bAddIDCol), 4, 0, 0) = "Tø") Then
                        s = aTotals(l + 1 - bAddIDCol, 0)
                        s1 = Trim(Extract(aData(l + 1 - bAddIDCol), 7, 0, 0))
                        If s1 > "" Then s = OConv(s, s1)
                    Else
                        s = ""
                    End If

                    If sDelimiter = "HTML" Then
                        If s = "" Then s = "&nbsp;"
                        If (aJustify(l) = "R") Then
                            sb.Append("<td align=right>" & s & "</td>")
                        Else
                            sb.Append("<td>" & s & "</td>")
                        End If
                    Else
                        If l > 0 Then
                            sb.Append(sDelimiter & s)
                        Else
                            sb.Append(s)
                        End If
                    End If
                Next
                If sDelimiter = "HTML" Then sb.Append("</tr>")
            End If

            If sDelimiter = "HTML" Then sb.Append("</table>")

            ' The rendered report replaces the table name the caller passed in.
            sTable = sb.ToString
        End If

    End Function
    ''' <summary>
    ''' Builds the same report as ExecuteQuery for MV stores, but takes headings, formats and cell
    ''' values straight from the port's select results. It does not use dictionary reads or
    ''' ReadNext. The ItemID column is always present.
    ''' </summary>
    Function ExecuteQueryMV(ByRef sQuery As Object, ByRef sTable As Object, ByRef sAlert As Object, Optional ByVal sDelimiter As String = "HTML", Optional ByVal nLimit As Integer = 500)
        'populate sAlert with proper error if unable to generate report.
        sAlert = ""
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim m As Integer
        Dim x As Integer
        Dim nCount As Integer
        Dim nValues As Integer
        Dim nWidth As Integer
        Dim nRows As Integer
        Dim nItemCount As Integer
        Dim bAddIDCol As Integer
        Dim s As String
        Dim s1 As String
        Dim sNewBrk As String
        Dim sItem As String
        Dim sAll As String
        Dim bSubTotals As Boolean
        Dim bBreak As Boolean
        Dim bTotals As Boolean
        Dim aJustify() As String
        Dim aRow() As String
        Dim aData() As String
        Dim aBreaks() As String
        Dim aTotals(,) As System.Decimal
        Dim sb As System.Text.StringBuilder

        Dim sQueryResult As String = ExecutePS(sQuery)
        ExecuteQueryMV = sQueryResult
        ' On an "ERROR" reply the function returns at once, leaving sTable unchanged and sAlert
        ' empty.
        If (sQueryResult = "ERROR") Then Exit Function

        ' Attribute 1 of the reply gives the column count and attribute 2 the row count. The body
        ' loop uses the row count instead of reading until a fetch fails.
        nCount = Extract(sQueryResult, 1, 0, 0)
        nRows = Extract(sQueryResult, 2, 0, 0)
        sAll = "ý" & Extract(sQueryResult, 6, 0, 0) & "ý"

        'Get the attributes/fields and build the report
        ReDim aData(nCount)
        For i = 1 To nCount
            ' Row 0 of each column holds its descriptor. That descriptor is split on Chr(250) into
            ' heading, format and conversion.
            s = SelectResult(i, 0)
            sItem = Field(Extract(sQueryResult, 3, 0, 0), Chr(253), i)
            ' Builds a type A dictionary-shaped item: heading in attribute 3, conversion in 7, the
            ' format's first character as justification in 9, and the rest as width in 10. For
            ' example, the format "R12" gives justification "R" and width 12.
            aData(i) = "Aþ" & i & "þ" & Field(s, Chr(250), 1) & "þþþþ" & Field(s, Chr(250), 3) & "þþ" & Left(Field(s, Chr(250), 2), 1) & "þ" & Mid(Field(s, Chr(250), 2), 2)

            'Poor mans method of determing if this field is a total
            j = InStr(1, sAll, "ýTOTALý" & sItem & "ý", vbTextCompare)
            If (j > 1) Then
                aData(i) = RReplace(aData(i), 4, "Tø", Nothing, Nothing)
                bTotals = True
            End If
            'Poor mans method of determing if this field is a BREAK-ON field
            j = InStr(1, sAll, "ýBREAK-ONý" & sItem & "ü", vbTextCompare)
            If (j > 1) Then
                aData(i) = RReplace(aData(i), 5, "Bø", Nothing, Nothing)
            End If
        Next

        'Build report header
        sb = New System.Text.StringBuilder
        If sDelimiter = "HTML" Then
            sb.Append("<table border=1 bordercolor=""#f0f0f0"" cellspacing=0 cellpadding=1 style=""background-Color:white;font-family:arial;font-size:12px"">" & vbNewLine)
            sb.Append("<tr style=""background-color:navy;color:white;font-weight:bold"">" & vbNewLine)
        End If

        If sDelimiter = "HTML" Then
            sb.Append("<td width=15%>ItemID</td>" & vbNewLine)
        Else
            sb.Append("ItemIDýLý15")
        End If
        ' Always 1 here, so slot l maps straight to field l in the subtotal and total loops.
        bAddIDCol = 1

        ReDim aJustify(nCount - 1 + bAddIDCol)
        ReDim aRow(nCount - 1 + bAddIDCol)
        ReDim aBreaks(nCount)
        ReDim aTotals(nCount, 1)
        For i = 1 To nCount
            nWidth = Val(Extract(aData(i), 10, 0, 0))
            aJustify(i - 1 + bAddIDCol) = Extract(aData(i), 9, 0, 0)
            If (nWidth = 0) Then nWidth = 10
            If sDelimiter = "HTML" Then
                sb.Append("<td valign=top style=""width:" & nWidth & "%"">" & System.Net.WebUtility.HtmlEncode(CStr(Extract(aData(i), 3, 1, 0))) & "</td>")
            Else
                If (i > 1 Or bAddIDCol = 1) Then sb.Append(sDelimiter)
                sb.Append(Replace(Extract(aData(i), 3, 0, 0), Chr(253), Chr(252)) & Chr(253) & aJustify(i - 1 + bAddIDCol) & Chr(253) & nWidth)
            End If
        Next
        If sDelimiter = "HTML" Then sb.Append("</tr>" & vbNewLine)

        'Output body of report
        nItemCount = 0
        Do
            ' Stops after nRows items. SelectResult(0, n) gives each item ID, and SelectResult(i,
            ' n) gives the cell for column i.
            If (nItemCount = nRows) Then Exit Do

            nItemCount += 1
            aRow(0) = SelectResult(0, nItemCount)
            m = 1
            bSubTotals = False

            'Prepare arrays with data:
            For i = 1 To nCount
                ' Cell values are used as SelectResult returns them. This path has no correlative
                ' or OConv step for cells, and conversion applies only to totals.
                sNewBrk = SelectResult(i, nItemCount)

                'This is where totals are accumulated on current page
                If bTotals Then
                    If (Extract(aData(i), 4, 0, 0) = "Tø") Then
                        For x = 1 To DCount(sNewBrk, Chr(253))
                            aTotals(i, 0) += Val(Extract(sNewBrk, 1, x, 0))
                            aTotals(i, 1) += Val(Extract(sNewBrk, 1, x, 0))
                        Next
                    End If

                    'Break of some sort?
                    If (Extract(aData(i), 5, 0, 0) = "Bø") Then
                        If (sNewBrk <> aBreaks(i)) And (nItemCount > 1) And (bSubTotals = False) Then
                            bSubTotals = True
                            bBreak = True
                            'Output subtotals:
                            If (sDelimiter = "HTML") Then
                                sb.Append("<tr style=font-weight:bold><td>SubTotal(s)</td>")
                            Else
                                sb.Append(vbCr & "SubTotal(s)")
                            End If
                            For l = 1 To nCount - 1 + bAddIDCol
                                If (Extract(aData(l + 1 - bAddIDCol), 4, 0, 0) = "Tø") Then
                                    s = aTotals(l + 1 - bAddIDCol, 1)
                                    aTotals(l + 1 - bAddIDCol, 1) = 0
                                    s1 = Trim(Extract(aData(l + 1 - bAddIDCol), 7, 0, 0))
                                    If s1 > "" Then s = OConv(s, s1)
                                Else
                                    s = ""
                                End If

                                If sDelimiter = "HTML" Then
                                    If s = "" Then s = "&nbsp;"
                                    If (aJustify(l) = "R") Then
                                        sb.Append("<td align=right>" & s & "</td>")
                                    Else
                                        sb.Append("<td>" & s & "</td>")
                                    End If
                                Else
                                    sb.Append(sDelimiter & s)
                                End If
                            Next
                            If sDelimiter = "HTML" Then sb.Append("</tr>" & vbNewLine)
                        End If
                        aBreaks(i) = sNewBrk
                    End If
                End If

                'Account for Multivalue fields:
                If (InStr(sNewBrk, Chr(253)) <> 0) Then
                    nValues = DCount(sNewBrk, Chr(253))
                    If (nValues > m) Then m = nValues
                End If
                aRow(i - 1 + bAddIDCol) = sNewBrk
            Next

            'Build report Item line(s):
            For k = 1 To m
                If sDelimiter = "HTML" Then
                    If nItemCount / 2 = nItemCount \ 2 Then
                        s = "<tr>"
                    Else
                        s = "<tr style=""background-color:#ffffa0"">"
                    End If
                    sb.Append(s)
                Else
                    sb.Append(vbCr)
                End If

                For l = 0 To nCount - 1 + bAddIDCol
                    s = Extract(aRow(l), 1, k, 0)
                    If (sDelimiter = "HTML") Then
                        s = System.Net.WebUtility.HtmlEncode(s)
                        If s = "" Then s = "&nbsp;"
                        If (aJustify(l) = "R") Then
                            sb.Append("<td align=right>" & s & "</td>")
                        Else
                            sb.Append("<td>" & s & "</td>")
                        End If
                    Else
                        If l > 0 Then
                            sb.Append(sDelimiter & s)
                        Else
                            sb.Append(s)
                        End If
                    End If
                Next
            Next
            If sDelimiter = "HTML" Then sb.Append("</tr>" & vbNewLine)

            ' Same item limit rule as ExecuteQuery.
            If nLimit > 0 AndAlso nItemCount >= nLimit Then
                sAlert = "Report cut short as it is over its reasonable display limit of " & nLimit & " items."
                Exit Do
            End If

        Loop

        ' Closes the last break group. The subtotal and total layout below matches ExecuteQuery
        ' with the ID column present.
        If bBreak Then
            'Output subtotals:
            If (sDelimiter = "HTML") Then
                sb.Append("<tr style=font-weight:bold><td>SubTotal(s)</td>")
            Else
                sb.Append(vbCr & "SubTotal(s)")
            End If
            For l = 1 To nCount - 1 + bAddIDCol
                If (Extract(aData(l + 1 - bAddIDCol), 4, 0, 0) = "Tø") Then
                    s = aTotals(l + 1 - bAddIDCol, 1)
                    aTotals(l + 1 - bAddIDCol, 1) = 0
                    s1 = Trim(Extract(aData(l + 1 - bAddIDCol), 7, 0, 0))
                    If s1 > "" Then s = OConv(s, s1)
                Else
                    s = ""
                End If

                If sDelimiter = "HTML" Then
                    If s = "" Then s = "&nbsp;"
                    If (aJustify(l) = "R") Then
                        sb.Append("<td align=right>" & s & "</td>")
                    Else
                        sb.Append("<td>" & s & "</td>")
                    End If
                Else
                    sb.Append(sDelimiter & s)
                End If
            Next
            If (sDelimiter = "HTML") Then
                sb.Append("</tr>" & vbNewLine)
            End If
        End If

        If (bTotals) Then
            If (sDelimiter = "HTML") Then
                sb.Append("<tr style=font-weight:bold><td colspan=" & nCount + bAddIDCol & ">Total(s)</td></tr>")
                sb.Append(vbNewLine & "<tr style=font-weight:bold>")
            Else
                sb.Append(vbCr & "TOTAL(S)")
                For l = 1 To nCount - 1 + bAddIDCol
                    sb.Append(sDelimiter)
                Next
                sb.Append(vbCr)
            End If

            For l = 0 To nCount - 1 + bAddIDCol
                If (Extract(aData(l + 1 - bAddIDCol), 4, 0, 0) = "Tø") Then
                    s = aTotals(l + 1 - bAddIDCol, 0)
                    s1 = Trim(Extract(aData(l + 1 - bAddIDCol), 7, 0, 0))
                    If s1 > "" Then s = OConv(s, s1)
                Else
                    s = ""
                End If

                If sDelimiter = "HTML" Then
                    If s = "" Then s = "&nbsp;"
                    If (aJustify(l) = "R") Then
                        sb.Append("<td align=right>" & s & "</td>")
                    Else
                        sb.Append("<td>" & s & "</td>")
                    End If
                Else
                    If l > 0 Then
                        sb.Append(sDelimiter & s)
                    Else
                        sb.Append(s)
                    End If
                End If
            Next
            If sDelimiter = "HTML" Then sb.Append("</tr>")
        End If

        If sDelimiter = "HTML" Then sb.Append("</table>")

        ' The rendered report replaces the caller's sTable.
        sTable = sb.ToString

    End Function

    ''' <summary>
    ''' Passes the column and row indexes straight to the port. Index 0 in either position is used
    ''' above for IDs and column descriptors.
    ''' </summary>
    Public Function SelectResult(ByRef i, ByRef j)
        Return UserPort.SelectResult(i, j)
    End Function

    Public Function SelectUbound(ByRef i)
        Return UserPort.SelectUbound(i)
    End Function

    ''' <summary>
    ''' Advances the shared cursor and fetches column 0 of that row as the ID. Any error raised
    ''' during the fetch jumps to Chao, which returns False, and callers use this to end their
    ''' loops. COUNT receives the row number just tried.
    ''' </summary>
    Public Function ReadNext(ByRef ID, Optional ByRef COUNT = 0) As Boolean
        On Error GoTo Chao
        mnSelectResultIndex += 1
        COUNT = mnSelectResultIndex
        ID = UserPort.SelectResult(0, mnSelectResultIndex)
        Return True
Chao:
        Return False
    End Function

    ''' <summary>
    ''' Passes the query to the port, which fills rst as an ADODB recordset.
    ''' </summary>
    Public Function RsOOpen(ByVal sQuery As String, ByRef rst As ADODB.Recordset) As Boolean
        Return UserPort.RsOOpen(sQuery, rst)
    End Function

    ''' <summary>
    ''' Sets every element of a one- or two-dimensional array to SetValue. A SetValue of Nothing
    ''' drops the caller's array instead.
    ''' </summary>
    Public Sub Mat(ByRef MatArray As Object, ByRef SetValue As Object, Optional ByVal FileVariable As String = "")

        'Nullify all elements of an array created DIM:
        'Create an array of a type similar to a pre-defined array dimensioned by DIM (as
        'a BASIC variable reference or the BASIC command MATREAD).
        '"Mat" can be called with no ItemArray element. In this case the calling code does NOT have
        'an array dimensioned (DIM) and we simply nullify that array.

        Dim i As Integer
        Dim j As Integer
        Dim bMultiDimension As Boolean

        'Next two lines will set bMultiDimension true if second dimension exists
        On Error Resume Next
        ' Asking for the second dimension's bound raises on a one-dimensional array. Under Resume
        ' Next, that error leaves bMultiDimension false.
        j = UBound(MatArray, 2)
        If Err.Number = 0 Then bMultiDimension = True
        On Error GoTo 0
        If IsNothing(SetValue) Then
            MatArray = Nothing
        Else
            If (bMultiDimension) Then
                For i = LBound(MatArray, 1) To UBound(MatArray, 1)
                    For j = LBound(MatArray, 2) To UBound(MatArray, 2)
                        MatArray(i, j) = SetValue
                    Next
                Next
            Else
                For i = LBound(MatArray, 1) To UBound(MatArray, 1)
                    MatArray(i) = SetValue
                Next
            End If
        End If
    End Sub


    ''' <summary>
    ''' Reads the item through the port directly, skipping the module cache, and splits it on
    ''' Chr(254) into ItemArray(1..UBound). Element 0 is never set. A failed read sets the caller's
    ''' array to Nothing.
    ''' </summary>
    Public Function MatRead(ByRef ItemArray As Object, ByVal FileVariable As String, ByVal ItemID As String) As Boolean
        'Read an item and place/distribute its attributes into an Array(x) of same type (string or numeric ...)
        'First create an array (using DIM) with same number of elements as there exist attributes in the item.
        'If ItemID is not found, it nulls the array

        Dim nStartOfPrevAttr As Integer
        Dim nStartOfNextAttr As Integer
        Dim i As Integer
        Dim nElems As Integer
        Dim sItem As String
        Dim nPrevAttr As Integer
        Dim sDelimiter As String = Chr(254)
        ' The array's upper bound decides how many attributes are taken. Any attributes beyond it
        ' are not copied. For example, "aþbþc" into a bound of 2 gives "a" and "b".
        nElems = UBound(ItemArray)
        MatRead = UserPort.RRead(sItem, FileVariable, ItemID)
        If MatRead = False Then
            ItemArray = Nothing
        Else
            nStartOfNextAttr = 0
            For i = 1 To nElems
                nStartOfPrevAttr = nStartOfNextAttr
                ' Scans from just past the previous delimiter. A result of 0 means the rest of the
                ' item is the last attribute.
                nStartOfNextAttr = InStr(nStartOfPrevAttr + 1, sItem, sDelimiter)
                If nStartOfNextAttr = 0 Then
                    'Last attribute must have already been the current element
                    ItemArray(i) = Mid(sItem, nStartOfPrevAttr + 1)
                    'Following replaces null last element with empty string if it purports to be null
                    If ItemArray(i) = "" Then ItemArray(i) = vbNullString
                    Exit For
                Else
                    ItemArray(i) = Mid(sItem, nStartOfPrevAttr + 1, nStartOfNextAttr - nStartOfPrevAttr - 1)
                    If ItemArray(i) = "" Then ItemArray(i) = vbNullString
                End If
            Next
            'If not reached last attribute initialize remainder of array elements to "null".
            If i < nElems Then
                ' Runs only when the item ran out before the array did. For example, "a" into a
                ' bound of 3 exits at i = 1 and clears elements 2 and 3. A full loop leaves i one
                ' past the bound, so nothing is cleared.
                For nPrevAttr = i + 1 To nElems
                    ItemArray(nPrevAttr) = vbNullString
                Next
            End If
        End If
    End Function

    ''' <summary>
    ''' Same splitting as MatRead, but through the port's RReadU, so it also skips the module cache.
    ''' </summary>
    Public Function MatReadU(ByRef ItemArray As Object, ByVal FileVariable As String, ByVal ItemID As String) As Boolean

        'Read an item and place/distribute its attributes into an Array(x) of same type (string or numeric ...)
        'First create an array (using DIM) with same number of elements as there exist attributes in the item.
        'If ItemID not found then null the array

        Dim nStartOfPrevAttr As Integer
        Dim nStartOfNextAttr As Integer
        Dim i As Integer
        Dim nElems As Integer
        Dim sItem As String
        Dim nPrevAttr As Integer
        Dim sDelimiter As String = Chr(254)

        nElems = UBound(ItemArray)
        MatReadU = UserPort.RReadU(sItem, FileVariable, ItemID)
        If MatReadU = False Then
            ItemArray = Nothing
        Else
            nStartOfNextAttr = 0
            For i = 1 To nElems
                nStartOfPrevAttr = nStartOfNextAttr
                nStartOfNextAttr = InStr(nStartOfPrevAttr + 1, sItem, sDelimiter)
                If nStartOfNextAttr = 0 Then
                    'End of the attributes, so put the remainder of string into last element
                    'Last attribute must have already been the current element
                    ItemArray(i) = Mid(sItem, nStartOfPrevAttr + 1)
                    'Following replaces null last element with empty string if it purports to be null
                    If ItemArray(i) = "" Then ItemArray(i) = vbNullString
                    Exit For
                Else
                    ItemArray(i) = Mid(sItem, nStartOfPrevAttr + 1, nStartOfNextAttr - nStartOfPrevAttr - 1)
                    If ItemArray(i) = "" Then ItemArray(i) = vbNullString
                End If
            Next

            'If not reached last attribute initialize remainder of array elements to "null".
            If i < nElems Then
                For nPrevAttr = i + 1 To nElems
                    ItemArray(nPrevAttr) = vbNullString
                Next
            End If
        End If
    End Function

    ''' <summary>
    ''' Joins ItemArray(1..UBound) with Chr(254) and writes the result through the port. For
    ''' example, "x", "" and "z" become "xþþz". Element 0 is not written, and the module cache is
    ''' not refreshed.
    ''' </summary>
    Public Function MatWrite(ByRef ItemArray As Object, ByVal FileVariable As String, ByVal ItemID As String) As Boolean

        'Write an item from the attributes in an Array

        Dim nCurItem As Integer
        Dim sDelimiter As String = Chr(254)
        Dim sItem As String

        ' The check runs before any output is built, so a violation raises error 940 and nothing
        ' is written.
        If MatWriteSafety Then
            'Check to make sure there are no delimiters in other attributes in array
            For nCurItem = 1 To UBound(ItemArray)
                If InStr(ItemArray(nCurItem), sDelimiter) Then
                    Err.Raise(940, , "MatWrite safety violation: attr " & nCurItem & " contains Chr(254).")
                End If
            Next
        End If

        Dim sb As New System.Text.StringBuilder
        ' Element 1 is written without a leading delimiter. Elements 2 and up each get one
        ' delimiter before them.
        sb.Append(ItemArray(1))
        For nCurItem = 2 To UBound(ItemArray)
            sb.Append(sDelimiter)
            sb.Append(ItemArray(nCurItem))
        Next
        sItem = sb.ToString

        MatWrite = UserPort.WWrite(sItem, FileVariable, ItemID)
    End Function

    ''' <summary>
    ''' Same as MatWrite, but writes through the port's WWriteU.
    ''' </summary>
    Public Function MatWriteU(ByRef ItemArray As Object, ByVal FileVariable As String, ByVal ItemID As String) As Boolean

        'Write an item from the attributes in an Array

        Dim nCurItem As Integer
        Dim sDelimiter As String = Chr(254)
        Dim sItem As String

        If MatWriteSafety Then
            'Check to make sure there are no delimiters in other attributes in array
            For nCurItem = 1 To UBound(ItemArray)
                If InStr(ItemArray(nCurItem), sDelimiter) Then
                    Err.Raise(940, , "MatWriteU safety violation: attr " & nCurItem & " contains Chr(254).")
                End If
            Next
        End If

        Dim sb As New System.Text.StringBuilder
        sb.Append(ItemArray(1))
        For nCurItem = 2 To UBound(ItemArray)
            sb.Append(sDelimiter)
            sb.Append(ItemArray(nCurItem))
        Next
        sItem = sb.ToString
        MatWriteU = UserPort.WWriteU(sItem, FileVariable, ItemID)
    End Function

    ''' <summary>
    ''' Rewrites an A-type correlative that names other dictionary fields into a "CUSTOMA" form
    ''' using their attribute numbers. If any name cannot be resolved this way, the dictionary item
    ''' is left exactly as it was.
    ''' </summary>
    Private Sub CORREL_PROCESS(ByRef sDictItem As String, ByRef sFVDict As String)
        Dim i As Integer
        Dim aCorrelativeParts() As String
        Dim sCorrelativeformat As String
        Dim sDict As String
        Dim sVal As String
        sCorrelativeformat = UCase(Extract(sDictItem, 8, 0, 0))
        ' Semicolons are removed first, then "N(" and ")" become separators. For example,
        ' "A;N(QTY)*N(PRICE)" becomes "A;QTY;*;PRICE" before the split.
        If (Left(sCorrelativeformat, 1) = "A") And InStr(sCorrelativeformat, "N(") Then
            sCorrelativeformat = Replace(sCorrelativeformat, ";", "")
            sCorrelativeformat = Replace(sCorrelativeformat, "N(", ";")
            sCorrelativeformat = Replace(sCorrelativeformat, ")", ";")
            If Right(sCorrelativeformat, 1) = ";" Then sCorrelativeformat = Left(sCorrelativeformat, Len(sCorrelativeformat) - 1)
            aCorrelativeParts = Split(sCorrelativeformat, ";")
            For i = 1 To UBound(aCorrelativeParts)
                Select Case aCorrelativeParts(i)
                    Case ":", "+", "-", "/", "*", "^" 'Allowed operands
                    Case Else
                        ' Each part other than an operator is read as a dictionary item. The part
                        ' is replaced only when that item's attribute 2 is numeric and it has no
                        ' conversion or correlative of its own. Anything else aborts the rewrite.
                        If RRead(sDict, sFVDict, aCorrelativeParts(i)) Then
                            sVal = Extract(sDict, 2, 0, 0)
                            If IsNumeric(sVal) And Trim(Extract(sDict, 7, 0, 0)) = "" And Trim(Extract(sDict, 8, 0, 0)) = "" Then
                                aCorrelativeParts(i) = sVal
                            Else
                                Exit Sub
                            End If
                        Else
                            Exit Sub
                        End If
                End Select
            Next
            ' Part 0 still holds the leading "A" and is replaced here. The earlier example would
            ' become "CUSTOMA;3;*;5" if QTY and PRICE were attributes 3 and 5.
            aCorrelativeParts(0) = "CUSTOMA"
            sCorrelativeformat = Join(aCorrelativeParts, ";")
            sDictItem = RReplace(sDictItem, 8, sCorrelativeformat, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Sends "SYSTEM n" through ExecutePS and returns the port's reply. ClearFile uses the same
    ''' command form with DATASTORE.
    ''' </summary>
    Function SSystem(ByVal n As Integer)
        SSystem = ExecutePS("SYSTEM " & n)
    End Function

End Module
