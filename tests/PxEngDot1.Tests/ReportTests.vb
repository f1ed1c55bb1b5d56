Imports System.IO
Imports PxEngDot1
Imports Xunit

''' <summary>Engine commands, select lists and reports, on a file and its dictionary that the test writes.</summary>
Public Class ReportTests

    ''' <summary>
    ''' A fresh Harness with an empty data store is built for each test, along with file cust and
    ''' its dictionary.
    ''' </summary>
    Private ReadOnly h As Harness

    ''' <summary>
    ''' In each dictionary item the second attribute gives the attribute number to show and the
    ''' third gives its heading. PRICE carries MD2, and AMOUNT carries a correlative over QTY and
    ''' RATE.
    ''' </summary>
    Public Sub New()
        h = New Harness(, "")
        h.Put("cust", "c1", "Ann", "2", "150", "N")
        h.Put("cust", "c2", "Bob", "3", "225", "S")
        h.Put("cust_dict", "REGION", "A", "4", "Region")
        h.Put("cust_dict", "NAME", "A", "1", "Name", "", "", "", "", "", "L", "20")
        h.Put("cust_dict", "QTY", "A", "2", "Qty", "", "", "", "", "", "R", "10")
        h.Put("cust_dict", "PRICE", "A", "3", "Price", "", "", "", "MD2", "", "R", "10")
        h.Put("cust_dict", "RATE", "A", "3")
        h.Put("cust_dict", "AMOUNT", "A", "0", "Amount", "", "", "", "", "AN(QTY)*N(RATE)", "R", "10")
    End Sub

    <Fact>
    Public Sub SelectListsReadNextToTheEnd()
        Dim sId As Object = Nothing
        ' SELECT leaves an active list. SSystem(11) returns its count as a string, and ReadNext
        ' hands out the ids in order and then False.
        ExecutePS("SELECT cust")
        Assert.Equal("2", CStr(SSystem(11)))
        Assert.Equal(2, SelectUbound(0))
        Assert.True(ReadNext(sId))
        Assert.Equal("c1", CStr(sId))
        Assert.True(ReadNext(sId))
        Assert.Equal("c2", CStr(sId))
        Assert.False(ReadNext(sId))
        ' A SELECT on a missing file returns "ERROR" and leaves no list to read.
        Assert.Equal("ERROR", ExecutePS("SELECT nofile"))
        Assert.False(ReadNext(sId))
        Assert.False(ReadNext(sId))
    End Sub

    ''' <summary>
    ''' The HTML report gives ItemID a 15% column and Name the 20% width from its dictionary item.
    ''' Right-justified columns get align=right, and PRICE shows through MD2, so 150 becomes 1.50.
    ''' TOTAL adds a Total(s) row with &amp;nbsp; in the columns that are not totalled.
    ''' </summary>
    <Fact>
    Public Sub ExecuteQueryBuildsTheHtmlReport()
        Dim sTable As Object = Nothing, sAlert As Object = Nothing
        ExecuteQuery("LIST cust NAME QTY PRICE TOTAL AMOUNT", sTable, sAlert)
        Dim sReport As String = sTable
        Assert.Equal("", CStr(sAlert))
        Assert.Contains("<td width=15%>ItemID</td>", sReport)
        Assert.Contains("width:20%"">Name</td>", sReport)
        Assert.Contains("<td>c1</td><td>Ann</td><td align=right>2</td><td align=right>1.50</td><td align=right>6</td></tr>", sReport)
        Assert.Contains("<td>c2</td><td>Bob</td><td align=right>3</td><td align=right>2.25</td><td align=right>6</td></tr>", sReport)
        Assert.Contains(">Total(s)</td></tr>", sReport)
        Assert.EndsWith("<td align=right>&nbsp;</td><td align=right>12</td></tr></table>", sReport)
    End Sub

    <Fact>
    Public Sub ExecuteQueryDelimitsBreaksAndSuppressesTheId()
        Dim sTable As Object = Nothing, sAlert As Object = Nothing
        ' With a delimiter, rows are plain text joined by carriage returns, and header cells join
        ' heading, justification and width with value marks. ID-SUPP drops the id column. BREAK-ON
        ' REGION adds a SubTotal(s) row after each region and a TOTAL(S) row whose sum follows on
        ' its own line.
        ExecuteQuery("LIST  cust BREAK-ON REGION TOTAL QTY ID-SUPP", sTable, sAlert, "|")
        Assert.Equal("Regionýý10|QtyýRý10" & vbCr & "N|2" & vbCr & "SubTotal(s)|2" & vbCr & "S|3" & vbCr & "SubTotal(s)|3" & vbCr & "TOTAL(S)|" & vbCr & "|5", CStr(sTable))
        ' c3 holds two quantities, so it gives a row for 4 and a continuation row for 5. Region W
        ' then sums 4 + 5 + 1 = 10, and the grand total is 2 + 3 + 10 = 15.
        h.Put("cust", "c3", "Cy", "4ý5", "100", "W")
        h.Put("cust", "c4", "Di", "1", "100", "W")
        ExecuteQuery("LIST cust BREAK-ON REGION TOTAL QTY ID-SUPP", sTable, sAlert, "|")
        Assert.EndsWith("S|3" & vbCr & "SubTotal(s)|3" & vbCr & "W|4" & vbCr & "|5" & vbCr & "W|1" & vbCr & "SubTotal(s)|10" & vbCr & "TOTAL(S)|" & vbCr & "|15", CStr(sTable))
        ' Under MV1 the id column comes back, and the break column stays empty on total rows.
        gsDataStore = "MV1"
        ExecuteQuery("LIST cust BREAK-ON REGION TOTAL QTY", sTable, sAlert, "|")
        Assert.EndsWith("c2|S|3" & vbCr & "SubTotal(s)||3" & vbCr & "c3|W|4" & vbCr & "||5" & vbCr & "c4|W|1" & vbCr & "SubTotal(s)||10" & vbCr & "TOTAL(S)||" & vbCr & "||15", CStr(sTable))
    End Sub

    <Fact>
    Public Sub ExecuteQueryListsADictionary()
        Dim sTable As Object = Nothing, sAlert As Object = Nothing
        ' Listing a dictionary gives its item ids sorted, though they were put in another order.
        ExecuteQuery("LIST dict cust", sTable, sAlert, ",")
        Assert.Equal("", CStr(sAlert))
        Assert.Equal("ItemIDýLý15" & vbCr & "AMOUNT" & vbCr & "NAME" & vbCr & "PRICE" & vbCr & "QTY" & vbCr & "RATE" & vbCr & "REGION", CStr(sTable))
    End Sub

    <Fact>
    Public Sub ExecuteQueryAlertsStopTheReport()
        Dim sTable As Object = Nothing, sAlert As Object = Nothing
        ' A display limit of 1 stops the report after the first item and says so in the alert.
        ExecuteQuery("LIST cust NAME", sTable, sAlert, "HTML", 1)
        Assert.Equal("Report cut short as it is over its reasonable display limit of 1 items.", CStr(sAlert))
        Assert.DoesNotContain("Bob", CStr(sTable))
        h.Put("CUST", "c1", "Ann")
        h.Put("CUST", "c9", "Zed")
        ' The ids come from CUST, but the item read names 'cust', where c9 is missing. The alert
        ' reports it, and c1 still shows.
        ExecuteQuery("LIST CUST NAME", sTable, sAlert)
        Assert.Equal("ERROR [914] Item 'c9' not found in table/file 'cust'", CStr(sAlert))
        Assert.Contains("<td>Ann</td>", CStr(sTable))
        sTable = "kept"
        ' When the file cannot be opened, sTable is set to the file name.
        ExecuteQuery("LIST nofile NAME", sTable, sAlert)
        Assert.StartsWith("Can not open file/table 'nofile', System message(if any) = 'File 'nofile' does not exist'", CStr(sAlert))
        Assert.Equal("nofile", CStr(sTable))
    End Sub

    <Fact>
    Public Sub ExecuteQueryMVTakesTheEnginesColumns()
        Dim sTable As Object = Nothing, sAlert As Object = Nothing
        gsDataStore = "MV1"
        ' Under MV1 the columns keep the order given, and the total sums QTY as 2 + 3 = 5.
        ExecuteQuery("LIST cust NAME PRICE TOTAL QTY", sTable, sAlert)
        Dim sReport As String = sTable
        Assert.Equal("", CStr(sAlert))
        Assert.Contains("<td width=15%>ItemID</td>", sReport)
        Assert.Contains("<td valign=top style=""width:20%"">Name</td><td valign=top style=""width:10%"">Price</td>", sReport)
        Assert.Contains("<td>c1</td><td>Ann</td><td align=right>1.50</td><td align=right>2</td></tr>", sReport)
        Assert.Contains("<td>c2</td><td>Bob</td><td align=right>2.25</td><td align=right>3</td></tr>", sReport)
        Assert.EndsWith("<td align=right>5</td></tr></table>", sReport)
        sTable = "kept"
        ' ExecuteQueryMV returns "ERROR" for a missing file and leaves sTable untouched.
        Assert.Equal("ERROR", CStr(ExecuteQueryMV("LIST nofile", sTable, sAlert)))
        Assert.Equal("kept", CStr(sTable))
    End Sub

    <Fact>
    Public Sub CommandsClearWhoAndRecordsets()
        Dim rst As ADODB.Recordset = Nothing
        ' WhoPickFormat gives a number, the upper-cased data folder name and one more word.
        Assert.Matches("^\d+ " & UCase(Path.GetFileName(h.Folder)) & " \S+$", CStr(WhoPickFormat()))
        Assert.True(ClearFile("cust"))
        Assert.Empty(Directory.GetFiles(Path.Combine(h.Folder, "cust")))
        ' DICT cust clears the cust_dict folder.
        Assert.True(ClearFile("DICT cust"))
        Assert.Empty(Directory.GetFiles(Path.Combine(h.Folder, "cust_dict")))
        h.Put("cust", "c1", "Ann")
        ' With the port's DataStore set to SQL1, ClearFile still empties the folder.
        h.Port.DataStore = "SQL1"
        Assert.True(ClearFile("cust"))
        Assert.Empty(Directory.GetFiles(Path.Combine(h.Folder, "cust")))
        Assert.False(ClearFile("nofile"))
        ' RsOOpen returns a Recordset for a query on an existing file and False for a missing one.
        Assert.True(RsOOpen("SELECT * FROM cust", rst))
        Assert.NotNull(rst)
        Assert.False(RsOOpen("SELECT * FROM nofile", rst))
    End Sub

End Class
