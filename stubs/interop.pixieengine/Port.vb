' Stand-in for the engine's port (interop.pixieengine.PortClass), which the engine's TCL hands the
' library and which can't be had here. It gives a terminal on a TextReader and a TextWriter (the
' console by default; echo and input time-outs are the real terminal's, so they are not done
' here), an item store in a data folder (a sub-folder per file, the dictionary of file X in X_dict,
' a text file per item, an attribute per line), item locks between ports, the engine commands that
' the library sends, and the active select list.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace interop.pixieengine

    Public Interface Port
        Function IInput(ByRef s As Object, Optional nLen As Object = Nothing, Optional bEcho As Object = Nothing, Optional timeFor As Object = Nothing) As Boolean
        Sub CRT(s As Object, Optional bNewLine As Boolean = True)
        Sub PPrint(s As Object, Optional bNewLine As Boolean = True)
        Function TTag(x As Integer, Optional y As Integer = -1) As String
        Function ErrorDetail() As String
        Function OOPen(sName As Object, ByRef fv As Object) As Boolean
        Function CClose(fv As Object) As Boolean
        Function RRead(ByRef item As Object, fv As Object, id As Object) As Boolean
        Function RReadTR(ByRef item As Object, fv As Object, id As Object) As Boolean
        Function RReadU(ByRef item As Object, fv As Object, id As Object) As Boolean
        Function RReadV(ByRef value As Object, fv As Object, id As Object, n As Object) As Boolean
        Function RReadVU(ByRef value As Object, fv As Object, id As Object, n As Object) As Boolean
        Function WWrite(item As Object, fv As Object, id As Object) As Boolean
        Function WWriteU(item As Object, fv As Object, id As Object) As Boolean
        Function WWriteV(value As Object, fv As Object, id As Object, n As Object) As Boolean
        Function WWriteVU(value As Object, fv As Object, id As Object, n As Object) As Boolean
        Sub RRelease(fv As Object, id As Object)
        Function Delete(fv As Object, id As Object) As Boolean
        Function ExecutePS(sCmd As Object) As String
        Function SelectResult(nCol As Object, nRow As Object) As String
        Function SelectUbound(nCol As Object) As Integer
        Function RsOOpen(sQuery As Object, ByRef rst As ADODB.Recordset) As Boolean
    End Interface

    Public Class PortClass
        Implements Port

        Private Const AM As String = "þ"
        Private Shared mnLastPort As Integer
        Private Shared ReadOnly moLocks As New Dictionary(Of String, Integer) 'Item path -> number of the port holding it
        Private ReadOnly mnPort As Integer
        Private ReadOnly msFolder As String
        Private ReadOnly moIn As TextReader
        Private ReadOnly moOut As TextWriter
        Private ReadOnly moFns As New FunctionsClass
        Private ReadOnly moOpen As New Dictionary(Of String, String) 'File variable -> folder
        Private msErrorDetail As String = ""
        Private msList As New List(Of String) 'IDs of the active select list
        Private msListFolder As String
        Private msFields() As String = {} 'Output fields of the active select list

        ''' <summary>What "SYSTEM DATASTORE" answers.</summary>
        Public Property DataStore As String = "MV1"

        Public Sub New(dataFolder As String, Optional input As TextReader = Nothing, Optional output As TextWriter = Nothing)
            msFolder = Path.GetFullPath(dataFolder)
            moIn = If(input, Console.In)
            moOut = If(output, Console.Out)
            mnPort = Threading.Interlocked.Increment(mnLastPort)
        End Sub

        ' ****** Terminal ******

        ''' <summary>nLen > 0 keeps that many characters, -2 one; at the end of the input s is the disconnect word.</summary>
        Public Function IInput(ByRef s As Object, Optional nLen As Object = Nothing, Optional bEcho As Object = Nothing, Optional timeFor As Object = Nothing) As Boolean Implements Port.IInput
            Dim sLine As String = moIn.ReadLine()
            Dim nKeep As Integer = Val(nLen & "")
            msErrorDetail = ""
            If sLine Is Nothing Then
                s = "<&PORT_DISCONNECT>"
                Return False
            End If
            If nKeep = -2 Then nKeep = 1
            If nKeep > 0 Then sLine = Left(sLine, nKeep)
            s = sLine
            Return True
        End Function

        Public Sub CRT(s As Object, Optional bNewLine As Boolean = True) Implements Port.CRT
            msErrorDetail = ""
            If bNewLine Then moOut.WriteLine(s) Else moOut.Write(s)
            moOut.Flush()
        End Sub

        ''' <summary>There is no printer here: printed lines go to the terminal.</summary>
        Public Sub PPrint(s As Object, Optional bNewLine As Boolean = True) Implements Port.PPrint
            CRT(s, bNewLine)
        End Sub

        ''' <summary>ANSI codes: -1 clears the screen, x and y (from 0) place the cursor, -37 and -39 start a highlight, -40 ends it.</summary>
        Public Function TTag(x As Integer, Optional y As Integer = -1) As String Implements Port.TTag
            Dim sCsi As String = ChrW(27) & "["
            msErrorDetail = ""
            Select Case x
                Case -1 : Return sCsi & "2J" & sCsi & "H"
                Case -37, -39 : Return sCsi & "7m"
                Case -40 : Return sCsi & "0m"
            End Select
            If x >= 0 AndAlso y >= 0 Then Return sCsi & (y + 1) & ";" & (x + 1) & "H"
            If x >= 0 AndAlso y = -1 Then Return sCsi & (x + 1) & "G"
            Return ""
        End Function

        Public Function ErrorDetail() As String Implements Port.ErrorDetail
            Return msErrorDetail
        End Function

        ' ****** Files and items ******

        ''' <summary>fv becomes "port number.name"; later calls may come with its spaces removed.</summary>
        Public Function OOPen(sName As Object, ByRef fv As Object) As Boolean Implements Port.OOPen
            Dim sFolder As String = FolderPath(sName)
            msErrorDetail = ""
            If Not Directory.Exists(sFolder) Then Return Fail("File '" & sName & "' does not exist")
            fv = mnPort & "." & sName
            moOpen(CStr(fv).Replace(" ", "")) = sFolder
            Return True
        End Function

        Public Function CClose(fv As Object) As Boolean Implements Port.CClose
            msErrorDetail = ""
            If moOpen.Remove(CStr(fv & "").Replace(" ", "")) Then Return True
            Return Fail("File variable '" & fv & "' is not open")
        End Function

        Public Function RRead(ByRef item As Object, fv As Object, id As Object) As Boolean Implements Port.RRead
            Return ReadItem(item, fv, id, False, False)
        End Function

        ''' <summary>Reads an item exactly: the stored text, not translated.</summary>
        Public Function RReadTR(ByRef item As Object, fv As Object, id As Object) As Boolean Implements Port.RReadTR
            Return ReadItem(item, fv, id, False, True)
        End Function

        Public Function RReadU(ByRef item As Object, fv As Object, id As Object) As Boolean Implements Port.RReadU
            Return ReadItem(item, fv, id, True, False)
        End Function

        Public Function RReadV(ByRef value As Object, fv As Object, id As Object, n As Object) As Boolean Implements Port.RReadV
            RReadV = ReadItem(value, fv, id, False, False)
            value = moFns.Extract(value, n)
        End Function

        Public Function RReadVU(ByRef value As Object, fv As Object, id As Object, n As Object) As Boolean Implements Port.RReadVU
            RReadVU = ReadItem(value, fv, id, True, False)
            value = moFns.Extract(value, n)
        End Function

        Public Function WWrite(item As Object, fv As Object, id As Object) As Boolean Implements Port.WWrite
            Return WriteItem(item, fv, id, False)
        End Function

        Public Function WWriteU(item As Object, fv As Object, id As Object) As Boolean Implements Port.WWriteU
            Return WriteItem(item, fv, id, True)
        End Function

        Public Function WWriteV(value As Object, fv As Object, id As Object, n As Object) As Boolean Implements Port.WWriteV
            Return WriteValue(value, fv, id, n, False)
        End Function

        Public Function WWriteVU(value As Object, fv As Object, id As Object, n As Object) As Boolean Implements Port.WWriteVU
            Return WriteValue(value, fv, id, n, True)
        End Function

        ''' <summary>Lets one item go, or every item of this port when both are "".</summary>
        Public Sub RRelease(fv As Object, id As Object) Implements Port.RRelease
            Dim sPath As String = Nothing
            msErrorDetail = ""
            If fv & "" = "" AndAlso id & "" = "" Then
                SyncLock moLocks
                    For Each sHeld As String In moLocks.Where(Function(x) x.Value = mnPort).Select(Function(x) x.Key).ToList
                        moLocks.Remove(sHeld)
                    Next
                End SyncLock
            ElseIf ItemPath(fv, id, False, sPath) Then
                Unlock(sPath)
            End If
        End Sub

        Public Function Delete(fv As Object, id As Object) As Boolean Implements Port.Delete
            Dim sPath As String = Nothing
            If Not ItemPath(fv, id, False, sPath) Then Return False
            If Not File.Exists(sPath) Then Return Fail("Item '" & id & "' is not on file")
            File.Delete(sPath)
            Unlock(sPath)
            Return True
        End Function

        Public Function RsOOpen(sQuery As Object, ByRef rst As ADODB.Recordset) As Boolean Implements Port.RsOOpen
            Dim oFrom As Match = Regex.Match(sQuery & "", "\bFROM\s+(\S+)", RegexOptions.IgnoreCase)
            msErrorDetail = ""
            If Not oFrom.Success OrElse Not Directory.Exists(FolderPath(oFrom.Groups(1).Value)) Then Return Fail("No table in '" & sQuery & "'")
            rst = New ADODB.Recordset
            Return True
        End Function

        ' ****** Commands and the select list ******

        ''' <summary>
        ''' WHO, SYSTEM DATASTORE, SYSTEM 11, DELETE name * and DELETE FROM name, and the select and
        ''' report verbs, where "DICT name" stands for the file's dictionary; "ERROR" with ErrorDetail
        ''' for anything else.
        ''' </summary>
        Public Function ExecutePS(sCmd As Object) As String Implements Port.ExecutePS
            Dim aWords() As String = CStr(sCmd & "").Split(" "c, StringSplitOptions.RemoveEmptyEntries)
            If aWords.Length > 2 AndAlso UCase(aWords(1)) = "DICT" Then aWords = {aWords(0), "DICT " & aWords(2)}.Concat(aWords.Skip(3)).ToArray
            Dim sName As String = If(aWords.Length > 1, aWords(1), "")
            msErrorDetail = ""
            Select Case If(aWords.Length > 0, UCase(aWords(0)), "")
                Case "WHO"
                    Return UCase(Path.GetFileName(msFolder)) & "*" & mnPort & " " & Environment.UserName
                Case "SYSTEM"
                    If UCase(sName) = "DATASTORE" Then Return DataStore
                    If sName = "11" Then Return CStr(msList.Count)
                Case "DELETE"
                    If UCase(sName) = "FROM" AndAlso aWords.Length > 2 Then sName = aWords(2)
                    Dim sFolder As String = FolderPath(sName)
                    If Directory.Exists(sFolder) Then
                        Dim aFiles() As String = Directory.GetFiles(sFolder)
                        For Each sFile As String In aFiles
                            File.Delete(sFile)
                        Next
                        Return CStr(aFiles.Length)
                    End If
                Case "SELECT", "SSELECT", "QSELECT", "PSELECT", "LIST", "SORT"
                    Return SelectList(aWords)
            End Select
            Fail("Command '" & sCmd & "' failed or is not known here")
            Return "ERROR"
        End Function

        ''' <summary>
        ''' The file's sorted item IDs become the active select list. The answer: 1 the number of
        ''' output fields, 2 the number of items, 3 the fields, 4 empty, 5 ID-SUPP, 6 the sentence's
        ''' words, the one after BREAK-ON followed by Chr(252); marks between values Chr(253).
        ''' </summary>
        Private Function SelectList(aWords() As String) As String
            Dim oFields As New List(Of String)
            Dim bIdSupp As Boolean
            msList.Clear()
            msFields = {}
            msListFolder = FolderPath(If(aWords.Length > 1, aWords(1), ""))
            If aWords.Length < 2 OrElse Not Directory.Exists(msListFolder) Then
                Fail("No file in '" & Join(aWords) & "'")
                Return "ERROR"
            End If
            msList = Directory.GetFiles(msListFolder).Select(Function(x) Path.GetFileName(x)).OrderBy(Function(x) x, StringComparer.Ordinal).ToList
            For i As Integer = 2 To aWords.Length - 1
                Select Case UCase(aWords(i))
                    Case "TOTAL"
                    Case "BREAK-ON"
                        If i < aWords.Length - 1 Then aWords(i + 1) &= "ü"
                    Case "ID-SUPP"
                        bIdSupp = True
                    Case Else
                        oFields.Add(aWords(i).TrimEnd("ü"c))
                End Select
            Next
            msFields = oFields.ToArray
            Return Join({CStr(msFields.Length), CStr(msList.Count), Join(msFields, "ý"), "", If(bIdSupp, "ID-SUPP", ""), Join(aWords, "ý")}, AM)
        End Function

        ''' <summary>
        ''' (0, r) the ID of row r; (c, 0) the header of field c: heading, Chr(250), justification and
        ''' width, Chr(250), conversion; (c, r) the field's value, converted. Out of range raises.
        ''' </summary>
        Public Function SelectResult(nCol As Object, nRow As Object) As String Implements Port.SelectResult
            Dim c As Integer = nCol, r As Integer = nRow
            If c < 0 OrElse c > msFields.Length OrElse r < 0 OrElse r > msList.Count OrElse c + r = 0 Then
                Throw New ArgumentOutOfRangeException("nRow", "No row " & r & ", column " & c & " in the select list")
            End If
            If c = 0 Then Return msList(r - 1)
            Dim sDict As String = ItemText(Path.Combine(msListFolder & "_dict", msFields(c - 1)))
            If r = 0 Then
                Dim sHeading As String = moFns.Extract(sDict, 3)
                Return If(sHeading = "", msFields(c - 1), sHeading) & ChrW(250) & moFns.Extract(sDict, 9) & moFns.Extract(sDict, 10) & ChrW(250) & moFns.Extract(sDict, 7)
            End If
            If sDict = "" Then Return ""
            Dim nAttr As Integer = Val(moFns.Extract(sDict, 2))
            Dim sValue As String = If(nAttr = 0, msList(r - 1), moFns.Extract(ItemText(Path.Combine(msListFolder, msList(r - 1))), nAttr))
            Return moFns.OConv(sValue, moFns.Extract(sDict, 7))
        End Function

        Public Function SelectUbound(nCol As Object) As Integer Implements Port.SelectUbound
            Return msList.Count
        End Function

        ' ****** The store ******

        Private Function Fail(sDetail As String) As Boolean
            msErrorDetail = sDetail
            Return False
        End Function

        Private Function FolderPath(sName As Object) As String
            Dim sFile As String = Trim(sName & "")
            If UCase(Left(sFile, 5)) = "DICT " Then sFile = Trim(Mid(sFile, 6)) & "_dict"
            Return Path.Combine(msFolder, sFile)
        End Function

        ''' <summary>The path of an open file's item; with bLock it holds the item for this port.</summary>
        Private Function ItemPath(fv As Object, id As Object, bLock As Boolean, ByRef sPath As String) As Boolean
            Dim sFolder As String = Nothing
            Dim nHolder As Integer
            msErrorDetail = ""
            If Not moOpen.TryGetValue(CStr(fv & "").Replace(" ", ""), sFolder) Then Return Fail("File variable '" & fv & "' is not open")
            sPath = Path.Combine(sFolder, id & "")
            If bLock Then
                SyncLock moLocks
                    If moLocks.TryGetValue(sPath, nHolder) AndAlso nHolder <> mnPort Then Return Fail("Item '" & id & "' is locked by port " & nHolder)
                    moLocks(sPath) = mnPort
                End SyncLock
            End If
            Return True
        End Function

        Private Sub Unlock(sPath As String)
            SyncLock moLocks
                Dim nHolder As Integer
                If moLocks.TryGetValue(sPath, nHolder) AndAlso nHolder = mnPort Then moLocks.Remove(sPath)
            End SyncLock
        End Sub

        Private Function ReadItem(ByRef item As Object, fv As Object, id As Object, bLock As Boolean, bExact As Boolean) As Boolean
            Dim sPath As String = Nothing
            item = ""
            If Not ItemPath(fv, id, bLock, sPath) Then Return False
            If Not File.Exists(sPath) Then Return Fail("Item '" & id & "' is not on file")
            item = If(bExact, File.ReadAllText(sPath), ItemText(sPath))
            Return True
        End Function

        ''' <summary>The item's lines joined with attribute marks; "" when there is no such item.</summary>
        Private Shared Function ItemText(sPath As String) As String
            If Not File.Exists(sPath) Then Return ""
            Dim sText As String = File.ReadAllText(sPath).Replace(vbCrLf, vbLf)
            If sText.EndsWith(vbLf) Then sText = sText.Substring(0, sText.Length - 1)
            Return sText.Replace(vbLf, AM)
        End Function

        ''' <summary>Each attribute on its own line; a write without U lets the item go.</summary>
        Private Function WriteItem(item As Object, fv As Object, id As Object, bLock As Boolean) As Boolean
            Dim sPath As String = Nothing
            If Not ItemPath(fv, id, bLock, sPath) Then Return False
            File.WriteAllText(sPath, CStr(item & "").Replace(AM, vbLf) & vbLf)
            If Not bLock Then Unlock(sPath)
            Return True
        End Function

        Private Function WriteValue(value As Object, fv As Object, id As Object, n As Object, bLock As Boolean) As Boolean
            Dim sPath As String = Nothing
            If Not ItemPath(fv, id, bLock, sPath) Then Return False
            Return WriteItem(moFns.RReplace(ItemText(sPath), n, value), fv, id, bLock)
        End Function

    End Class

End Namespace
