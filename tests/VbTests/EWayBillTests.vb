''' <summary>001_EWayBillERP run as the suite starts it, against the SQL Server and e-way bill stand-ins.</summary>
Public Class EWayBillTests
    ''' <summary>
    ''' Resolves to Root/001_EWayBillERP/src/bin/Debug/net48/EWayBillERP.exe once, and every test in
    ''' the class shares it.
    ''' </summary>
    Private Shared ReadOnly Prog As String = Exe("001_EWayBillERP", "EWayBillERP")

    ''' <summary>A company whose invoice 105 has two item lines and an e-way bill row.</summary>
    Private Shared Function Company(state As String, billType As String) As String
        ' Each call loads a fresh catalog, so rows seeded for one test never reach another.
        Dim co = NewCompany()
        ' The two parameters are spliced into the SQL text unescaped. The invoice totals are
        ' consistent: BillAmt 1109.6 = 1000 + 25 + 25 + 10 cess + 50 other − 0.4 round-off.
        Query(co, "INSERT INTO tblCompanyMaster (kgst,CompanyName,Address,City,PostalCode,StateOrProvince) VALUES ('32AAACR1234A1Z5','Ral Traders','MG Road','Kochi','682001','" & state & "');
INSERT INTO tblItemMaster (ItemID,ItemName,Unit,HSNID) VALUES (1,'Rice','KG',1006);
INSERT INTO tblItemMaster (ItemID,ItemName,Unit,HSNID) VALUES (2,'Sugar','KG',1701);
INSERT INTO tblSales (InvId,InvNo,InvDate,VchTypeID,VchType,BillType,NetAmount,CGSTTotal,SGSTTotal,IGSTTotal,CessOnTax,OtherExpense,RoundOff,BillAmt) VALUES (105,'S105','2026-03-15',1,'Sales','" & billType & "',1000,25,25,0,10,50,-0.4,1109.6);
INSERT INTO tblsalesItem (InvID,SlNo,ItemID,Qty,ITaxableAmount,SGSTTaxPer,CGSTTaxPer,IGSTTaxPer,ICessOnTax) VALUES (105,1,1,2,600,2.5,2.5,0,1);
INSERT INTO tblsalesItem (InvID,SlNo,ItemID,Qty,ITaxableAmount,SGSTTaxPer,CGSTTaxPer,IGSTTaxPer,ICessOnTax) VALUES (105,2,2,3,400,2.5,2.5,0,0);
INSERT INTO tblEwayBill (ewayBillID,InvID,subSupplyType,docType,fromPincode,toGstin,Placeofconsignee,Pincodeoftheconsignee,toStateCode,transMode,transDistance,vehicleNo) VALUES (1,105,'1','INV','682001','32BBBCS5678B1Z2','Thrissur','680001','32',2,75,'KL07AB1234')")
        Return co
    End Function

    Private Shared Function Generate(co As String, Optional id As String = "105", Optional soft As String = "ERP") As RunResult
        ' Joins one argument with "æ": command, server, catalog, invoice id, an empty field (Save
        ' puts URL and credentials there), then the software tag.
        Return RunExe(Prog, "Generateæ" & SqlServer & "æ" & co & "æ" & id & "ææ" & soft)
    End Function

    ''' <summary>The bills of the saved file, after the save question and the "JSON Saved" message.</summary>
    Private Shared Function Bills(r As RunResult) As JArray
        ' Checking the box count first makes a run that stopped on an error box fail here rather
        ' than on a missing file.
        Assert.Equal(2, r.Boxes)
        ' On Unix the backslashed Windows path is not rooted, so Path.Combine treats it as one
        ' file name inside WorkDir, where the program wrote it.
        Return JObject.Parse(File.ReadAllText(Path.Combine(r.WorkDir, "C:\RALNEZOData\EwayBillJSON\EWayBill.json")))("BillLists")
    End Function

    Private Shared Function Vals(b As JToken, ParamArray keys() As String) As String()
        ' A missing key gives Nothing, so ToString throws instead of comparing as empty.
        Return keys.Select(Function(k) b(k).ToString()).ToArray()
    End Function

    <Fact>
    Public Sub NoArgumentShowsMessage()
        Dim r = RunExe(Prog, Nothing)
        Assert.Equal(1, r.Boxes)
        Assert.Empty(Directory.GetFileSystemEntries(r.WorkDir))
    End Sub

    <Fact>
    Public Sub ErpInvoiceGivesOneBillWithBothItems()
        ' OthVal 49.6 is OtherExpense 50 plus RoundOff −0.4, CessValue is CessOnTax 10, and
        ' 2026-03-15 comes back as dd/MM/yyyy.
        Dim b = Bills(Generate(Company("Kerala-32", "E-Commerce"))).Single()
        Assert.Equal({"32AAACR1234A1Z5", "32", "O", "15/03/2026", "Thrissur", "680001", "2", "10", "49.6"}, Vals(b, "UserGSTIN", "FromStatecode", "SupplyType", "DocDate", "toPlace", "toPincode", "transMode", "CessValue", "OthVal"))
        Assert.Equal({"Rice", "Sugar"}, b("ItemList").Select(Function(i) i("ProductName").ToString()))
    End Sub

    <Fact>
    Public Sub ECommerceInvoiceGivesOneBillFromItsOwnQuery()
        ' BillType is spelled with a space here, and ECOM yields different keys (FromGSTIN, DocNo,
        ' totInvValue = BillAmt 1109.6).
        Dim b = Bills(Generate(Company("Kerala-32", "E commerce"), soft:="ECOM")).Single()
        Assert.Equal({"32AAACR1234A1Z5", "O", "S105", "Thrissur", "680001", "2", "10", "1109.6"}, Vals(b, "FromGSTIN", "SupplyType", "DocNo", "toPlace", "toPincode", "transMode", "CessValue", "totInvValue"))
        Assert.Equal(2, b("ItemList").Count())
    End Sub

    <Fact>
    Public Sub SavePostsWithCredentialHeadersAndShowsAnswer()
        Dim port = FreePort(), state = Path.Combine(NewFolder(), "ewaybill.json")
        StartStub("web", "WebStubs", port, "ewaybill", "--port", port, "--state", state)
        ' The fifth field packs URL, client id, secret and GSTIN joined by "~".
        Dim r = RunExe(Prog, "Saveæ" & SqlServer & "æCoæ105æhttp://127.0.0.1:" & port & "/ewb~cid1~sec1~32AAACR1234A1Z5æERP")
        Assert.Equal(1, r.Boxes)
        Dim post = JObject.Parse(File.ReadAllText(state))("posts").Single()
        ' The recorded header values keep single quotes around them.
        Assert.Equal({"'cid1'", "'sec1'", "'32AAACR1234A1Z5'"}, Vals(post("headers"), "client_Id", "client_Secret", "GSTIN"))
        Assert.Equal("/Backups", post("body")("path").ToString())
    End Sub

    <Fact>
    Public Sub StateCodeIsTheTextAfterTheDash()
        ' "Kerala - 32" gives "32" with the spaces trimmed; with no dash the whole text is kept.
        For Each c In {({"Kerala - 32", "32"}), ({"Kerala", "Kerala"})}
            Assert.Equal(c(1), Bills(Generate(Company(c(0), "E-Commerce"))).Single()("FromStatecode").ToString())
        Next
    End Sub

    <Fact>
    Public Sub InvoiceNotECommerceGivesNoBill()
        ' The file is still written (Bills checks both boxes) but its BillLists is empty.
        Assert.Empty(Bills(Generate(Company("Kerala-32", "Retail"))))
    End Sub

    <Fact>
    Public Sub MissingCredentialOrNonNumericIdShowsTheErrorAndWritesNothing()
        Dim co = Company("Kerala-32", "E-Commerce")
        ' The first run's credential holds only URL and client id; the second has a non-numeric
        ' invoice id. Port 1 is never started by the test.
        For Each r In {RunExe(Prog, "Saveæ" & SqlServer & "æ" & co & "æ105æhttp://127.0.0.1:1/ewb~cid1æERP"), Generate(co, "A105")}
            Assert.Equal(1, r.Boxes)
            Assert.Equal(0, r.ExitCode)
            Assert.Empty(Directory.GetFileSystemEntries(r.WorkDir))
        Next
    End Sub
End Class
