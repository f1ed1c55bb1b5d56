Imports System.IO
Imports PxEngDot1
Imports Xunit

''' <summary>Files, items with the cache, locks and arrays, through BP.CallBack's port.</summary>
Public Class FileTests

    ''' <summary>
    ''' With the data store empty, OOPen maps "DICT CUST.MAST" to the folder name cust_mast_dict and
    ''' writes it back into sName, and the file variable ends in ".cust_mast_dict". Under MV1 the
    ''' name stays as given, yet RRead of QTY still finds the item put in CUST_dict.
    ''' </summary>
    <Fact>
    Public Sub OOPenMapsNamesOutsideMVStores()
        ' The empty second argument sets gsDataStore to "" in place of the default MV1, so the
        ' first OOPen takes the mapping path.
        Dim h As New Harness(, "")
        h.Put("cust_mast_dict", "NAME", "A")
        h.Put("CUST_dict", "QTY", "A", "2")
        ' sName is an Object variable because OOPen hands the mapped name back through it.
        Dim sName As Object = "DICT CUST.MAST", fv As Object = Nothing, sItem As Object = Nothing
        Assert.True(OOPen(sName, fv))
        Assert.Equal("cust_mast_dict", CStr(sName))
        Assert.EndsWith(".cust_mast_dict", CStr(fv))
        gsDataStore = "MV1"
        sName = "DICT CUST"
        Assert.True(OOPen(sName, fv))
        Assert.Equal("DICT CUST", CStr(sName))
        Assert.DoesNotContain(" ", CStr(fv))
        Assert.True(RRead(sItem, fv, "QTY"))
        ' The two lines on disk come back as one item, joined by the attribute mark.
        Assert.Equal("Aþ2", CStr(sItem))
        Assert.True(CClose(fv))
        ' Once CClose has run, the same file variable no longer reads.
        Assert.False(RRead(sItem, fv, "QTY"))
        Assert.False(OOPen("NOFILE", fv))
    End Sub

    ''' <summary>
    ''' Items of w3html are served from a cache once read, while those of other come from disk on
    ''' every read. Writes and deletes reach both the file and the cached copy.
    ''' </summary>
    <Fact>
    Public Sub CachedItemsComeFromTheCacheUntilWrittenOrDeleted()
        Dim h As New Harness
        h.Put("w3html", "page", "one", "two")
        h.Put("w3html", "menu", "m1")
        h.Put("other", "x", "first")
        Dim fv As Object = Nothing, fvOther As Object = Nothing, sItem As Object = Nothing, sValue As Object = Nothing
        OOPen("w3html", fv)
        OOPen("other", fvOther)
        Assert.True(RRead(sItem, fv, "page"))
        Assert.True(RRead(sItem, fv, "menu"))
        ' Changing the files behind the cache must not show in the next reads, RReadV included.
        File.WriteAllText(Path.Combine(h.Folder, "w3html", "page"), "changed")
        File.WriteAllText(Path.Combine(h.Folder, "w3html", "menu"), "changed")
        Assert.True(RRead(sItem, fv, "page"))
        Assert.Equal("oneþtwo", CStr(sItem))
        Assert.True(RRead(sItem, fv, "menu"))
        Assert.Equal("m1", CStr(sItem))
        Assert.True(RReadV(sValue, fv, "page", 2))
        Assert.Equal("two", CStr(sValue))

        Assert.True(WWrite("newþitem", fv, "page"))
        RRead(sItem, fv, "page")
        Assert.Equal("newþitem", CStr(sItem))
        ' WWriteV replaces attribute 2 only, so the first attribute written by WWrite stays.
        Assert.True(WWriteV("2nd", fv, "page", 2))
        RRead(sItem, fv, "page")
        Assert.Equal("newþ2nd", CStr(sItem))
        ' On disk each attribute is one line ended by a line feed.
        Assert.Equal("new" & vbLf & "2nd" & vbLf, File.ReadAllText(Path.Combine(h.Folder, "w3html", "page")))
        Assert.True(Delete(fv, "page"))
        ' Both reads fail because the delete removed the cached copy as well as the file.
        Assert.False(RRead(sItem, fv, "page"))
        Assert.False(RRead(sItem, fv, "page"))
        RRead(sItem, fv, "menu")
        Assert.Equal("m1", CStr(sItem))

        RRead(sItem, fvOther, "x")
        File.WriteAllText(Path.Combine(h.Folder, "other", "x"), "second")
        ' other is read from disk again, so the change shows at once.
        RRead(sItem, fvOther, "x")
        Assert.Equal("second", CStr(sItem))

        ' With no port, RRead of an empty id fails and clears the stale value in sItem.
        UserPort = Nothing
        sItem = "stale"
        Assert.False(RRead(sItem, fv, ""))
        Assert.Equal("", CStr(sItem))
    End Sub

    ''' <summary>
    ''' An item read or written with the U calls stays locked to that port. A second port on the
    ''' same folder fails on both RReadU and WWriteU, with ErrorDetail saying locked, until RELEASE
    ''' frees the item.
    ''' </summary>
    <Fact>
    Public Sub UpdateCallsHoldItemsUntilReleased()
        Dim h As New Harness
        h.Put("cust", "c1", "Ann", "Lee")
        ' A second PortClass over the same folder plays another user, and UserPort chooses which
        ' port each call goes through.
        Dim other As New interop.pixieengine.PortClass(h.Folder)
        Dim fv As Object = Nothing, fvOther As Object = Nothing, sItem As Object = Nothing
        OOPen("cust", fv)
        Assert.True(RReadVU(sItem, fv, "c1", 2))
        Assert.Equal("Lee", CStr(sItem))
        Assert.True(WWriteVU("Bo", fv, "c1", 2))
        ' RReadTR gives the item as it lies on disk, each attribute ended by a line feed, which
        ' shows that WWriteVU wrote through.
        Assert.True(RReadTR(sItem, fv, "c1"))
        Assert.Equal("Ann" & vbLf & "Bo" & vbLf, CStr(sItem))
        UserPort = other
        OOPen("cust", fvOther)
        Assert.False(RReadU(sItem, fvOther, "c1"))
        Assert.Contains("locked", CStr(ErrorDetail()))
        Assert.False(WWriteU("x", fvOther, "c1"))
        UserPort = h.Port
        RELEASE(fv, "c1")
        Assert.True(RReadU(sItem, fv, "c1"))
        Assert.True(WWriteU("Cy", fv, "c1"))
        ' RELEASE with no arguments frees what this port still holds, so the other port can lock
        ' c1 next.
        RELEASE()
        UserPort = other
        Assert.True(RReadU(sItem, fvOther, "c1"))
        Assert.Equal("Cy", CStr(sItem))
        ' A plain WWrite by the holder ends its lock, since the first port locks c1 again right
        ' after.
        Assert.True(WWrite("Di", fvOther, "c1"))
        UserPort = h.Port
        Assert.True(RReadU(sItem, fv, "c1"))
        Assert.False(Delete(fv, "none"))
    End Sub

    ''' <summary>
    ''' MatWrite writes elements from 1 upward as attributes and leaves element 0 out. MatRead fills
    ''' from 1 upward, keeps element 0, turns empty attributes into Nothing and sets slots past the
    ''' item's end to Nothing.
    ''' </summary>
    <Fact>
    Public Sub ArraysRoundTripThroughItems()
        Dim h As New Harness
        Directory.CreateDirectory(Path.Combine(h.Folder, "cust"))
        Dim fv As Object = Nothing
        OOPen("cust", fv)
        Dim aOut() As Object = {"zero", "x", "", "z"}
        Assert.True(MatWrite(aOut, fv, "m"))
        Dim aIn(4) As Object
        aIn(0) = "keep"
        Assert.True(MatRead(aIn, fv, "m"))
        Assert.Equal(New Object() {"keep", "x", Nothing, "z", Nothing}, aIn)
        Assert.True(MatWriteU(aOut, fv, "m2"))
        Dim aU(2) As Object
        Assert.True(MatReadU(aU, fv, "m2"))
        Assert.Equal("x", CStr(aU(1)))
        ' A missing item makes MatRead return False and set the whole array to Nothing.
        Assert.False(MatRead(aIn, fv, "missing"))
        Assert.Null(aIn)

        Dim aGrid(1, 1) As Object
        ' Mat sets elements of a two-dimensional array too. Given Nothing, it sets the array
        ' itself to Nothing.
        Mat(aGrid, "v")
        Assert.Equal("v", CStr(aGrid(1, 1)))
        Mat(aGrid, Nothing)
        Assert.Null(aGrid)

        ' With MatWriteSafety on, an element holding an attribute mark raises error 940 before any
        ' file is written. The flag is shared state, so Finally turns it off for later tests.
        MatWriteSafety = True
        Try
            MatWrite(New Object() {"", "aþb"}, fv, "bad")
            Assert.Fail("no error")
        Catch ex As Exception
            Assert.Equal(940, Err.Number)
        Finally
            MatWriteSafety = False
        End Try
        Assert.False(File.Exists(Path.Combine(h.Folder, "cust", "bad")))
    End Sub

    ''' <summary>
    ''' A failed OOPen is traced only while gbDebugLog is on. The listener is flushed before its
    ''' text is read, and Finally removes it so it does not stay attached.
    ''' </summary>
    <Fact>
    Public Sub DebuglogTracesOnlyWhenTurnedOn()
        Dim h As New Harness
        Dim oLog As New StringWriter, oListener As New TextWriterTraceListener(oLog)
        Dim fv As Object = Nothing
        Trace.Listeners.Add(oListener)
        Try
            gbDebugLog = True
            OOPen("NOFILE", fv)
            gbDebugLog = False
            OOPen("NOTHER", fv)
            oListener.Flush()
        Finally
            Trace.Listeners.Remove(oListener)
        End Try
        Assert.Contains("OOpen ERROR! 'NOFILE'", oLog.ToString)
        Assert.DoesNotContain("NOTHER", oLog.ToString)
    End Sub

End Class
