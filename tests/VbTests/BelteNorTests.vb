''' <summary>
''' Runs the belteNor executable end to end against a fresh company database and a web stub. It then
''' checks both the JSON bodies the stub recorded and the result columns written back to the
''' purchase rows. Job seeds two lines of one supplier invoice, starts the stub with a state file,
''' and passes the action, server, database, invoice and base URL as one "æ"-joined argument. Each
''' test calls Job once and reads the recorded requests in recorded order.
''' </summary>
Public Class BelteNorTests
    ''' <summary>
    ''' Makes a company whose supplier invoice SI-1001 has two lines (items ITM1 x2, ITM2 x3), starts a
    ''' stand-in (the VSDC unless told) and runs belteNor.exe for the given action and invoice.
    ''' </summary>
    Private Shared Function Job(action As String, Optional spplrTpin As String = "2000000001", Optional invoice As String = "SI-1001", Optional stub As String = "vsdc", Optional lang As String = Nothing) As (Db As String, Sent As JArray, Run As RunResult)
        Dim db = NewCompany(), port = FreePort(), state = Path.Combine(NewFolder(), "state.json")
        ' Both rows share invoice SI-1001 and the header totals; only itemSeq, itemCd and qty
        ' differ, which lets the tests tell the two items apart.
        For Each line In {"1, 'ITM1', 2", "2, 'ITM2', 3"}
            Query(db, "INSERT INTO TblTransPurchaseSaleInfo (spplrInvcNo, spplrTpin, spplrNm, spplrBhfId, pmtTyCd, cfmDt, totItemCnt, totTaxblAmt, totTaxAmt, totAmt, remark, itemSeq, itemCd, qty, itemClsCd, itemNm, pkgUnitCd, pkg, qtyUnitCd, prc, splyAmt, taxblAmt, vatCatCd, vatAmt, dcAmt) " &
                  "VALUES ('SI-1001', '" & spplrTpin & "', 'Supplier', '000', '01', '2026-12-01', 2, 50, 8, 58, 'r', " & line & ", 'C1', 'Pipe 1/2""', 'NT', 1, 'U', 10, 20, 20, 'A', 3.2, 0)")
        Next
        StartStub("web", "WebStubs", port, stub, "--port", port, "--state", state)
        Dim r = RunExe(Exe("005_belteNor", "belteNor"), action & "æ" & SqlServer & "æ" & db & "æ" & invoice & "æhttp://127.0.0.1:" & port & "/zrasandboxvsdc/~1000000001~000", lang:=lang)
        ' The stub keeps its requests array in the state file; if that file was never written, an
        ' empty array stands in so the assertions see no requests.
        Return (db, If(File.Exists(state), JObject.Parse(File.ReadAllText(state))("requests"), New JArray()), r)
    End Function

    Private Shared Function Results(db As String) As String()
        ' The four result columns are joined with "|", and a null column joins as empty text, so
        ' an untouched row reads "|||".
        Return Query(db, "SELECT resultCd, resultMsg, resultCdUpdate, resultMsgUpdate FROM TblTransPurchaseSaleInfo").Rows.Cast(Of DataRow)().
            Select(Function(row) String.Join("|", row.ItemArray)).ToArray()
    End Function

    <Theory>
    <InlineData("SAVESTOCKITEMS", 2)>
    <InlineData("SAVESTOCKMASTER", 0)>
    <InlineData("UPDATEITEMSTOCKPURCHASE", 2)>
    Public Sub JobPostsItemsThenStockAndStoresBothAnswers(action As String, boxes As Integer)
        Dim j = Job(action)
        Assert.Equal(boxes, j.Run.Boxes)
        ' Every action sends the same two requests, items first and stock master second; only the
        ' Boxes count differs by action.
        Assert.Equal({"/zrasandboxvsdc/stock/saveStockItems", "/zrasandboxvsdc/stockMaster/saveStockMaster"}, j.Sent.Select(Function(q) q("path").ToString()))
        Dim items = j.Sent(0)("body"), stock = j.Sent(1)("body")
        ' The confirm date 2026-12-01 is sent as 20261201, and the doubled quote in the SQL
        ' literal arrives as a single quote in itemNm.
        Assert.Equal({"SI-1001", "2000000001", "20261201", "Pipe 1/2"""}, {items("sarNo").ToString(), items("custTpin").ToString(), items("ocrnDt").ToString(), items("itemList")(0)("itemNm").ToString()})
        Assert.Equal({"ITM1", "ITM2"}, items("itemList").Select(Function(i) i("itemCd").ToString()))
        ' Each rsdQty equals the qty inserted for that line: ITM1 gives 2 and ITM2 gives 3.
        Assert.Equal("[{""itemCd"":""ITM1"",""rsdQty"":2},{""itemCd"":""ITM2"",""rsdQty"":3}]", stock("stockItemList").ToString(Newtonsoft.Json.Formatting.None))
        For Each body In {items, stock}
            Assert.Equal({"1", "Admin", "1", "Admin"}, {body("regrId").ToString(), body("regrNm").ToString(), body("modrId").ToString(), body("modrNm").ToString()})
        Next
        Assert.Equal({"000|Succeeded|000|Succeeded", "000|Succeeded|000|Succeeded"}, Results(j.Db))
    End Sub

    <Fact>
    Public Sub InvalidSupplierTpinIsResentAs1000000000AndTheRetryAnswerStored()
        Dim j = Job("SAVESTOCKITEMS", spplrTpin:="ABC")
        ' The stub rejects the first request with 910; the retried items post and the stock master
        ' post both get 000.
        Assert.Equal({"910", "000", "000"}, j.Sent.Select(Function(q) q("resultCd").ToString()))
        Assert.Equal("ABC", j.Sent(0)("body")("custTpin").ToString())
        ' The retry sends the TPIN as a JSON number, not as the string "ABC".
        Assert.Equal(1000000000L, j.Sent(1)("body")("custTpin").Value(Of Long)())
        Assert.Equal({"000|Succeeded|000|Succeeded", "000|Succeeded|000|Succeeded"}, Results(j.Db))
    End Sub

    <Fact>
    Public Sub InvoiceMatchingNoRowsStillPostsEmptyListsAndStoresNothing()
        Dim j = Job("SAVESTOCKMASTER", invoice:="2002")
        ' Invoice 2002 matches no seeded row, yet both posts are still made, with an empty sarNo
        ' and empty lists.
        Assert.Equal("", j.Sent(0)("body")("sarNo").ToString())
        Assert.Empty(j.Sent(0)("body")("itemList"))
        Assert.Empty(j.Sent.Last()("body")("stockItemList"))
        Assert.Equal({"|||", "|||"}, Results(j.Db))
    End Sub

    <Fact>
    Public Sub DecimalsStayJsonNumbersUnderACommaCulture()
        ' Under this culture 3.2 would print as 3,2, but the vatAmt of 3.2 must still reach taxAmt
        ' as a JSON number.
        Dim j = Job("UPDATEITEMSTOCKPURCHASE", lang:="de_DE.UTF-8")
        Assert.Equal(3.2D, j.Sent(0)("body")("itemList")(0)("taxAmt").Value(Of Decimal)())
        Assert.Equal({"000|Succeeded|000|Succeeded", "000|Succeeded|000|Succeeded"}, Results(j.Db))
    End Sub

    <Fact>
    Public Sub AnswerThatIsNotJsonLeavesTheRowsUnchanged()
        ' With the report stub the run still ends with exit code 0 and two boxes, but no result
        ' column is written.
        Dim j = Job("SAVESTOCKITEMS", stub:="report")
        Assert.Equal(2, j.Run.Boxes)
        Assert.Equal(0, j.Run.ExitCode)
        Assert.Equal({"|||", "|||"}, Results(j.Db))
    End Sub
End Class
