' Reads one invoice from a SQL Server company database and either builds e-way bill JSON from it
' or sends a POST request. What it does depends on a single delimited command-line argument. Main
' splits the argument into module-level fields, then picks a branch by SoftwareType and then by
' action. Each Generate branch runs the same fixed sequence through getDt: company master, then
' the tblEwayBill row, then the sales item lines, then the tblSales totals. Values from the
' earlier queries are held in locals and module fields until the totals loop copies them into
' BillList objects, all of which share one itemlist collection. The root EWayBillJSONTags object
' is serialized with JavaScriptSerializer and, if the user agrees, written to disk. Exceptions not
' handled inside reach the outer Catch in Main, which shows the message and ends the run.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Web.Script.Serialization

Module Module1

    ''' <summary>
    ''' Second argument field, used only as the Data Source of the connection string built in the
    ''' Generate branches.
    ''' </summary>
    Public SqlServerName As String = ""
    ''' <summary>
    ''' First argument field. "Generate" builds the JSON and "Save" sends the POST request; any
    ''' other value matches neither branch, so Main finishes without doing anything.
    ''' </summary>
    Public TrType As String = ""
    ''' <summary>
    ''' Fifth argument field as received, before it is split on "~" into Url, client id, client
    ''' secret and GSTIN. It is empty when the argument has only four fields.
    ''' </summary>
    Public TrTypeSave As String = ""
    Public TrTypeSaveSplit As String = ""
    ''' <summary>
    ''' Third argument field, used as the Initial Catalog, so it selects which company database
    ''' every query reads.
    ''' </summary>
    Public CompanyCode As String = ""
    Public Network As String = ""
    Dim strSerUpdate As String
    Public CDKey As String = ""
    Public PRODUCT As String = ""
    ''' <summary>
    ''' Connection string rebuilt at the start of each Generate branch; every getDt call in that
    ''' branch passes it, and each call opens its own connection with it.
    ''' </summary>
    Dim con As String
    ''' <summary>
    ''' Endpoint and header values taken from the credential string; they stay empty when no
    ''' credential field is passed, and only the Save branches read them.
    ''' </summary>
    Public Url As String = ""
    Public gtclient_Id As String = ""
    Public gtclient_Secret As String = ""
    Public gtGSTIN As String = ""
    ''' <summary>
    ''' Invoice id from the fourth field. It is concatenated into the tblEwayBill, tblsalesItem and
    ''' tblSales queries, so all three read the same invoice.
    ''' </summary>
    Dim InvId As Long
    ''' <summary>
    ''' Consignee and transport values read from the tblEwayBill row. As module fields they start as
    ''' Nothing rather than an empty string, and keep that value when the matching column is null.
    ''' trandistance is the exception: the Generate branches hide it with a local Integer of the
    ''' same name.
    ''' </summary>
    Dim toPlace As String
    Dim toPincode As String
    Dim trandistance As String
    Dim vehicleno As String
    Dim fromPincode As String


    ''' <summary>
    ''' Sixth argument field. Exactly "ERP" selects the first branch with its tblSales query shape;
    ''' any other value, including empty, selects the second.
    ''' </summary>
    Public SoftwareType As String = ""


    ''' <summary>
    ''' Company details loaded by the first query of each Generate branch; when tblCompanyMaster
    ''' returns no row they keep these initial values.
    ''' </summary>
    Dim mCompanyGSTIN As String = ""
    Dim mCompanyName As String = ""
    Dim mCompanyAddr1 As String = ""
    Dim mCompanyAddr2 As String = ""
    Dim mCompanyPlace As String = ""
    Dim mCompanyPincode As String = "999999"
    Dim mCompanyStatecode As String = ""
    ''' <summary>
    ''' Shared by the company and e-way bill queries; each getDt call replaces it with a new table
    ''' rather than adding rows to it.
    ''' </summary>
    Dim dt As New DataTable
    Dim excmd As String = ""

    ''' <summary>
    ''' Expects one argument made of fields joined by "æ". In order: action ("Generate" or
    ''' "Save"), SQL Server name, company database name, invoice id, an optional credential
    ''' string, and an optional software type. Fewer than four fields throws, and the outer
    ''' Catch ends the run showing the error.
    ''' </summary>
    Sub main(args() As String)

        Dim Fields() As String
        ' Without an argument the run stops here, before the Try, so this message box is the only
        ' output.
        If args.Length = 0 Then
            MsgBox("Please enter an argument. There is no argument provided!", MsgBoxStyle.Information)
            Exit Sub
        End If
        Try
            strSerUpdate = args.ElementAt(0)
            ' Split works on a single character, so each field is everything between two
            ' separators. For example, "Generateæsrvædbæ42" gives four fields and leaves
            ' TrTypeSave and SoftwareType empty.
            Fields = strSerUpdate.Split("æ")
            TrType = Fields(0)
            SqlServerName = Fields(1)
            CompanyCode = Fields(2)
            ' The string is converted implicitly to Long. A non-numeric id throws here, and
            ' the outer Catch shows the error and ends the run.
            InvId = Fields(3)
            ' Indexing past the end of Fields throws IndexOutOfRangeException; catching it here is
            ' what makes the fifth and sixth fields optional.
            Try
                TrTypeSave = Fields(4)
            Catch ex As Exception
                TrTypeSave = ""
            End Try
            Try
                SoftwareType = Fields(5)
            Catch ex As Exception
                SoftwareType = ""
            End Try

            If TrTypeSave = "" Then
            Else
                Dim CredentialFields() As String
                ' Needs at least four "~"-separated parts. Fewer throws IndexOutOfRangeException,
                ' which the outer Catch reports, so a malformed credential field ends the run even
                ' when the action is Generate.
                CredentialFields = TrTypeSave.Split("~")
                Url = CredentialFields(0)
                gtclient_Id = CredentialFields(1)
                gtclient_Secret = CredentialFields(2)
                gtGSTIN = CredentialFields(3)
            End If

            ' The two Generate branches differ mainly in the tblSales query and in how SupplyType
            ' and the cess total are read; the two Save branches send the same request.
            If SoftwareType = "ERP" Then
                If TrType = "Generate" Then

                    con = "Data Source=" & SqlServerName & ";Initial Catalog=" & CompanyCode & ";Persist Security Info=True;User ID=sa;Password=YOUR_DB_PASSWORD"


                    Dim billList As New List(Of BillList)
                    Dim rootObject As New EWayBillJSONTags
                    Dim itemlst As New List(Of itemlist)

                    ' Stamps the EWBVersion constant into the root object before any bill is
                    ' added, so even a run that finds no sales row still produces a version key.
                    rootObject.version = EWBVersion

                    'GST Details
                    Dim GSTStr As String = ""
                    ' The StateCode column keeps the text after the first hyphen in
                    ' StateOrProvince. With no hyphen, CHARINDEX returns 0 and SUBSTRING starts at
                    ' position 1, keeping the whole value. For example, "State-32" yields "32";
                    ' Trim is applied when the value is copied into the bill.
                    GSTStr = ("Select kgst,CompanyName,Address,City,PostalCode,REPLACE(Substring(StateOrProvince, Charindex('-',StateOrProvince)+1, LEN(StateOrProvince)),'','') StateCode from tblCompanyMaster")
                    dt = getDt(con, GSTStr)

                    If dt.Rows.Count > 0 Then
                        ' With several company rows each pass overwrites the fields, so the last
                        ' row read wins. A null column cannot be assigned to a String and throws,
                        ' ending the run through the outer Catch.
                        For i As Integer = 0 To dt.Rows.Count - 1
                            mCompanyGSTIN = dt.Rows(i).Item(0)
                            mCompanyName = dt.Rows(i).Item(1)
                            mCompanyAddr1 = dt.Rows(i).Item(2)
                            mCompanyPlace = dt.Rows(i).Item(3)
                            mCompanyPincode = dt.Rows(i).Item(4)
                            mCompanyStatecode = dt.Rows(i).Item(5)
                        Next
                    End If

                    Dim supplyType As String = ""
                    Dim docType As String = ""
                    Dim toGstin As String = ""
                    Dim fromAddr2 As String = ""
                    ' transMode and trandistance stay 0 when no tblEwayBill row exists. The local
                    ' Integer trandistance hides the module-level String of the same name for the
                    ' rest of this branch.
                    Dim transMode As Integer = 0
                    Dim trandistance As Integer = 0
                    Dim transporterName As String = ""
                    Dim transDocNo As String = ""
                    Dim transDocDate As String = ""
                    Dim VehicleType As String = ""
                    Dim fromGSTIN As String = ""
                    Dim toAddr1 As String = ""
                    Dim toAddr2 As String = ""
                    Dim toStatecode As String = ""
                    Dim fromStateCode As String = ""

                    Dim subSupplyType As String = ""

                    ' docType first holds this query text; the loop below overwrites it with the
                    ' stored document type once a row is read.
                    docType = ("Select ewayBillID, EwayBillNo, InvID, VchtypeID,isnull(supplyType,'') as supplyType, isnull(subSupplyType,'') as subSupplyType, isnull(subSypplyDesc,'') subSypplyDesc,isnull(docType,'') as docType, docNo, docDate, fromGstin, LegalNameofconsignor, fromAddr1, fromAddr2, fromPlace, fromPincode, fromStateCode, 
                         actFromStateCode, toGstin, toTrdname, toAddr1, toAddr2, Placeofconsignee, Pincodeoftheconsignee, toStateCode, actToStateCode,isnull(transMode,1) as transMode, isnull(vehicleType,'R') as vehicleType, isnull(transDistance,0) as transDistance, transporterId,isnull(transporterName,'') as transporterName,isnull(transDocNo,'') as transDocNo, 
                         isnull(transDocDate,'') as transDocDate, vehicleNo, SubSupplyTypeText, SupplyTypeText
FROM    tblEwayBill where InvID =" & CStr(InvId) & "")


                    dt = getDt(con, docType)
                    If dt.Rows.Count > 0 Then
                        ' Normally one row per invoice; with more, each value ends as the last
                        ' row's. Each column has its own Try because assigning a null to a String
                        ' or Integer throws. The Try keeps the earlier value and lets the
                        ' remaining columns still load. The isnull wrappers in the query already
                        ' default supplyType, docType and the transport columns.
                        For j As Integer = 0 To dt.Rows.Count - 1
                            Try
                                vehicleno = dt.Rows(j).Item("vehicleNo")
                            Catch ex As Exception

                            End Try
                            Try
                                ' Module-level, so when the column is null this keeps its earlier
                                ' value, which is Nothing on a first read.
                                fromPincode = dt.Rows(j).Item("fromPincode")
                            Catch ex As Exception

                            End Try
                            Try
                                supplyType = dt.Rows(j).Item("supplyType")
                            Catch ex As Exception

                            End Try
                            Try
                                subSupplyType = dt.Rows(j).Item("subSupplyType")
                            Catch ex As Exception

                            End Try
                            Try
                                docType = dt.Rows(j).Item("docType")
                            Catch ex As Exception

                            End Try
                            Try
                                fromGSTIN = dt.Rows(j).Item("fromGstin")
                            Catch ex As Exception

                            End Try
                            Try
                                toGstin = dt.Rows(j).Item("toGstin")
                            Catch ex As Exception

                            End Try
                            Try
                                fromAddr2 = dt.Rows(j).Item("fromAddr2")
                            Catch ex As Exception

                            End Try
                            Try
                                toPlace = dt.Rows(j).Item("Placeofconsignee")
                            Catch ex As Exception

                            End Try
                            Try
                                toPincode = dt.Rows(j).Item("Pincodeoftheconsignee")
                            Catch ex As Exception

                            End Try
                            Try
                                fromStateCode = dt.Rows(j).Item("fromStateCode")
                            Catch ex As Exception

                            End Try
                            Try
                                toAddr1 = dt.Rows(j).Item("toAddr1")
                            Catch ex As Exception

                            End Try
                            Try
                                toAddr2 = dt.Rows(j).Item("toAddr2")
                            Catch ex As Exception

                            End Try
                            Try
                                toStatecode = dt.Rows(j).Item("toStateCode")
                            Catch ex As Exception

                            End Try

                            Try
                                ' If the column holds a fraction, Convert.ToInt32 rounds half to
                                ' even, so 12.5 gives 12 and 13.5 gives 14.
                                trandistance = Convert.ToInt32(dt.Rows(j).Item("transDistance"))
                            Catch ex As Exception

                            End Try
                            Try
                                transporterName = dt.Rows(j).Item("transporterName")
                            Catch ex As Exception

                            End Try
                            Try
                                transDocNo = dt.Rows(j).Item("transDocNo")
                            Catch ex As Exception

                            End Try
                            Try
                                transDocDate = dt.Rows(j).Item("transDocDate")
                            Catch ex As Exception

                            End Try
                            Try
                                VehicleType = dt.Rows(j).Item("vehicleType")
                            Catch ex As Exception

                            End Try
                            Try
                                ' Implicit conversion of the column value to Integer; isnull in
                                ' the query makes it 1 when the stored value is null.
                                transMode = dt.Rows(j).Item("transMode")
                            Catch ex As Exception

                            End Try
                        Next
                    End If
                    ' Receives each item's HSNID in turn, so after the loop it holds the last
                    ' item's code. It stays 0 when the invoice has no item lines.
                    Dim mainHsnCode As Long = 0

                    Dim itemDataTable As New DataTable
                    ' The comma join with the WHERE condition acts as an inner join, so a sales
                    ' line whose ItemId has no tblItemMaster row is left out of the item list.
                    Dim itemStr As String = "Select  SI.SlNo, isnull(M.ItemName,'') as ItemName,M.HSNID,SI.Qty,M.Unit,SI.ITaxableAmount,
SI.SGSTTaxPer, SI.CGSTTaxPer, SI.IGSTTaxPer, SI.ICessonTax IcessPercent, SI.iCessOnTax from tblsalesItem 
SI, tblItemMaster M where SI.ItemId=M.ItemID And SI.InvID =" & CStr(InvId) & ""
                    itemDataTable = getDt(con, itemStr)

                    If itemDataTable.Rows.Count > 0 Then

                        ' Each value goes through ToString before conversion, so a null column
                        ' becomes an empty string, which Convert.ToInt32 or Convert.ToDecimal
                        ' rejects with FormatException, ending the run. Decimal text is parsed
                        ' with the current culture. A quantity read as "2.50" also throws, because
                        ' Convert.ToInt32 on a string accepts only whole numbers.
                        For i As Integer = 0 To itemDataTable.Rows.Count - 1
                            Dim itemobj As New itemlist
                            itemobj.ItemNo = itemDataTable.Rows(i)("SlNo").ToString
                            itemobj.ProductName = itemDataTable.Rows(i)("ItemName").ToString
                            itemobj.ProductDesc = itemDataTable.Rows(i)("ItemName").ToString
                            ' HsnCode and mainHsnCode are Long, so the HSNID text is converted
                            ' implicitly and a non-numeric code throws here.
                            itemobj.HsnCode = itemDataTable.Rows(i)("HSNID").ToString
                            mainHsnCode = itemDataTable.Rows(i)("HSNID").ToString
                            itemobj.quantity = Convert.ToInt32(itemDataTable.Rows(i)("Qty").ToString)
                            itemobj.qtyUnit = itemDataTable.Rows(i)("Unit").ToString
                            itemobj.taxableAmout = Convert.ToDecimal(itemDataTable.Rows(i)("ITaxableAmount").ToString)
                            itemobj.sgstRate = Convert.ToDecimal(itemDataTable.Rows(i)("SGSTTaxPer").ToString)
                            itemobj.igstRate = Convert.ToDecimal(itemDataTable.Rows(i)("IGSTTaxPer").ToString)
                            itemobj.cgstRate = Convert.ToDecimal(itemDataTable.Rows(i)("CGSTTaxPer").ToString)
                            ' The cess rate comes from the ICessonTax column under the
                            ' IcessPercent alias; the non-advalorem cess is always sent as 0.
                            itemobj.cessRate = Convert.ToDecimal(itemDataTable.Rows(i)("IcessPercent").ToString)
                            itemobj.cessNnAdvol = 0
                            itemlst.Add(itemobj)
                        Next
                    End If

                    Dim dtTot As New DataTable
                    Dim strTot As String = ""
                    ' Returns a row only when BillType is one of the three listed spellings;
                    ' otherwise BillLists stays empty and the JSON carries just the version. A
                    ' VchTypeID of 1 becomes "O" and anything else "I", and that letter becomes
                    ' SupplyType.
                    strTot = (" Select  InvId,InvNo,Case When VchTypeID=1 Then 'O' else 'I' end as VchTypeID,InvDate,PartyAddress, PartyGSTIN, party, RoundOff, StateId, NetAmount, CGSTTotal, SGSTTotal, IGSTTotal,CessOnTax, Cess, OtherExpense, BillAmt from tblSales where (BillType='E-Commerce' Or BillType='E Commerce' Or BillType='E commerce' ) and InvId=" & CStr(InvId) & "")
                    ' Clearing these rows does not touch itemlst, because its itemlist objects
                    ' were already built from them.
                    If itemDataTable.Rows.Count > 0 Then
                        itemDataTable.Rows.Clear()
                    End If
                    dtTot = getDt(con, strTot)
                    If dtTot.Rows.Count > 0 Then
                        For i As Integer = 0 To dtTot.Rows.Count - 1
                            ' One BillList per tblSales row; the query filters on a single InvId,
                            ' so this is normally one bill.
                            Dim obBill As New BillList
                            Try
                                obBill.UserGSTIN = mCompanyGSTIN
                            Catch ex As Exception

                            End Try
                            ' Column index 2 is the computed VchTypeID, "O" or "I".
                            obBill.SupplyType = dtTot.Rows(i).Item(2)
                            ' CInt needs numeric text. When no tblEwayBill row was read,
                            ' subSupplyType is still empty and CInt("") throws, ending the run
                            ' through the outer Catch. Generate therefore needs an e-way bill row
                            ' for the invoice.
                            obBill.SubSupplyType = CInt(subSupplyType)
                            obBill.DocType = docType
                            obBill.DocNo = dtTot.Rows(i).Item("InvNo").ToString
                            ' Parse reads the stored date with the current culture. The quoted
                            ' slashes in the format force a literal "/" even when the culture's
                            ' date separator differs.
                            obBill.DocDate = DateTime.Parse(CStr(dtTot.Rows(i).Item("InvDate"))).ToString("dd'/'MM'/'yyyy")
                            ' Every bill is sent with TransType 1, the regular transaction value
                            ' of EnumTransType.
                            obBill.TransType = EnumTransType.enumTRTRegular


                            ' The consignor GSTIN, name, first address line, place and state code
                            ' come from tblCompanyMaster. The second address line and pincode come
                            ' from the tblEwayBill row.
                            obBill.FromGSTIN = mCompanyGSTIN
                            obBill.FromTrdName = mCompanyName
                            obBill.FromAddr1 = mCompanyAddr1
                            obBill.FromAddr2 = fromAddr2
                            obBill.FromPlace = mCompanyPlace
                            ' Implicit String to Integer conversion, outside any Try: Nothing
                            ' gives 0, and non-numeric text throws and ends the run.
                            obBill.FromPincode = fromPincode
                            ' The declared and actual origin state codes get the same trimmed
                            ' company value.
                            obBill.FromStatecode = Trim(mCompanyStatecode)
                            obBill.ActualFromStatecode = Trim(mCompanyStatecode)
                            obBill.toGstin = toGstin
                            obBill.toAddr1 = toAddr1
                            Try
                                obBill.toAddr2 = toAddr2
                            Catch ex As Exception

                            End Try
                            Try
                                obBill.toPlace = toPlace
                            Catch ex As Exception

                            End Try
                            Try
                                ' toPincode is text while the field is Integer. A non-numeric
                                ' value throws, and the Try leaves the field at 0.
                                obBill.toPincode = toPincode
                            Catch ex As Exception

                            End Try
                            Try
                                obBill.toStatecode = toStatecode
                            Catch ex As Exception

                            End Try

                            Try
                                ' The actual destination state is given the same value as the
                                ' billing destination state.
                                obBill.ActualToStateCode = toStatecode
                            Catch ex As Exception

                            End Try


                            ' Totals are copied straight from tblSales; nothing here compares them
                            ' with the sum of the item lines.
                            obBill.totalValue = Convert.ToDecimal(dtTot.Rows(i)("NetAmount").ToString)
                            obBill.CGSTValue = Convert.ToDecimal(dtTot.Rows(i)("CGSTTotal").ToString)
                            obBill.SGSTValue = Convert.ToDecimal(dtTot.Rows(i)("SGSTTotal").ToString)
                            obBill.IGSTValue = Convert.ToDecimal(dtTot.Rows(i)("IGSTTotal").ToString)
                            obBill.CessValue = Convert.ToDecimal(dtTot.Rows(i)("CessOnTax").ToString)
                            obBill.TotNonAdvolVal = 0.0
                            ' Rounding and other expenses are combined into one value. For
                            ' example, RoundOff 0.40 and OtherExpense 50.00 give OthVal 50.40, and
                            ' a negative RoundOff lowers the sum.
                            obBill.OthVal = Convert.ToDecimal(dtTot.Rows(i)("RoundOff").ToString) + Convert.ToDecimal(dtTot.Rows(i)("OtherExpense").ToString)
                            obBill.totInvValue = Convert.ToDecimal(dtTot.Rows(i)("BillAmt").ToString)
                            Try
                                obBill.transMode = transMode
                            Catch ex As Exception

                            End Try
                            Try
                                obBill.tranDistance = trandistance
                            Catch ex As Exception

                            End Try

                            Try
                                obBill.transporterName = transporterName
                            Catch ex As Exception

                            End Try
                            Try
                                obBill.transDocNo = transDocNo
                            Catch ex As Exception

                            End Try
                            Try
                                obBill.transDocDate = transDocDate
                            Catch ex As Exception

                            End Try
                            Try
                                obBill.VehicleNo = vehicleno
                            Catch ex As Exception

                            End Try
                            Try
                                obBill.VehicleType = VehicleType
                            Catch ex As Exception

                            End Try
                            Try
                                ' mainHsnCode is Long and the field is Integer. A value above
                                ' Integer.MaxValue throws OverflowException, which is caught here,
                                ' leaving the field at 0.
                                obBill.mainHsnCode = mainHsnCode
                            Catch ex As Exception

                            End Try
                            ' Every bill receives a reference to the same itemlst, so with several
                            ' tblSales rows each bill carries all the item lines.
                            obBill.ItemList = itemlst
                            billList.Add(obBill)
                        Next
                    End If
                    rootObject.BillLists = billList
                    Dim js As New JavaScriptSerializer

                    ' JavaScriptSerializer writes public fields under their declared names, so the
                    ' BillList and itemlist field names are the JSON keys.
                    Dim str = js.Serialize(rootObject)

                    ' Answering No leaves the JSON only in memory; the run then ends with no file
                    ' written.
                    If MsgBox("Do you want to save JSON file?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        Dim strFileName As String = "EWayBill"
                        Dim exists As Boolean = Directory.Exists("C:\RALNEZOData\EwayBillJSON")
                        If Not exists Then
                            Directory.CreateDirectory("C:\RALNEZOData\EwayBillJSON")
                        End If
                        ' The file name is fixed, so each save replaces the previous JSON file.
                        File.WriteAllText("C:\RALNEZOData\EwayBillJSON\" & strFileName & ".json", str)
                        MsgBox("JSON Saved Successfuly to   " & "C:\RALNEZOData\EwayBillJSON\" & strFileName & ".json" & " ..", MsgBoxStyle.Information)
                    End If

                ElseIf TrType = "Save" Then

                    ' An empty Url, when no credential field was passed, makes
                    ' WebRequest.Create throw, and the outer Catch shows the error.
                    Dim httpWebRequest = DirectCast(WebRequest.Create(Url), HttpWebRequest)
                    httpWebRequest.Method = "POST"
                    ' Each header value is wrapped in single quotes, so the receiver gets the
                    ' quotes as part of the value.
                    httpWebRequest.Headers.Add("client_Id", "'" & gtclient_Id & "'")
                    httpWebRequest.Headers.Add("client_Secret", "'" & gtclient_Secret & "'")
                    httpWebRequest.Headers.Add("GSTIN", "'" & gtGSTIN & "'")

                    ' The request body is this fixed JSON text; nothing from the Generate branch
                    ' is sent.
                    Dim json As String =
                        "{""path"": ""/Backups""}"
                    httpWebRequest.ContentType = "application/json"

                    Dim data As [Byte]() = System.Text.Encoding.ASCII.GetBytes(json)
                    ' ContentLength has to be set before GetRequestStream, because HttpWebRequest
                    ' rejects changes to it once the request stream is open.
                    httpWebRequest.ContentLength = data.Length


                    Dim stream As Stream = httpWebRequest.GetRequestStream()
                    stream.Write(data, 0, data.Length)
                    stream.Close()
                    ' GetResponse throws WebException for error status codes, so a rejected
                    ' request reaches the outer Catch and shows its message instead of the body.
                    Dim response = DirectCast(httpWebRequest.GetResponse(), HttpWebResponse)
                    Debug.Print(response.StatusDescription)

                    Dim responseStream As Stream = response.GetResponseStream()
                    Dim reader = New StreamReader(responseStream)
                    Dim sResponse As String = reader.ReadToEnd()

                    ' The raw response body is shown to the user; it is not parsed or stored.
                    MsgBox(sResponse)

                    reader.Close()
                    responseStream.Close()
                    response.Close()

                End If
            Else

                ' Follows the same steps as the ERP Generate branch. Only the tblSales query, the
                ' SupplyType read and the cess column name differ.
                If TrType = "Generate" Then

                    con = "Data Source=" & SqlServerName & ";Initial Catalog=" & CompanyCode & ";Persist Security Info=True;User ID=sa;Password=YOUR_DB_PASSWORD"


                    Dim billList As New List(Of BillList)
                    Dim rootObject As New EWayBillJSONTags
                    Dim itemlst As New List(Of itemlist)

                    rootObject.version = EWBVersion

                    'GST Details
                    Dim GSTStr As String = ""
                    GSTStr = ("Select kgst,CompanyName,Address,City,PostalCode,REPLACE(Substring(StateOrProvince, Charindex('-',StateOrProvince)+1, LEN(StateOrProvince)),'','') StateCode from tblCompanyMaster")
                    dt = getDt(con, GSTStr)

                    If dt.Rows.Count > 0 Then
                        For i As Integer = 0 To dt.Rows.Count - 1
                            mCompanyGSTIN = dt.Rows(i).Item(0)
                            mCompanyName = dt.Rows(i).Item(1)
                            mCompanyAddr1 = dt.Rows(i).Item(2)
                            mCompanyPlace = dt.Rows(i).Item(3)
                            mCompanyPincode = dt.Rows(i).Item(4)
                            mCompanyStatecode = dt.Rows(i).Item(5)
                        Next
                    End If

                    Dim supplyType As String = ""
                    Dim docType As String = ""
                    Dim toGstin As String = ""
                    Dim fromAddr2 As String = ""
                    Dim transMode As Integer = 0
                    Dim trandistance As Integer = 0
                    Dim transporterName As String = ""
                    Dim transDocNo As String = ""
                    Dim transDocDate As String = ""
                    Dim VehicleType As String = ""
                    Dim fromGSTIN As String = ""
                    Dim toAddr1 As String = ""
                    Dim toAddr2 As String = ""
                    Dim toStatecode As String = ""
                    Dim fromStateCode As String = ""

                    Dim subSupplyType As String = ""

                    docType = ("Select ewayBillID, EwayBillNo, InvID, VchtypeID,isnull(supplyType,'') as supplyType, isnull(subSupplyType,'') as subSupplyType, isnull(subSypplyDesc,'') subSypplyDesc,isnull(docType,'') as docType, docNo, docDate, fromGstin, LegalNameofconsignor, fromAddr1, fromAddr2, fromPlace, fromPincode, fromStateCode, 
                         actFromStateCode, toGstin, toTrdname, toAddr1, toAddr2, Placeofconsignee, Pincodeoftheconsignee, toStateCode, actToStateCode,isnull(transMode,1) as transMode, isnull(vehicleType,'R') as vehicleType, isnull(transDistance,0) as transDistance, transporterId,isnull(transporterName,'') as transporterName,isnull(transDocNo,'') as transDocNo, 
                         isnull(transDocDate,'') as transDocDate, vehicleNo, SubSupplyTypeText, SupplyTypeText
FROM    tblEwayBill where InvID =" & CStr(InvId) & "")


                    dt = getDt(con, docType)
                    If dt.Rows.Count > 0 Then
                        For j As Integer = 0 To dt.Rows.Count - 1
                            Try
                                vehicleno = dt.Rows(j).Item("vehicleNo")
                            Catch ex As Exception

                            End Try
                            Try
                                fromPincode = dt.Rows(j).Item("fromPincode")
                            Catch ex As Exception

                            End Try
                            Try
                                supplyType = dt.Rows(j).Item("supplyType")
                            Catch ex As Exception

                            End Try
                            Try
                                subSupplyType = dt.Rows(j).Item("subSupplyType")
                            Catch ex As Exception

                            End Try
                            Try
                                docType = dt.Rows(j).Item("docType")
                            Catch ex As Exception

                            End Try
                            Try
                                fromGSTIN = dt.Rows(j).Item("fromGstin")
                            Catch ex As Exception

                            End Try
                            Try
                                toGstin = dt.Rows(j).Item("toGstin")
                            Catch ex As Exception

                            End Try
                            Try
                                fromAddr2 = dt.Rows(j).Item("fromAddr2")
                            Catch ex As Exception

                            End Try
                            Try
                                toPlace = dt.Rows(j).Item("Placeofconsignee")
                            Catch ex As Exception

                            End Try
                            Try
                                toPincode = dt.Rows(j).Item("Pincodeoftheconsignee")
                            Catch ex As Exception

                            End Try
                            Try
                                fromStateCode = dt.Rows(j).Item("fromStateCode")
                            Catch ex As Exception

                            End Try
                            Try
                                toAddr1 = dt.Rows(j).Item("toAddr1")
                            Catch ex As Exception

                            End Try
                            Try
                                toAddr2 = dt.Rows(j).Item("toAddr2")
                            Catch ex As Exception

                            End Try
                            Try
                                toStatecode = dt.Rows(j).Item("toStateCode")
                            Catch ex As Exception

                            End Try

                            Try
                                trandistance = Convert.ToInt32(dt.Rows(j).Item("transDistance"))
                            Catch ex As Exception

                            End Try
                            Try
                                transporterName = dt.Rows(j).Item("transporterName")
                            Catch ex As Exception

                            End Try
                            Try
                                transDocNo = dt.Rows(j).Item("transDocNo")
                            Catch ex As Exception

                            End Try
                            Try
                                transDocDate = dt.Rows(j).Item("transDocDate")
                            Catch ex As Exception

                            End Try
                            Try
                                VehicleType = dt.Rows(j).Item("vehicleType")
                            Catch ex As Exception

                            End Try
                            Try
                                transMode = dt.Rows(j).Item("transMode")
                            Catch ex As Exception

                            End Try
                        Next
                    End If
                    Dim mainHsnCode As Long = 0

                    Dim itemDataTable As New DataTable
                    Dim itemStr As String = "Select  SI.SlNo, isnull(M.ItemName,'') as ItemName,M.HSNID,SI.Qty,M.Unit,SI.ITaxableAmount,
SI.SGSTTaxPer, SI.CGSTTaxPer, SI.IGSTTaxPer, SI.ICessonTax IcessPercent, SI.iCessOnTax from tblsalesItem 
SI, tblItemMaster M where SI.ItemId=M.ItemID And SI.InvID =" & CStr(InvId) & ""
                    itemDataTable = getDt(con, itemStr)

                    If itemDataTable.Rows.Count > 0 Then

                        For i As Integer = 0 To itemDataTable.Rows.Count - 1
                            Dim itemobj As New Module1.itemlist
                            itemobj.ItemNo = itemDataTable.Rows(i)("SlNo").ToString
                            itemobj.ProductName = itemDataTable.Rows(i)("ItemName").ToString
                            itemobj.ProductDesc = itemDataTable.Rows(i)("ItemName").ToString
                            itemobj.HsnCode = itemDataTable.Rows(i)("HSNID").ToString
                            mainHsnCode = itemDataTable.Rows(i)("HSNID").ToString
                            itemobj.quantity = Convert.ToInt32(itemDataTable.Rows(i)("Qty").ToString)
                            itemobj.qtyUnit = itemDataTable.Rows(i)("Unit").ToString
                            itemobj.taxableAmout = Convert.ToDecimal(itemDataTable.Rows(i)("ITaxableAmount").ToString)
                            itemobj.sgstRate = Convert.ToDecimal(itemDataTable.Rows(i)("SGSTTaxPer").ToString)
                            itemobj.igstRate = Convert.ToDecimal(itemDataTable.Rows(i)("IGSTTaxPer").ToString)
                            itemobj.cgstRate = Convert.ToDecimal(itemDataTable.Rows(i)("CGSTTaxPer").ToString)
                            itemobj.cessRate = Convert.ToDecimal(itemDataTable.Rows(i)("IcessPercent").ToString)
                            itemobj.cessNnAdvol = 0
                            itemlst.Add(itemobj)
                        Next
                    End If

                    Dim dtTot As New DataTable
                    Dim strTot As String = ""
                    ' Unlike the ERP query, a VchType text of 'Sales' maps to "O" and anything
                    ' else to "I". PartyAddress is a blank constant. isnull defaults PartyGSTIN,
                    ' party and RoundOff, so a null RoundOff adds 0 to OthVal. The cess total is
                    ' read under the CessAmountTot alias.
                    strTot = (" Select  InvId,InvNo,Case When VchType='Sales' Then 'O' else 'I' end as VchTypeID,InvDate,'' as PartyAddress,isnull(PartyGSTIN,'') as PartyGSTIN,isnull(party,'') as party,isnull(RoundOff,0) as RoundOff, StateId, NetAmount, CGSTTotal, SGSTTotal, IGSTTotal,CessOnTax CessAmountTot, OtherExpense, BillAmt from tblSales where (BillType='E-Commerce' Or BillType='E Commerce' Or BillType='E commerce' ) and InvId=" & CStr(InvId) & "")
                    dtTot = getDt(con, strTot)
                    If dtTot.Rows.Count > 0 Then
                        For i As Integer = 0 To dtTot.Rows.Count - 1
                            Dim obBill As New BillList
                            Try
                                obBill.UserGSTIN = mCompanyGSTIN
                            Catch ex As Exception

                            End Try
                            ' Wrapped in Try in this branch; if the assignment failed, SupplyType
                            ' would stay Nothing and building the bill would continue.
                            Try
                                obBill.SupplyType = dtTot.Rows(i).Item(2)
                            Catch ex As Exception

                            End Try
                            obBill.SubSupplyType = CInt(subSupplyType)
                            obBill.DocType = docType
                            obBill.DocNo = dtTot.Rows(i).Item("InvNo").ToString
                            obBill.DocDate = DateTime.Parse(CStr(dtTot.Rows(i).Item("InvDate"))).ToString("dd'/'MM'/'yyyy")
                            obBill.TransType = EnumTransType.enumTRTRegular


                            obBill.FromGSTIN = mCompanyGSTIN
                            obBill.FromTrdName = mCompanyName
                            obBill.FromAddr1 = mCompanyAddr1
                            obBill.FromAddr2 = fromAddr2
                            obBill.FromPlace = mCompanyPlace
                            obBill.FromPincode = fromPincode
                            obBill.FromStatecode = Trim(mCompanyStatecode)
                            obBill.ActualFromStatecode = Trim(mCompanyStatecode)
                            obBill.toGstin = toGstin
                            obBill.toAddr1 = toAddr1
                            Try
                                obBill.toAddr2 = toAddr2
                            Catch ex As Exception

                            End Try
                            Try
                                obBill.toPlace = toPlace
                            Catch ex As Exception

                            End Try
                            Try
                                obBill.toPincode = toPincode
                            Catch ex As Exception

                            End Try
                            Try
                                obBill.toStatecode = toStatecode
                            Catch ex As Exception

                            End Try

                            Try
                                obBill.ActualToStateCode = toStatecode
                            Catch ex As Exception

                            End Try


                            obBill.totalValue = Convert.ToDecimal(dtTot.Rows(i)("NetAmount").ToString)
                            obBill.CGSTValue = Convert.ToDecimal(dtTot.Rows(i)("CGSTTotal").ToString)
                            obBill.SGSTValue = Convert.ToDecimal(dtTot.Rows(i)("SGSTTotal").ToString)
                            obBill.IGSTValue = Convert.ToDecimal(dtTot.Rows(i)("IGSTTotal").ToString)
                            ' Reads the CessAmountTot alias defined by this branch's query, not
                            ' the CessOnTax name used in the ERP branch.
                            obBill.CessValue = Convert.ToDecimal(dtTot.Rows(i)("CessAmountTot").ToString)
                            obBill.TotNonAdvolVal = 0.0
                            obBill.OthVal = Convert.ToDecimal(dtTot.Rows(i)("RoundOff").ToString) + Convert.ToDecimal(dtTot.Rows(i)("OtherExpense").ToString)
                            obBill.totInvValue = Convert.ToDecimal(dtTot.Rows(i)("BillAmt").ToString)
                            Try
                                obBill.transMode = transMode
                            Catch ex As Exception

                            End Try
                            Try
                                obBill.tranDistance = trandistance
                            Catch ex As Exception

                            End Try

                            Try
                                obBill.transporterName = transporterName
                            Catch ex As Exception

                            End Try
                            Try
                                obBill.transDocNo = transDocNo
                            Catch ex As Exception

                            End Try
                            Try
                                obBill.transDocDate = transDocDate
                            Catch ex As Exception

                            End Try
                            Try
                                obBill.VehicleNo = vehicleno
                            Catch ex As Exception

                            End Try
                            Try
                                obBill.VehicleType = VehicleType
                            Catch ex As Exception

                            End Try
                            Try
                                obBill.mainHsnCode = mainHsnCode
                            Catch ex As Exception

                            End Try
                            obBill.ItemList = itemlst
                            billList.Add(obBill)
                        Next
                    End If
                    rootObject.BillLists = billList
                    Dim js As New JavaScriptSerializer

                    Dim str = js.Serialize(rootObject)

                    If MsgBox("Do you want to save JSON file?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        Dim strFileName As String = "EWayBill"
                        Dim exists As Boolean = Directory.Exists("C:\RALNEZOData\EwayBillJSON")
                        If Not exists Then
                            Directory.CreateDirectory("C:\RALNEZOData\EwayBillJSON")
                        End If
                        File.WriteAllText("C:\RALNEZOData\EwayBillJSON\" & strFileName & ".json", str)
                        MsgBox("JSON Saved Successfuly to   " & "C:\RALNEZOData\EwayBillJSON\" & strFileName & ".json" & " ..", MsgBoxStyle.Information)
                    End If

                ElseIf TrType = "Save" Then

                    ' Same request as the ERP Save branch. An empty Url makes WebRequest.Create
                    ' throw, and the error reaches the outer Catch.
                    Dim httpWebRequest = DirectCast(WebRequest.Create(Url), HttpWebRequest)
                    httpWebRequest.Method = "POST"
                    httpWebRequest.Headers.Add("client_Id", "'" & gtclient_Id & "'")
                    httpWebRequest.Headers.Add("client_Secret", "'" & gtclient_Secret & "'")
                    httpWebRequest.Headers.Add("GSTIN", "'" & gtGSTIN & "'")

                    Dim json As String =
                        "{""path"": ""/Backups""}"
                    httpWebRequest.ContentType = "application/json"

                    Dim data As [Byte]() = System.Text.Encoding.ASCII.GetBytes(json)
                    httpWebRequest.ContentLength = data.Length


                    Dim stream As Stream = httpWebRequest.GetRequestStream()
                    stream.Write(data, 0, data.Length)
                    stream.Close()
                    Dim response = DirectCast(httpWebRequest.GetResponse(), HttpWebResponse)
                    Debug.Print(response.StatusDescription)

                    Dim responseStream As Stream = response.GetResponseStream()
                    Dim reader = New StreamReader(responseStream)
                    Dim sResponse As String = reader.ReadToEnd()

                    MsgBox(sResponse)

                    reader.Close()
                    responseStream.Close()
                    response.Close()

                End If

            End If

        Catch ex As Exception
            ' Shows only the exception message and returns from Main. A failure raised before the
            ' save prompt therefore leaves no JSON file behind.
            MsgBox(ex.Message, MsgBoxStyle.Information)
        End Try

    End Sub

    Public Enum EnumSubType
        enumSTNone = 0      'None
        enumSTSupply = 1      'Supplies
        enumSTImport = 2      'Import
        enumSTExport = 3      'Export
        enumSTJobWork = 4      'For Job Work
        enumSTForOwnUse = 5      'For Own Use
        enumSTJobRetrnWork = 6      'Job work Returns
        enumSTSalesReturn = 7      'Sales Return
        enumSTOthers = 8      'Others
        enumSTSKD = 9      'SKD/CKD
        enumSTLineSales = 10     'Line Sales
        enumSTReceiptNotKnow = 11     'Recipient Not Known
        enumSTExhibitionOrFairs = 12    'Exhibition or Fairs
    End Enum
    Public Enum EnumDocType
        enumDTNone = 0      'None
        enumDTTaxInvoice = 1      'Tax Invoice
        enumDTBillOfSupply = 2      'Bill of Supply
        enumDTBillOfEntry = 3       'Bill of Entry
        enumDTDeliveryChellan = 4       'Delivery Chellan
        enumDTOthers = 5       'Others
    End Enum
    ''' <summary>
    ''' Main writes enumTRTRegular into BillList.TransType, so its numeric value 1 appears in the
    ''' JSON.
    ''' </summary>
    Public Enum EnumTransType
        enumTRTNone = 0      'None
        enumTRTRegular = 1       'Regular
        enumTRTBillToshipto = 2       'Bill To - Ship To
        enumTRTBillfromDispatchFrom = 3       'Bill From - Dispatch From
        enumTRTCmbination = 4      'Combination of 2 and 3
    End Enum
    Public Enum EnumTransMode
        enumTMNone = 0       'None
        enumTMRoad = 1       'Road
        enumTMRail = 2       'Rail
        enumTMAir = 3       'Air
        enumTMship = 4       'Ship
    End Enum
    Public Enum EnumVehicleType
        enumVTNone = 0       'None
        enumVTRegular = 1       'Regular
        enumVTODC = 2       'ODC
    End Enum
    ''' <summary>
    ''' Written into EWayBillJSONTags.version by both Generate branches, so it is the version value
    ''' of every generated JSON.
    ''' </summary>
    Public Const EWBVersion As String = "1.0.1020"

    ''' <summary>
    ''' Takes an EnumDocType value and returns "R" for enumDTTaxInvoice, "O" for enumDTBillOfSupply
    ''' and an empty string for any other value.
    ''' </summary>
    Public Function getVehType(ByVal iVehicleType As Module1.EnumDocType) As String
        Dim vehtype As String = ""
        Try
            If iVehicleType = Module1.EnumDocType.enumDTTaxInvoice Then
                vehtype = "R"
            ElseIf iVehicleType = Module1.EnumDocType.enumDTBillOfSupply Then
                vehtype = "O"
            End If
        Catch ex As Exception

        End Try
        Return vehtype
    End Function



    ''' <summary>
    ''' Maps each EnumDocType member to its three-letter code; enumDTNone or a value outside the
    ''' enum gives an empty string.
    ''' </summary>
    Public Function getDocType(ByVal iDocType As Module1.EnumDocType) As String
        Dim docType As String = ""
        Try
            If iDocType = Module1.EnumDocType.enumDTTaxInvoice Then
                docType = "INV"
            ElseIf iDocType = Module1.EnumDocType.enumDTBillOfSupply Then
                docType = "BIL"
            ElseIf iDocType = Module1.EnumDocType.enumDTBillOfEntry Then
                docType = "BOE"
            ElseIf iDocType = Module1.EnumDocType.enumDTDeliveryChellan Then
                docType = "CHL"
            ElseIf iDocType = Module1.EnumDocType.enumDTOthers Then
                docType = "OTH"
            End If
        Catch ex As Exception

        End Try
        Return docType
    End Function

    ''' <summary>
    ''' Root of the serialized JSON: the version plus the bill list, which Main replaces with the
    ''' list it builds.
    ''' </summary>
    Public Class EWayBillJSONTags

        Public version As String
        Public BillLists As New List(Of BillList)

    End Class

    ''' <summary>
    ''' One e-way bill. Each public field is serialized under its name, so renaming a field changes
    ''' its JSON key. Integer and Decimal fields serialize as 0 when Main never sets them, and
    ''' String fields as null.
    ''' </summary>
    Public Class BillList
        Public UserGSTIN As String
        Public SupplyType As String
        Public SubSupplyType As Integer
        Public DocType As String
        Public DocNo As String
        Public DocDate As String
        Public TransType As Integer

        Public FromGSTIN As String
        Public FromTrdName As String
        Public FromAddr1 As String
        Public FromAddr2 As String
        Public FromPlace As String
        ''' <summary>
        ''' Pincodes are Integer here, so Main converts the pincode text from the database when it
        ''' assigns them.
        ''' </summary>
        Public FromPincode As Integer
        Public FromStatecode As String
        Public ActualFromStatecode As String

        Public toGstin As String
        Public toAddr1 As String
        Public toAddr2 As String
        Public toPlace As String
        Public toPincode As Integer
        Public toStatecode As String
        Public ActualToStateCode As String

        Public totalValue As Decimal
        Public CGSTValue As Decimal
        Public SGSTValue As Decimal
        Public IGSTValue As Decimal
        Public CessValue As Decimal
        Public TotNonAdvolVal As Decimal
        Public OthVal As Decimal

        Public totInvValue As Decimal
        Public transMode As Integer
        Public tranDistance As Integer
        Public transporterName As String
        Public transporterId As String
        Public transDocNo As String
        Public transDocDate As String
        Public VehicleNo As String
        Public VehicleType As String
        Public mainHsnCode As Integer
        Public ItemList As New List(Of itemlist)

    End Class
    ''' <summary>
    ''' One line item. HsnCode is Long and quantity is Integer, so a fractional quantity cannot be
    ''' stored and fails when converted in Main.
    ''' </summary>
    Public Class itemlist

        Public ItemNo As Integer
        Public ProductName As String
        Public ProductDesc As String
        Public HsnCode As Long
        Public quantity As Integer
        Public qtyUnit As String
        Public taxableAmout As Decimal
        Public sgstRate As Decimal
        Public cgstRate As Decimal
        Public igstRate As Decimal
        Public cessRate As Decimal
        Public cessNnAdvol As Decimal
    End Class

    ''' <summary>
    ''' Opens a new connection on every call, loads all rows into a fresh DataTable and returns it.
    ''' The Using block disposes the connection even when the query throws, and a SqlException
    ''' passes up to Main's outer Catch. The function has no As clause, so it returns Object and
    ''' callers rely on implicit conversion back to DataTable.
    ''' </summary>
    Public Function getDt(strcon As String, strcmd As String)
        Using con As New SqlConnection(strcon)
            Dim cmd As New SqlCommand(strcmd, con)
            cmd.Connection.Open()
            Dim dr As SqlDataReader = cmd.ExecuteReader
            Dim dt As New DataTable
            ' DataTable.Load reads the reader to the end, so the table is complete before the
            ' connection closes.
            dt.Load(dr)
            con.Close()
            Return dt
        End Using
    End Function

End Module
