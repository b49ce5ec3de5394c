''' <summary>006 ixvoZo: e-invoice JSON and IRN storage, run as the suite starts it (one argument, "~" for spaces).</summary>
Public Class IxvoZoTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own catalog and updates
    ''' such as the pincode one stay local.
    ''' </summary>
    Private ReadOnly Db As String = NewCompany()

    Public Sub New()
        Query(Db, "INSERT INTO tblCompanyMaster (kgst,CompanyName,Address,City,PostalCode,StateOrProvince,PhoneNumber,Email_Id) VALUES ('32AAACA1111A1Z5','Acme Traders','1 Main Rd','Kochi','682 001','Kerala - 32','','');" &
            "INSERT INTO tblLedger (Lid,LName,address,Area,Pincode,stateid,MobileNo,emailaddress,email) VALUES (7,'Buyer Co','2 Side St','Aluva','683101','32','9999','','b@x.in');" &
            "INSERT INTO tblhsncode VALUES (1,'8471');" &
            "INSERT INTO tblItemMaster (ItemID,ItemName,Unit,HSNID,ProductType) VALUES (1,'Widget','BOX-Boxes',1,'STOCK ITEM'),(2,'Fitting','NOS',1,'SERVICE');" &
            "INSERT INTO tblSales (InvId,InvNo,InvDate,LedgerId,Party,PartyGSTIN,StateId,GrossAmt,ItemDiscountTotal,Discount,CGSTTotal,SGSTTotal,IGSTTotal,CessOnTax,Floodcesstot,OtherExpense,RoundOff,BillAmt) VALUES (105,'S-105','2024-01-05',7,'Buyer Co','32BBBCB2222B1Z5','32',1000,50,20,85.5,85.5,0,0,0,20,0,1121);" &
            "INSERT INTO tblsalesItem (InvID,SlNo,ItemID,Qty,Rate,ItemDiscount,Discount,IrateDiscount,RateInclusive,Amount,ITaxableAmount,TaxPer,SGSTTaxAmt,CGSTTaxAmt,IGSTTaxAmt,IcessPer,ICessOnTax,ICompCessQty,IFloodCessPer,IFloodCessAmt,InetAmount,InetAmt) VALUES (105,1,1,4,90,8,2,7,0,400,380,18,34.2,34.2,0,0,0,0,0,0,448.4,448.4),(105,2,2,1,600,0,0,0,0,600,570,18,51.3,51.3,0,0,0,0,0,0,672.6,672.6);" &
            "INSERT INTO TBLstockjournal (vchID,VchNo,VchDate,LedgerId,Party,PartyGSTIN,stateid,GrossAmount,ItemDiscountTotal,IGSTTotal,CGSTTotal,Cessontax,Floodcesstot,otherexpense,roundoff,Billamt) VALUES (12,'J-12','2024-02-10',7,'Buyer Co','32BBBCB2222B1Z5','32',500,0,0,45,0,0,0,0,590);" &
            "INSERT INTO tblStockJournalDetail (vchid,Slno,ItemID,QtyIn,QtyOut,SRate,PRate,RateInclusive,DisAmount,Amount,ITaxableAmount,TaxPer,SGSTTaxAmt,CGSTTaxAmt,IGSTTaxAmt,IcessPer,ICessOnTax,InetAmount) VALUES (12,1,1,3,5,120,100,0,0,500,500,18,45,45,0,0,0,590)")
    End Sub

    Private Function Run(fields As String) As RunResult
        ' Connection string and fields are joined by "!". The first field is the voucher id when
        ' generating, or the IRN reply JSON when storing.
        Return RunExe(Exe("006_ixvoZo", "ixvoZo"), $"Data~Source={SqlServer};Initial~Catalog={Db};User~ID=sa;Password=x!{fields}")
    End Function

    ''' <summary>The one document of the JSON array the run wrote (a file named C:\RALNEZOData\EInvoice\EInvoice…json under Mono).</summary>
    Private Function Doc(r As RunResult) As JToken
        ' Exactly one matching file must exist, and its array's first document is returned.
        Return JArray.Parse(File.ReadAllText(Directory.GetFiles(r.WorkDir, "*EInvoice*.json").Single()))(0)
    End Function

    Private Sub AssertStored(r As RunResult)
        Assert.Equal(1, r.Boxes)
        Dim row = Query(Db, "SELECT IRN, ACKNO, ACKDATE FROM tblSales WHERE InvId = 105").Rows(0)
        ' Each column is compared through CStr, so the stored acknowledgement date must read back
        ' in this exact form.
        Assert.Equal({"IRN1", "11", "05/01/2024"}, row.ItemArray.Select(Function(v) CStr(v)))
    End Sub

    <Fact>
    Public Sub X1_InvoiceJson()
        Dim d = Doc(Run("105!S!x!S"))
        Assert.Equal("1.1", CStr(d("Version")))
        Assert.Equal("INV", CStr(d("DocDtls")("Typ")))
        Assert.Equal("05/01/2024", CStr(d("DocDtls")("Dt")))
        ' AssVal 950 is the sum of ITaxableAmount, 380 + 570.
        Assert.Equal(950.0, CDbl(d("ValDtls")("AssVal")))
        ' 1141 = 950 + 85.5 + 85.5 + other expense 20, which is 20 above the stored BillAmt of
        ' 1121.
        Assert.Equal(1141.0, CDbl(d("ValDtls")("TotInvVal")))
        Assert.Equal(448.4, CDbl(d("ItemList")(0)("TotItemVal")))
    End Sub

    <Fact>
    Public Sub X2_StoresIrn()
        AssertStored(Run("{""IRNNo"":""IRN1"",""ACKNO"":""11"",""ACKDATE"":""05/01/2024""}!105!x!S"))
    End Sub

    <Fact>
    Public Sub X3_CreditNoteFromSale()
        Dim d = Doc(Run("105!S!x!C"))
        Assert.Equal("CRN", CStr(d("DocDtls")("Typ")))
        ' The credit note keeps the sale's own InvNo.
        Assert.Equal("S-105", CStr(d("DocDtls")("No")))
    End Sub

    <Fact>
    Public Sub X4_ProInvoiceMailFallsBackLikeDefault()
        Dim d = Doc(Run("105!S!PRO"))
        ' Neither ledger email column is used in PRO mode; the fixed address appears instead.
        Assert.Equal("test@gmail.com", CStr(d("BuyerDtls")("Em")))
        ' PRO gives AssVal 1000, which matches GrossAmt and the summed Amount rather than the
        ' taxable values.
        Assert.Equal(1000.0, CDbl(d("ValDtls")("AssVal")))
        Assert.Equal(7.0, CDbl(d("ItemList")(0)("Discount")))
    End Sub

    <Fact>
    Public Sub X5_ProStoresIrn()
        AssertStored(Run("{""IRNNo"":""IRN1"",""ACKNO"":""11"",""ACKDATE"":""05/01/2024""}!105!PRO"))
    End Sub

    <Fact>
    Public Sub X6_StdInvoiceMailFromEmail()
        Dim d = Doc(Run("105!S!STD!S"))
        Assert.Equal("INV", CStr(d("DocDtls")("Typ")))
        Assert.Equal("b@x.in", CStr(d("BuyerDtls")("Em")))
        ' 930 is the taxable 950 less the bill Discount of 20 (also 1000 − 50 − 20).
        Assert.Equal(930.0, CDbl(d("ValDtls")("AssVal")))
    End Sub

    <Fact>
    Public Sub X7_StdStoresIrn()
        AssertStored(Run("{""IRNNo"":""IRN1"",""ACKNO"":""11"",""ACKDATE"":""05/01/2024""}!105!STD!S"))
    End Sub

    <Fact>
    Public Sub X8_JournalPrIsDebitNoteAtOutwardQtyAndPurchaseRate()
        Dim d = Doc(Run("12!x!STD!PR"))
        Assert.Equal("DBN", CStr(d("DocDtls")("Typ")))
        Assert.Equal("J-12", CStr(d("DocDtls")("No")))
        Assert.Equal(5.0, CDbl(d("ItemList")(0)("Qty")))
        Assert.Equal(100.0, CDbl(d("ItemList")(0)("UnitPrice")))
    End Sub

    <Fact>
    Public Sub JournalOtherwiseIsCreditNoteAtInwardQtyAndSaleRate()
        Dim d = Doc(Run("12!x!STD!SR"))
        Assert.Equal("CRN", CStr(d("DocDtls")("Typ")))
        ' Any other journal kind takes QtyIn 3 and SRate 120.
        Assert.Equal(3.0, CDbl(d("ItemList")(0)("Qty")))
        Assert.Equal(120.0, CDbl(d("ItemList")(0)("UnitPrice")))
    End Sub

    <Fact>
    Public Sub SellerStateUnitServiceFlagAndPinFallback()
        ' A non-numeric buyer pincode becomes 0 in BuyerDtls.
        Query(Db, "UPDATE tblLedger SET Pincode = 'N/A'")
        Dim d = Doc(Run("105!S!x!S"))
        Assert.Equal("32", CStr(d("SellerDtls")("Stcd")))
        ' The company's "682 001" loses its space, and the seller state code comes from "Kerala -
        ' 32".
        Assert.Equal(682001, CInt(d("SellerDtls")("Pin")))
        Assert.Equal(0, CInt(d("BuyerDtls")("Pin")))
        ' "BOX-Boxes" keeps only the text before the dash; "NOS" has none and is kept whole.
        Assert.Equal({"BOX", "NOS"}, d("ItemList").Select(Function(i) CStr(i("Unit"))))
        ' ProductType SERVICE gives "Y" and STOCK ITEM gives "N".
        Assert.Equal({"N", "Y"}, d("ItemList").Select(Function(i) CStr(i("IsServc"))))
    End Sub
End Class
