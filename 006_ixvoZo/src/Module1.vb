' Builds one JSON e-invoice document from SQL Server records, or stores a returned IRN result
' against a sales row, depending on markers in the command line. Main splits the command text on
' "!" and then either runs one of its own branches or hands the array to stdjson or projson. Every
' build path fills a single EInvoiceRoot graph: it reads a header row, then runs nested readers
' for the company, ledger, item and hsncode data, each on its own connection. The result is
' serialized, wrapped as a one-element JSON array and written through ClsFileOperation to a fixed
' folder on the C drive, and that folder is then opened. The update paths deserialize an IRNClass
' from one field and run a single UPDATE keyed by another field.
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.IO

Module Module1
    ''' <summary>
    ''' Transaction block of the output. Every build path sets the first three properties to the
    ''' same fixed text. RegRev and EcmGstin are never assigned in this module, so they always
    ''' serialize as null.
    ''' </summary>
    Public Class TranDtls
        Public Property TaxSch As String
        Public Property SupTyp As String
        Public Property IgstOnIntra As String
        Public Property RegRev As Object
        Public Property EcmGstin As Object
    End Class

    ''' <summary>
    ''' Document type, number and date. Typ is a fixed code chosen by the branch that runs, and Dt
    ''' holds text produced with a day/month/year pattern.
    ''' </summary>
    Public Class DocDtls
        Public Property Typ As String
        Public Property No As String
        Public Property Dt As String
    End Class

    ''' <summary>
    ''' Filled from tblcompanyMaster. Properties typed Object stay Nothing unless a branch assigns
    ''' them, so TrdNm and Addr2 always serialize as null, and Ph and Em do so when the stored text
    ''' is blank.
    ''' </summary>
    Public Class SellerDtls
        Public Property Gstin As String
        Public Property LglNm As String
        Public Property TrdNm As Object
        Public Property Addr1 As String
        Public Property Addr2 As Object
        Public Property Loc As String
        Public Property Pin As Integer
        Public Property Stcd As String
        Public Property Ph As Object
        Public Property Em As Object
    End Class

    ''' <summary>
    ''' Filled partly from the sales or journal header (Gstin, LglNm, Pos) and partly from the
    ''' tblLedger row found by the header's LedgerId. Pin is Long here but Integer on the seller.
    ''' </summary>
    Public Class BuyerDtls
        Public Property Gstin As String
        Public Property LglNm As String
        Public Property TrdNm As Object
        Public Property Pos As String
        Public Property Addr1 As String
        Public Property Addr2 As Object
        Public Property Loc As String
        Public Property Pin As Long
        Public Property Stcd As String
        Public Property Ph As Object
        Public Property Em As Object
    End Class

    ''' <summary>
    ''' Header totals. Each value is produced by Format(..., "0.00") and converted back to Double on
    ''' assignment, so it carries at most two decimals.
    ''' </summary>
    Public Class ValDtls
        Public Property AssVal As Double
        Public Property IgstVal As Double
        Public Property CgstVal As Double
        Public Property SgstVal As Double
        Public Property CesVal As Double
        Public Property StCesVal As Double
        Public Property Discount As Double
        Public Property OthChrg As Double
        Public Property RndOffAmt As Double
        Public Property TotInvVal As Double
    End Class

    ''' <summary>
    ''' One line of the item list. A single instance is filled from each qualifying detail row,
    ''' added to the root, and then replaced by a new instance.
    ''' </summary>
    Public Class ItemList
        Public Property SlNo As String
        Public Property PrdDesc As String
        Public Property IsServc As String
        Public Property HsnCd As String
        Public Property Qty As Double
        Public Property Unit As String
        Public Property UnitPrice As Double
        Public Property TotAmt As Double
        Public Property Discount As Double
        Public Property PreTaxVal As Double
        Public Property AssAmt As Double
        Public Property GstRt As Double
        Public Property IgstAmt As Double
        Public Property CgstAmt As Double
        Public Property SgstAmt As Double
        Public Property CesRt As Double
        Public Property CesAmt As Double
        Public Property CesNonAdvlAmt As Double
        Public Property StateCesRt As Double
        Public Property StateCesAmt As Double
        Public Property StateCesNonAdvlAmt As Double
        Public Property OthChrg As Double
        Public Property TotItemVal As Double
    End Class

    ''' <summary>
    ''' Root of the serialized document. Each run builds one instance, serializes it alone and wraps
    ''' it in square brackets.
    ''' </summary>
    Public Class EInvoiceRoot
        Public Property Version As String
        Public Property TranDtls As TranDtls
        Public Property DocDtls As DocDtls
        Public Property SellerDtls As SellerDtls
        Public Property BuyerDtls As BuyerDtls
        Public Property ValDtls As ValDtls
        ''' <summary>
        ''' Starts empty from the constructor and gains one entry for each detail row that has a
        ''' non-empty ItemName.
        ''' </summary>
        Public Property ItemList As List(Of ItemList)

        ''' <summary>
        ''' Every nested object is created up front, so the branches can assign nested properties
        ''' directly. Without this, the first TranDtls assignment would throw a
        ''' NullReferenceException. Version is fixed here and never changed later.
        ''' </summary>
        Public Sub New()
            Me.Version = "1.1"
            Me.TranDtls = New TranDtls()
            Me.DocDtls = New DocDtls()
            Me.SellerDtls = New SellerDtls()
            Me.BuyerDtls = New BuyerDtls()
            Me.ValDtls = New ValDtls()
            Me.ItemList = New List(Of ItemList)()
        End Sub
    End Class

    ''' <summary>
    ''' Entry point that routes the command text. Because stdjson and projson are called inside this
    ''' Try, any exception they throw also ends in the message box at the bottom.
    ''' </summary>
    Sub Main()
        Try

            ' The list only ever holds one root, at index 0, and only that item is serialized.
            Dim EInvoiceRoot As List(Of EInvoiceRoot) = New List(Of EInvoiceRoot)()


            ' Shared by the item loop of whichever branch runs. Each add is followed by a fresh
            ' New, which keeps the list entries distinct.
            Dim ItemList As ItemList = New ItemList

            Dim CommandLine As String = Command()
            ' Each tilde becomes a space before the split on "!", so a field such as the
            ' connection string can carry spaces written as tildes. No field can contain a literal
            ' "!", because it would be cut in two. Fields(0) is always the connection string.
            Dim Fields As String() = Split(CommandLine.Replace("~", " "), "!")

            ' Routing reads from the end of the array. A second-to-last "STD" is checked first,
            ' then a last "PRO", and only then does the last field pick one of this module's own
            ' branches. For example, "conn!123!S!STD!S" has UBound 4 and Fields(3) = "STD", so
            ' stdjson runs. With fewer than two fields, UBound - 1 is negative and the lookup
            ' throws, ending in the catch below.
            If Fields(UBound(Fields) - 1) = "STD" Then
                stdjson(Fields)
            ElseIf Fields(UBound(Fields)) = "PRO" Then
                projson(Fields)

            Else


                ' A last field of "S" leads to a choice made by the third-from-last field. For
                ' example, "conn!123!S!N!S" builds invoice 123. Any other value in that position,
                ' with result JSON in Fields(1) and the invoice id in Fields(2), stores that
                ' result instead.
                If Fields(UBound(Fields)) = "S" Then

                    If Fields(UBound(Fields) - 2) = "S" Then

                        EInvoiceRoot.Add(New ixvoZo.EInvoiceRoot())
                        ' The outer connection stays open while its reader walks TBLSALES. Every
                        ' nested query below opens its own SqlConnection on the same string,
                        ' because a connection without multiple active result sets allows only one
                        ' open reader at a time.
                        Dim sqlconnection = New SqlConnection(Fields(0))
                        sqlconnection.Open()
                        Dim sqlcommand As SqlCommand = New SqlCommand("Select *  from TBLSALES  where  INVID = @INVID", sqlconnection)
                        sqlcommand.Parameters.AddWithValue("@INVID", Fields(1))
                        Dim sqlReader As SqlDataReader = sqlcommand.ExecuteReader

                        ' Normally one row matches. If several match, header fields are
                        ' overwritten by the last row while items from every row are appended. If
                        ' none match, the root serializes with its defaults: null text, zero
                        ' amounts and an empty item list.
                        While sqlReader.Read
                            EInvoiceRoot.Item(0).TranDtls.TaxSch = "GST"
                            EInvoiceRoot.Item(0).TranDtls.SupTyp = "B2B"
                            EInvoiceRoot.Item(0).TranDtls.IgstOnIntra = "N"

                            EInvoiceRoot.Item(0).DocDtls.Typ = "INV"
                            EInvoiceRoot.Item(0).DocDtls.No = sqlReader("INVNO")
                            ' In a .NET custom format "/" is the culture's date separator, so on a
                            ' culture that uses "-" the text comes out with dashes. The Replace
                            ' turns them back into slashes.
                            EInvoiceRoot.Item(0).DocDtls.Dt = Replace(CDate(sqlReader("INVDATE")).ToString("dd/MM/yyyy"), "-", "/")

                            ' These assignments convert raw column values to String through late
                            ' binding. A DBNull in any of them throws an InvalidCastException and
                            ' aborts the run through the catch in Main.
                            EInvoiceRoot.Item(0).BuyerDtls.Gstin = sqlReader("PARTYGSTIN")
                            EInvoiceRoot.Item(0).BuyerDtls.LglNm = sqlReader("Party")

                            ' Seller details come from tblcompanyMaster with no filter, so if it
                            ' has several rows the last one wins. The lookup is repeated for each
                            ' header row.
                            Dim sqlconnection2 = New SqlConnection(Fields(0))
                            sqlconnection2.Open()
                            Dim sqlcommand2 As SqlCommand = New SqlCommand("Select *  from tblcompanyMaster ", sqlconnection2)
                            Dim sqlReader2 As SqlDataReader = sqlcommand2.ExecuteReader
                            While sqlReader2.Read
                                EInvoiceRoot.Item(0).SellerDtls.Gstin = sqlReader2("kgst")
                                EInvoiceRoot.Item(0).SellerDtls.LglNm = sqlReader2("CompanyName")
                                ' Line breaks become commas so the address stays on one line. On
                                ' Windows, Environment.NewLine equals vbCrLf, so a lone line feed
                                ' is left unchanged.
                                EInvoiceRoot.Item(0).SellerDtls.Addr1 = sqlReader2("Address").ToString().Replace(Environment.NewLine, ",").Replace(vbCrLf, ",")
                                EInvoiceRoot.Item(0).SellerDtls.Loc = sqlReader2("City")
                                ' Val reads the leading number and skips spaces: "123 456" gives
                                ' 123456, and text with no leading digits gives 0. CInt then fits
                                ' the result into the Integer property.
                                EInvoiceRoot.Item(0).SellerDtls.Pin = CInt(Val(sqlReader2("PostalCode")))
                                ' Keeps the text after the first " - " separator; for example,
                                ' "Name - 07" gives "07". A value with no separator splits into
                                ' one element, so index 1 throws.
                                EInvoiceRoot.Item(0).SellerDtls.Stcd = Split(sqlReader2("StateOrProvince"), " - ")(1)
                                ' Phone and e-mail are set only when the trimmed value is
                                ' non-blank. Otherwise they stay Nothing and serialize as null
                                ' rather than as an empty string.
                                If Trim(sqlReader2("PhoneNumber")) <> "" Then
                                    EInvoiceRoot.Item(0).SellerDtls.Ph = sqlReader2("PhoneNumber")
                                End If
                                If Trim(sqlReader2("Email_Id")) <> "" Then
                                    EInvoiceRoot.Item(0).SellerDtls.Em = sqlReader2("Email_Id")
                                End If
                            End While
                            ' Closing here releases the nested connection before the next lookup
                            ' opens its own. The outer reader is still on its row, so sqlReader
                            ' values remain readable below.
                            sqlconnection2.Close()
                            ' Pos comes from the sales header, while Stcd below comes from the
                            ' ledger row, so the two can differ.
                            EInvoiceRoot.Item(0).BuyerDtls.Pos = sqlReader("stateid")
                            Dim sqlconnection3 = New SqlConnection(Fields(0))
                            sqlconnection3.Open()
                            ' The CASE column replaces an empty or null emailaddress with a fixed
                            ' placeholder, so emailaddress1 is never blank. If no ledger row
                            ' matches LedgerId, the buyer address, location, pin, state, phone and
                            ' e-mail stay unset.
                            Dim sqlcommand3 As SqlCommand = New SqlCommand("Select * ,case when emailaddress ='' then 'test@gmail.com'  when emailaddress is null then 'test@gmail.com' else emailaddress end AS emailaddress1  from tblLedger  where  Lid = @Lid", sqlconnection3)
                            sqlcommand3.Parameters.AddWithValue("@Lid", sqlReader("LedgerId"))
                            Dim sqlReader3 As SqlDataReader = sqlcommand3.ExecuteReader
                            While sqlReader3.Read
                                EInvoiceRoot.Item(0).BuyerDtls.Addr1 = Replace(Replace(sqlReader3("address"), Environment.NewLine, ","), vbCrLf, ",")
                                ' Unlike the pin, state and e-mail below, this assignment is not
                                ' wrapped in a Try, so a DBNull Area throws.
                                EInvoiceRoot.Item(0).BuyerDtls.Loc = sqlReader3("Area")


                                ' Each Try guards one conversion. A pincode that cannot become a
                                ' Long, such as DBNull or non-numeric text, gives 0 instead of
                                ' aborting the run.
                                Try

                                    EInvoiceRoot.Item(0).BuyerDtls.Pin = sqlReader3("Pincode")
                                Catch ex As Exception
                                    EInvoiceRoot.Item(0).BuyerDtls.Pin = 0
                                End Try
                                ' If the ledger stateid fails to convert, the value falls back to
                                ' 32, which becomes the text "32" in the String property.
                                Try
                                    EInvoiceRoot.Item(0).BuyerDtls.Stcd = sqlReader3("stateid")
                                Catch ex As Exception
                                    EInvoiceRoot.Item(0).BuyerDtls.Stcd = 32
                                End Try
                                ' MobileNo is copied into an Object property without conversion,
                                ' so a DBNull value is kept rather than throwing.
                                EInvoiceRoot.Item(0).BuyerDtls.Ph = sqlReader3("MobileNo")
                                ' The query's placeholder already covers empty and null addresses.
                                ' This catch gives an empty string only if reading the column
                                ' itself fails.
                                Try

                                    EInvoiceRoot.Item(0).BuyerDtls.Em = sqlReader3("emailaddress1")

                                Catch ex As Exception
                                    EInvoiceRoot.Item(0).BuyerDtls.Em = ""
                                End Try

                            End While
                            sqlconnection3.Close()
                            ' Each Format call rounds to two decimals, and the text converts back
                            ' to Double. The assessable value is gross minus the item discount
                            ' total; for example, 1000 - 50 gives 950.00.
                            EInvoiceRoot.Item(0).ValDtls.AssVal = Format(Val(sqlReader("GrossAmt")) - (Val(sqlReader("ItemDiscountTotal"))), "0.00")
                            EInvoiceRoot.Item(0).ValDtls.IgstVal = Format(Val(sqlReader("IGSTTotal")), "0.00")
                            EInvoiceRoot.Item(0).ValDtls.CgstVal = Format(Val(sqlReader("CGSTTotal")), "0.00")
                            EInvoiceRoot.Item(0).ValDtls.SgstVal = Format(Val(sqlReader("CGSTTotal")), "0.00")
                            EInvoiceRoot.Item(0).ValDtls.CesVal = Format(Val(sqlReader("Cessontax")), "0.00")
                            EInvoiceRoot.Item(0).ValDtls.StCesVal = Format(Val(sqlReader("Floodcesstot")), "0.00")
                            EInvoiceRoot.Item(0).ValDtls.Discount = 0
                            ' ToString before Val turns a DBNull into an empty string, which Val
                            ' reads as 0, so a missing other-expense amount counts as zero.
                            EInvoiceRoot.Item(0).ValDtls.OthChrg = Format(Val(sqlReader("otherexpense").ToString()), "0.00")
                            EInvoiceRoot.Item(0).ValDtls.RndOffAmt = Format(Val(sqlReader("roundoff")), "0.00")
                            ' Billamt and the numeric other expense are added through late binding
                            ' before Val and Format; for example, 1180 + 20 gives 1200.00.
                            EInvoiceRoot.Item(0).ValDtls.TotInvVal = Format(Val(sqlReader("Billamt") + Val(sqlReader("otherexpense").ToString())), "0.00")


                            ' Detail rows join tblsalesitem to tblitemmaster on Itemid and are
                            ' ordered by slno, so items enter the list in serial order. This
                            ' reader stays open while each item's hsncode lookup opens a further
                            ' connection.
                            Dim sqlconnection4 = New SqlConnection(Fields(0))
                            sqlconnection4.Open()
                            Dim sqlcommand4 As SqlCommand = New SqlCommand("Select *  from tblsalesitem , tblitemmaster   where tblitemmaster.Itemid = tblsalesitem.Itemid  and   invid = @invid order by slno ", sqlconnection4)
                            sqlcommand4.Parameters.AddWithValue("@invid", sqlReader("Invid"))
                            Dim sqlReader4 As SqlDataReader = sqlcommand4.ExecuteReader
                            While sqlReader4.Read
                                ' Rows with an empty ItemName are skipped entirely. The remaining
                                ' rows keep their stored Slno, so gaps in numbering can appear.
                                If sqlReader4("ItemName") <> "" Then


                                    ItemList.SlNo = CStr(sqlReader4("Slno"))
                                    ItemList.PrdDesc = CStr(sqlReader4("ItemName"))
                                    ' InStr compares case-sensitively under the default binary
                                    ' compare, so only a ProductType containing upper-case "STOCK"
                                    ' marks the line as "N". Anything else, including an empty
                                    ' type, gives "Y".
                                    If InStr(1, CStr(sqlReader4("ProductType")), "STOCK") > 0 Then
                                        ItemList.IsServc = "N"
                                    Else
                                        ItemList.IsServc = "Y"
                                    End If
                                    ' One hsncode row is expected. With none, HsnCd stays Nothing
                                    ' and serializes as null; with several, the last row wins.
                                    Dim sqlconnection6 = New SqlConnection(Fields(0))
                                    sqlconnection6.Open()
                                    Dim sqlcommand6 As SqlCommand = New SqlCommand("Select hsncode  from tblhsncode  where hsnid = @hsnid", sqlconnection6)
                                    sqlcommand6.Parameters.AddWithValue("@hsnid", sqlReader4("hsnid"))
                                    Dim sqlReader6 As SqlDataReader = sqlcommand6.ExecuteReader
                                    While sqlReader6.Read
                                        ItemList.HsnCd = sqlReader6("hsncode")
                                    End While
                                    sqlconnection6.Close()
                                    ItemList.Qty = Val(sqlReader4("QTY"))
                                    ' Keeps the text before the first dash; for example,
                                    ' "BOX-Boxes" gives "BOX". A unit without a dash is used
                                    ' whole.
                                    If sqlReader4("unit").ToString().Contains("-") Then
                                        ItemList.Unit = Mid(sqlReader4("unit"), 1, InStr(sqlReader4("unit"), "-") - 1)
                                    Else
                                        ItemList.Unit = sqlReader4("unit")
                                    End If

                                    ' Unit price is rebuilt as the rate plus both discount
                                    ' columns; for example, 90 + 10 + 0 gives 100.00.
                                    ItemList.UnitPrice = Format(Val(CDec(Val(sqlReader4("rate")) + Val(sqlReader4("itemdiscount")) + Val(sqlReader4("discount")))), "0.00")
                                    ' For a rate-inclusive row, the gross amount is the taxable
                                    ' amount plus the item discount; for example, 900 + 100 gives
                                    ' 1000.00. Otherwise the stored Amount is used unchanged.
                                    If Val(sqlReader4("Rateinclusive")) = 1 Then
                                        ItemList.TotAmt = Format(Val(sqlReader4("ItaxableAmount")) + Val(sqlReader4("ItemDiscount")), "0.00")
                                    Else
                                        ItemList.TotAmt = Format(Val(sqlReader4("Amount")), "0.00")
                                    End If
                                    ' The line discount sums the same two discount columns that
                                    ' UnitPrice added back.
                                    ItemList.Discount = Format(Val(sqlReader4("ItemDiscount")) + Val(sqlReader4("discount")), "0.00")
                                    ItemList.PreTaxVal = 0
                                    ItemList.AssAmt = Format(Val(sqlReader4("ItaxableAmount")), "0.00")
                                    ' GstRt and CesRt take Val of the column directly, without the
                                    ' two-decimal Format applied to the amounts.
                                    ItemList.GstRt = Val(sqlReader4("Taxper"))
                                    ItemList.IgstAmt = Format(Val(sqlReader4("IGSTTAXAMT")), "0.00")
                                    ItemList.CgstAmt = Format(Val(sqlReader4("CGSTTAXAMT")), "0.00")
                                    ItemList.SgstAmt = Format(Val(sqlReader4("SGSTTAXAMT")), "0.00")
                                    ItemList.CesRt = Val(sqlReader4("IcessPer"))
                                    ItemList.CesAmt = Format(Val(sqlReader4("Icessontax")), "0.00")
                                    ' CesNonAdvlAmt is icompcessqty times quantity; for example,
                                    ' 2.5 * 4 gives 10.00.
                                    ItemList.CesNonAdvlAmt = Format(Val(sqlReader4("icompcessqty")) * Val(sqlReader4("qty")), "0.00")
                                    ItemList.StateCesRt = Format(Val(sqlReader4("Ifloodcessper")), "0.00")
                                    ItemList.StateCesAmt = Format(Val(sqlReader4("IfloodcessAmt")), "0.00")
                                    ' PreTaxVal, StateCesNonAdvlAmt and OthChrg are fixed at zero
                                    ' on every item in this branch, whatever the row holds.
                                    ItemList.StateCesNonAdvlAmt = 0
                                    ItemList.OthChrg = 0
                                    ItemList.TotItemVal = Format(Val(sqlReader4("InetAmount")), "0.00")
                                    ' The filled instance is added and then replaced by a new one.
                                    ' Without the New, every list entry would reference one
                                    ' object, and all entries would show the last row's values.
                                    EInvoiceRoot(0).ItemList.Add(ItemList)
                                    ItemList = New ItemList

                                End If
                            End While
                            sqlconnection4.Close()


                        End While


                        sqlconnection.Close()

                        ' Serializing item 0 yields a JSON object. The brackets added below turn
                        ' the file content into a JSON array holding that one object.
                        Dim JSONString As String = JsonConvert.SerializeObject(EInvoiceRoot(0))
                        If JSONString <> "" Then

                            JSONString = "[" & JSONString & "]"


                            Dim ClsFileOperation1 As ClsFileOperation = New ClsFileOperation
                            ' A failure to create the folder is swallowed here. It surfaces
                            ' instead when the write fails inside FileOperation, which reports it
                            ' in its own message box.
                            Try
                                If Directory.Exists("C:\RALNEZOData\EInvoice") = False Then
                                    Directory.CreateDirectory("C:\RALNEZOData\EInvoice")
                                End If
                            Catch ex As Exception

                            End Try


                            ' The file name is the current time in the culture's default format,
                            ' with slashes, backslashes, colons, dashes and spaces removed; a
                            ' dd/MM/yyyy HH:mm:ss format, for example, yields fourteen digits. Two
                            ' runs in the same second produce the same name, and because append is
                            ' off, the second write replaces the first.
                            ClsFileOperation1.FileOperation("C:\RALNEZOData\EInvoice\EInvoice" + Now().ToString().Replace("/", "").Replace("\", "").Replace(":", "").Replace("-", "").Replace(" ", "") + ".json", False, JSONString)
                            ' Opens the output folder through the shell after the write call
                            ' returns. This happens even if FileOperation reported an error, since
                            ' that method does not rethrow.
                            Process.Start("C:\RALNEZOData\EInvoice")
                        Else
                            MsgBox("JSON creation failed", MsgBoxStyle.Information)
                        End If
                    Else


                        ' Update path. Fields(1) holds the result JSON and Fields(2) the invoice
                        ' id. The JSON cannot contain "!", and any tilde in it has already become
                        ' a space.
                        Dim sqlconnection = New SqlConnection(Fields(0))
                        sqlconnection.Open()
                        Dim IRNClass As List(Of IRNClass) = New List(Of IRNClass)()


                        ' The placeholder added first is replaced at once by the object
                        ' deserialized from Fields(1). Only item 0 is used.
                        IRNClass.Add(New IRNClass)
                        IRNClass.Item(0) = JsonConvert.DeserializeObject(Of IRNClass)(Fields(1))
                        Dim cmd As SqlCommand = New SqlCommand("Update tblsales set IRN = @IRN , ACKNO = @ACKNO , ACKDATE = @ACKDATE  where  invid = @invid", sqlconnection)
                        ' If() substitutes an empty string for any property missing from the JSON,
                        ' so absent values are written as empty text rather than NULL.
                        cmd.Parameters.AddWithValue("@IRN", If(IRNClass.Item(0).IRNNo, ""))
                        cmd.Parameters.AddWithValue("@ACKNO", If(IRNClass.Item(0).ACKNO, ""))
                        cmd.Parameters.AddWithValue("@ACKDATE", If(IRNClass.Item(0).ACKDATE, ""))
                        cmd.Parameters.AddWithValue("@invid", Fields(2))
                        cmd.Connection = sqlconnection

                        ' ExecuteReader runs the UPDATE. No row count is checked, so an unknown
                        ' invid changes nothing and the message below still appears.
                        cmd.ExecuteReader()

                        sqlconnection.Close()
                        ' Shows the IRNNo that was stored; the box is blank if the JSON had none.
                        MsgBox(IRNClass.Item(0).IRNNo)
                    End If
                Else


                    ' Credit-note path, reached when the last field is neither "S" nor "PRO" and
                    ' the second-to-last field is not "STD"; for example, "conn!123!C". It reads
                    ' TBLSALES exactly like the invoice branch above. It differs only in
                    ' DocDtls.Typ being "CRN" and in taking StateCesRt through Val without Format.
                    EInvoiceRoot.Add(New ixvoZo.EInvoiceRoot())
                    Dim sqlconnection = New SqlConnection(Fields(0))
                    sqlconnection.Open()
                    Dim sqlcommand As SqlCommand = New SqlCommand("Select *  from TBLSALES  where  INVID = @INVID", sqlconnection)
                    sqlcommand.Parameters.AddWithValue("@INVID", Fields(1))
                    Dim sqlReader As SqlDataReader = sqlcommand.ExecuteReader

                    While sqlReader.Read
                        EInvoiceRoot.Item(0).TranDtls.TaxSch = "GST"
                        EInvoiceRoot.Item(0).TranDtls.SupTyp = "B2B"
                        EInvoiceRoot.Item(0).TranDtls.IgstOnIntra = "N"

                        EInvoiceRoot.Item(0).DocDtls.Typ = "CRN"
                        EInvoiceRoot.Item(0).DocDtls.No = sqlReader("INVNO")
                        EInvoiceRoot.Item(0).DocDtls.Dt = Replace(CDate(sqlReader("INVDATE")).ToString("dd/MM/yyyy"), "-", "/")

                        EInvoiceRoot.Item(0).BuyerDtls.Gstin = sqlReader("PARTYGSTIN")
                        EInvoiceRoot.Item(0).BuyerDtls.LglNm = sqlReader("Party")

                        Dim sqlconnection2 = New SqlConnection(Fields(0))
                        sqlconnection2.Open()
                        Dim sqlcommand2 As SqlCommand = New SqlCommand("Select *  from tblcompanyMaster ", sqlconnection2)
                        Dim sqlReader2 As SqlDataReader = sqlcommand2.ExecuteReader
                        While sqlReader2.Read
                            EInvoiceRoot.Item(0).SellerDtls.Gstin = sqlReader2("kgst")
                            EInvoiceRoot.Item(0).SellerDtls.LglNm = sqlReader2("CompanyName")
                            EInvoiceRoot.Item(0).SellerDtls.Addr1 = sqlReader2("Address").ToString().Replace(Environment.NewLine, ",").Replace(vbCrLf, ",")
                            EInvoiceRoot.Item(0).SellerDtls.Loc = sqlReader2("City")
                            EInvoiceRoot.Item(0).SellerDtls.Pin = CInt(Val(sqlReader2("PostalCode")))
                            EInvoiceRoot.Item(0).SellerDtls.Stcd = Split(sqlReader2("StateOrProvince"), " - ")(1)
                            If Trim(sqlReader2("PhoneNumber")) <> "" Then
                                EInvoiceRoot.Item(0).SellerDtls.Ph = sqlReader2("PhoneNumber")
                            End If
                            If Trim(sqlReader2("Email_Id")) <> "" Then
                                EInvoiceRoot.Item(0).SellerDtls.Em = sqlReader2("Email_Id")
                            End If
                        End While
                        sqlconnection2.Close()
                        EInvoiceRoot.Item(0).BuyerDtls.Pos = sqlReader("stateid")
                        Dim sqlconnection3 = New SqlConnection(Fields(0))
                        sqlconnection3.Open()
                        Dim sqlcommand3 As SqlCommand = New SqlCommand("Select * ,case when emailaddress ='' then 'test@gmail.com'  when emailaddress is null then 'test@gmail.com' else emailaddress end AS emailaddress1  from tblLedger  where  Lid = @Lid", sqlconnection3)
                        sqlcommand3.Parameters.AddWithValue("@Lid", sqlReader("LedgerId"))
                        Dim sqlReader3 As SqlDataReader = sqlcommand3.ExecuteReader
                        While sqlReader3.Read
                            EInvoiceRoot.Item(0).BuyerDtls.Addr1 = Replace(Replace(sqlReader3("address"), Environment.NewLine, ","), vbCrLf, ",")
                            EInvoiceRoot.Item(0).BuyerDtls.Loc = sqlReader3("Area")


                            Try

                                EInvoiceRoot.Item(0).BuyerDtls.Pin = sqlReader3("Pincode")
                            Catch ex As Exception
                                EInvoiceRoot.Item(0).BuyerDtls.Pin = 0
                            End Try
                            Try
                                EInvoiceRoot.Item(0).BuyerDtls.Stcd = sqlReader3("stateid")
                            Catch ex As Exception
                                EInvoiceRoot.Item(0).BuyerDtls.Stcd = 32
                            End Try

                            EInvoiceRoot.Item(0).BuyerDtls.Ph = sqlReader3("MobileNo")
                            Try

                                EInvoiceRoot.Item(0).BuyerDtls.Em = sqlReader3("emailaddress1")

                            Catch ex As Exception
                                EInvoiceRoot.Item(0).BuyerDtls.Em = ""
                            End Try

                        End While
                        sqlconnection3.Close()
                        EInvoiceRoot.Item(0).ValDtls.AssVal = Format(Val(sqlReader("GrossAmt")) - (Val(sqlReader("ItemDiscountTotal"))), "0.00")
                        EInvoiceRoot.Item(0).ValDtls.IgstVal = Format(Val(sqlReader("IGSTTotal")), "0.00")
                        EInvoiceRoot.Item(0).ValDtls.CgstVal = Format(Val(sqlReader("CGSTTotal")), "0.00")
                        EInvoiceRoot.Item(0).ValDtls.SgstVal = Format(Val(sqlReader("CGSTTotal")), "0.00")
                        EInvoiceRoot.Item(0).ValDtls.CesVal = Format(Val(sqlReader("Cessontax")), "0.00")
                        EInvoiceRoot.Item(0).ValDtls.StCesVal = Format(Val(sqlReader("Floodcesstot")), "0.00")
                        EInvoiceRoot.Item(0).ValDtls.Discount = 0
                        EInvoiceRoot.Item(0).ValDtls.OthChrg = Format(Val(sqlReader("otherexpense").ToString()), "0.00")
                        EInvoiceRoot.Item(0).ValDtls.RndOffAmt = Format(Val(sqlReader("roundoff")), "0.00")
                        EInvoiceRoot.Item(0).ValDtls.TotInvVal = Format(Val(sqlReader("Billamt") + Val(sqlReader("otherexpense").ToString())), "0.00")


                        Dim sqlconnection4 = New SqlConnection(Fields(0))
                        sqlconnection4.Open()
                        Dim sqlcommand4 As SqlCommand = New SqlCommand("Select *  from tblsalesitem , tblitemmaster   where tblitemmaster.Itemid = tblsalesitem.Itemid  and   invid = @invid order by slno ", sqlconnection4)
                        sqlcommand4.Parameters.AddWithValue("@invid", sqlReader("Invid"))
                        Dim sqlReader4 As SqlDataReader = sqlcommand4.ExecuteReader
                        While sqlReader4.Read
                            If sqlReader4("ItemName") <> "" Then


                                ItemList.SlNo = CStr(sqlReader4("Slno"))
                                ItemList.PrdDesc = CStr(sqlReader4("ItemName"))
                                If InStr(1, CStr(sqlReader4("ProductType")), "STOCK") > 0 Then
                                    ItemList.IsServc = "N"
                                Else
                                    ItemList.IsServc = "Y"
                                End If
                                Dim sqlconnection6 = New SqlConnection(Fields(0))
                                sqlconnection6.Open()
                                Dim sqlcommand6 As SqlCommand = New SqlCommand("Select hsncode  from tblhsncode  where hsnid = @hsnid", sqlconnection6)
                                sqlcommand6.Parameters.AddWithValue("@hsnid", sqlReader4("hsnid"))
                                Dim sqlReader6 As SqlDataReader = sqlcommand6.ExecuteReader
                                While sqlReader6.Read
                                    ItemList.HsnCd = sqlReader6("hsncode")
                                End While
                                sqlconnection6.Close()
                                ItemList.Qty = Val(sqlReader4("QTY"))
                                If sqlReader4("unit").ToString().Contains("-") Then
                                    ItemList.Unit = Mid(sqlReader4("unit"), 1, InStr(sqlReader4("unit"), "-") - 1)
                                Else
                                    ItemList.Unit = sqlReader4("unit")
                                End If

                                ItemList.UnitPrice = Format(Val(CDec(Val(sqlReader4("rate")) + Val(sqlReader4("itemdiscount")) + Val(sqlReader4("discount")))), "0.00")
                                If Val(sqlReader4("Rateinclusive")) = 1 Then
                                    ItemList.TotAmt = Format(Val(sqlReader4("ItaxableAmount")) + Val(sqlReader4("ItemDiscount")), "0.00")
                                Else
                                    ItemList.TotAmt = Format(Val(sqlReader4("Amount")), "0.00")
                                End If
                                ItemList.Discount = Format(Val(sqlReader4("ItemDiscount")) + Val(sqlReader4("discount")), "0.00")
                                ItemList.PreTaxVal = 0
                                ItemList.AssAmt = Format(Val(sqlReader4("ItaxableAmount")), "0.00")
                                ItemList.GstRt = Val(sqlReader4("Taxper"))
                                ItemList.IgstAmt = Format(Val(sqlReader4("IGSTTAXAMT")), "0.00")
                                ItemList.CgstAmt = Format(Val(sqlReader4("CGSTTAXAMT")), "0.00")
                                ItemList.SgstAmt = Format(Val(sqlReader4("SGSTTAXAMT")), "0.00")
                                ItemList.CesRt = Val(sqlReader4("IcessPer"))
                                ItemList.CesAmt = Format(Val(sqlReader4("Icessontax")), "0.00")
                                ItemList.CesNonAdvlAmt = Format(Val(sqlReader4("icompcessqty")) * Val(sqlReader4("qty")), "0.00")
                                ItemList.StateCesRt = Val(sqlReader4("IfloodcessPer"))
                                ItemList.StateCesAmt = Format(Val(sqlReader4("IfloodcessAmt")), "0.00")
                                ItemList.StateCesNonAdvlAmt = 0
                                ItemList.OthChrg = 0
                                ItemList.TotItemVal = Format(Val(sqlReader4("InetAmount")), "0.00")
                                EInvoiceRoot(0).ItemList.Add(ItemList)
                                ItemList = New ItemList

                            End If
                        End While
                        sqlconnection4.Close()


                    End While


                    sqlconnection.Close()

                    Dim JSONString As String = JsonConvert.SerializeObject(EInvoiceRoot(0))
                    If JSONString <> "" Then

                        JSONString = "[" & JSONString & "]"


                        Dim ClsFileOperation1 As ClsFileOperation = New ClsFileOperation
                        Try
                            If Directory.Exists("C:\RALNEZOData\EInvoice") = False Then
                                Directory.CreateDirectory("C:\RALNEZOData\EInvoice")
                            End If
                        Catch ex As Exception

                        End Try


                        ' Uses the same folder and naming scheme as the invoice branch, so
                        ' documents built in the same second by different runs share one file
                        ' name.
                        ClsFileOperation1.FileOperation("C:\RALNEZOData\EInvoice\EInvoice" + Now().ToString().Replace("/", "").Replace("\", "").Replace(":", "").Replace("-", "").Replace(" ", "") + ".json", False, JSONString)
                        Process.Start("C:\RALNEZOData\EInvoice")
                    Else
                        MsgBox("JSON creation failed", MsgBoxStyle.Information)
                    End If


                End If
            End If

        Catch ex As Exception
            ' Any failure ends here with only its message text shown. This includes an
            ' out-of-range field index, a DBNull conversion, a SQL error or a JSON parse error.
            System.Windows.Forms.MessageBox.Show(ex.Message)
        End Try


    End Sub
    ''' <summary>
    ''' Handles commands whose last field is "PRO". If the second-to-last field is "S", it builds an
    ''' invoice; for example, "conn!123!S!PRO". Otherwise it stores an IRN result taken from
    ''' Fields(1) against invid Fields(2). It has no Return statement, so it yields Nothing, and
    ''' Main ignores the result.
    ''' </summary>
    Public Function projson(ByVal Fields() As String)
        If Fields(UBound(Fields) - 1) = "S" Then
            Dim EInvoiceRoot As List(Of EInvoiceRoot) = New List(Of EInvoiceRoot)()


            Dim ItemList As ItemList = New ItemList

            EInvoiceRoot.Add(New ixvoZo.EInvoiceRoot())
            Dim sqlconnection = New SqlConnection(Fields(0))
            sqlconnection.Open()
            Dim sqlcommand As SqlCommand = New SqlCommand("Select *  from TBLSALES  where  INVID = @INVID", sqlconnection)
            sqlcommand.Parameters.AddWithValue("@INVID", Fields(1))
            Dim sqlReader As SqlDataReader = sqlcommand.ExecuteReader

            While sqlReader.Read
                EInvoiceRoot.Item(0).TranDtls.TaxSch = "GST"
                EInvoiceRoot.Item(0).TranDtls.SupTyp = "B2B"
                EInvoiceRoot.Item(0).TranDtls.IgstOnIntra = "N"

                EInvoiceRoot.Item(0).DocDtls.Typ = "INV"
                EInvoiceRoot.Item(0).DocDtls.No = sqlReader("INVNO")
                EInvoiceRoot.Item(0).DocDtls.Dt = Replace(CDate(sqlReader("INVDATE")).ToString("dd/MM/yyyy"), "-", "/")

                EInvoiceRoot.Item(0).BuyerDtls.Gstin = sqlReader("PARTYGSTIN")
                EInvoiceRoot.Item(0).BuyerDtls.LglNm = sqlReader("Party")

                Dim sqlconnection2 = New SqlConnection(Fields(0))
                sqlconnection2.Open()
                Dim sqlcommand2 As SqlCommand = New SqlCommand("Select *  from tblcompanyMaster ", sqlconnection2)
                Dim sqlReader2 As SqlDataReader = sqlcommand2.ExecuteReader
                While sqlReader2.Read
                    EInvoiceRoot.Item(0).SellerDtls.Gstin = sqlReader2("kgst")
                    EInvoiceRoot.Item(0).SellerDtls.LglNm = sqlReader2("CompanyName")
                    EInvoiceRoot.Item(0).SellerDtls.Addr1 = sqlReader2("Address").ToString().Replace(Environment.NewLine, ",").Replace(vbCrLf, ",")
                    EInvoiceRoot.Item(0).SellerDtls.Loc = sqlReader2("City")
                    EInvoiceRoot.Item(0).SellerDtls.Pin = CInt(Val(sqlReader2("PostalCode")))
                    EInvoiceRoot.Item(0).SellerDtls.Stcd = Split(sqlReader2("StateOrProvince"), " - ")(1)
                    If Trim(sqlReader2("PhoneNumber")) <> "" Then
                        EInvoiceRoot.Item(0).SellerDtls.Ph = sqlReader2("PhoneNumber")
                    End If
                    If Trim(sqlReader2("Email_Id")) <> "" Then
                        EInvoiceRoot.Item(0).SellerDtls.Em = sqlReader2("Email_Id")
                    End If
                End While
                sqlconnection2.Close()
                EInvoiceRoot.Item(0).BuyerDtls.Pos = sqlReader("stateid")
                Dim sqlconnection3 = New SqlConnection(Fields(0))
                sqlconnection3.Open()
                Dim sqlcommand3 As SqlCommand = New SqlCommand("Select * ,case when emailaddress ='' then 'test@gmail.com'  when emailaddress is null then 'test@gmail.com' else emailaddress end AS emailaddress1  from tblLedger  where  Lid = @Lid", sqlconnection3)
                sqlcommand3.Parameters.AddWithValue("@Lid", sqlReader("LedgerId"))
                Dim sqlReader3 As SqlDataReader = sqlcommand3.ExecuteReader
                ' These buyer assignments have no Try fallbacks. A DBNull or unconvertible
                ' pincode, stateid or emailaddress1 therefore aborts the whole run through Main's
                ' catch.
                While sqlReader3.Read
                    EInvoiceRoot.Item(0).BuyerDtls.Addr1 = Replace(Replace(sqlReader3("address"), Environment.NewLine, ","), vbCrLf, ",")
                    EInvoiceRoot.Item(0).BuyerDtls.Loc = sqlReader3("Area")
                    EInvoiceRoot.Item(0).BuyerDtls.Pin = sqlReader3("Pincode")
                    EInvoiceRoot.Item(0).BuyerDtls.Stcd = sqlReader3("stateid")
                    EInvoiceRoot.Item(0).BuyerDtls.Ph = sqlReader3("MobileNo")
                    EInvoiceRoot.Item(0).BuyerDtls.Em = sqlReader3("emailaddress1")

                End While
                sqlconnection3.Close()
                ' The assessable value here is GrossAmt alone, with no discount subtracted; for
                ' example, 1000 stays 1000.00.
                EInvoiceRoot.Item(0).ValDtls.AssVal = Format(Val(sqlReader("GrossAmt")), "0.00")
                EInvoiceRoot.Item(0).ValDtls.IgstVal = Format(Val(sqlReader("IGSTTotal")), "0.00")
                EInvoiceRoot.Item(0).ValDtls.CgstVal = Format(Val(sqlReader("CGSTTotal")), "0.00")
                EInvoiceRoot.Item(0).ValDtls.SgstVal = Format(Val(sqlReader("CGSTTotal")), "0.00")
                EInvoiceRoot.Item(0).ValDtls.CesVal = Format(Val(sqlReader("Cessontax")), "0.00")
                EInvoiceRoot.Item(0).ValDtls.StCesVal = Format(Val(sqlReader("Floodcesstot")), "0.00")
                EInvoiceRoot.Item(0).ValDtls.Discount = 0
                EInvoiceRoot.Item(0).ValDtls.OthChrg = Format(Val(sqlReader("otherexpense").ToString()), "0.00")
                EInvoiceRoot.Item(0).ValDtls.RndOffAmt = Format(Val(sqlReader("roundoff")), "0.00")
                EInvoiceRoot.Item(0).ValDtls.TotInvVal = Format(Val(sqlReader("Billamt") + Val(sqlReader("otherexpense").ToString())), "0.00")


                Dim sqlconnection4 = New SqlConnection(Fields(0))
                sqlconnection4.Open()
                Dim sqlcommand4 As SqlCommand = New SqlCommand("Select *  from tblsalesitem , tblitemmaster   where tblitemmaster.Itemid = tblsalesitem.Itemid  and   invid = @invid order by slno ", sqlconnection4)
                sqlcommand4.Parameters.AddWithValue("@invid", sqlReader("Invid"))
                Dim sqlReader4 As SqlDataReader = sqlcommand4.ExecuteReader
                While sqlReader4.Read
                    If sqlReader4("ItemName") <> "" Then


                        ItemList.SlNo = CStr(sqlReader4("Slno"))
                        ItemList.PrdDesc = CStr(sqlReader4("ItemName"))
                        If InStr(1, CStr(sqlReader4("ProductType")), "STOCK") > 0 Then
                            ItemList.IsServc = "N"
                        Else
                            ItemList.IsServc = "Y"
                        End If
                        Dim sqlconnection6 = New SqlConnection(Fields(0))
                        sqlconnection6.Open()
                        Dim sqlcommand6 As SqlCommand = New SqlCommand("Select hsncode  from tblhsncode  where    hsnid = @hsnid", sqlconnection6)
                        sqlcommand6.Parameters.AddWithValue("@hsnid", sqlReader4("hsnid"))
                        Dim sqlReader6 As SqlDataReader = sqlcommand6.ExecuteReader
                        While sqlReader6.Read
                            ItemList.HsnCd = sqlReader6("hsncode")
                        End While
                        sqlconnection6.Close()
                        ItemList.Qty = Val(sqlReader4("QTY"))
                        If sqlReader4("unit").ToString().Contains("-") Then
                            ItemList.Unit = Mid(sqlReader4("unit"), 1, InStr(sqlReader4("unit"), "-") - 1)
                        Else
                            ItemList.Unit = sqlReader4("unit")
                        End If

                        ItemList.UnitPrice = Format(Val(CDec(Val(sqlReader4("rate")) + Val(sqlReader4("itemdiscount")) + Val(sqlReader4("discount")))), "0.00")
                        If Val(sqlReader4("Rateinclusive")) = 1 Then
                            ' For a rate-inclusive row, the gross amount adds IrateDiscount, and
                            ' the line discount below uses that column alone. Main's branches use
                            ' ItemDiscount plus discount instead.
                            ItemList.TotAmt = Format(Val(sqlReader4("ItaxableAmount")) + Val(sqlReader4("IrateDiscount")), "0.00")
                        Else
                            ItemList.TotAmt = Format(Val(sqlReader4("Amount")), "0.00")
                        End If
                        ItemList.Discount = Format(Val(sqlReader4("IrateDiscount")), "0.00")
                        ItemList.PreTaxVal = 0
                        ItemList.AssAmt = Format(Val(sqlReader4("ItaxableAmount")), "0.00")
                        ItemList.GstRt = Val(sqlReader4("Taxper"))
                        ItemList.IgstAmt = Format(Val(sqlReader4("IGSTTAXAMT")), "0.00")
                        ItemList.CgstAmt = Format(Val(sqlReader4("CGSTTAXAMT")), "0.00")
                        ItemList.SgstAmt = Format(Val(sqlReader4("SGSTTAXAMT")), "0.00")
                        ItemList.CesRt = Val(sqlReader4("IcessPer"))
                        ItemList.CesAmt = Format(Val(sqlReader4("Icessontax")), "0.00")
                        ItemList.CesNonAdvlAmt = Format(Val(sqlReader4("icompcessqty")) * Val(sqlReader4("qty")), "0.00")
                        ItemList.StateCesRt = Val(sqlReader4("IfloodcessPer"))
                        ItemList.StateCesAmt = Format(Val(sqlReader4("IfloodcessAmt")), "0.00")
                        ItemList.StateCesNonAdvlAmt = 0
                        ItemList.OthChrg = 0
                        ' The line total reads the InetAmt column, whereas Main's branches and the
                        ' stock-journal path read InetAmount.
                        ItemList.TotItemVal = Format(Val(sqlReader4("InetAmt")), "0.00")
                        EInvoiceRoot(0).ItemList.Add(ItemList)
                        ItemList = New ItemList

                    End If
                End While
                sqlconnection4.Close()


            End While


            sqlconnection.Close()

            Dim JSONString As String = JsonConvert.SerializeObject(EInvoiceRoot(0))
            If JSONString <> "" Then

                JSONString = "[" & JSONString & "]"


                Dim ClsFileOperation1 As ClsFileOperation = New ClsFileOperation
                Try
                    If Directory.Exists("C:\RALNEZOData\EInvoice") = False Then
                        Directory.CreateDirectory("C:\RALNEZOData\EInvoice")
                    End If
                Catch ex As Exception

                End Try


                ClsFileOperation1.FileOperation("C:\RALNEZOData\EInvoice\EInvoice" + Now().ToString().Replace("/", "").Replace("\", "").Replace(":", "").Replace("-", "").Replace(" ", "") + ".json", False, JSONString)
                Process.Start("C:\RALNEZOData\EInvoice")
            Else
                MsgBox("JSON creation failed", MsgBoxStyle.Information)
            End If
        Else


            ' Same update as in Main: Fields(1) is parsed as IRNClass and Fields(2) selects the
            ' tblsales row.
            Dim sqlconnection = New SqlConnection(Fields(0))
            sqlconnection.Open()
            Dim IRNClass As List(Of IRNClass) = New List(Of IRNClass)()


            IRNClass.Add(New IRNClass)
            IRNClass.Item(0) = JsonConvert.DeserializeObject(Of IRNClass)(Fields(1))
            Dim cmd As SqlCommand = New SqlCommand("Update tblsales set IRN = @IRN , ACKNO = @ACKNO , ACKDATE = @ACKDATE  where  invid = @invid", sqlconnection)
            cmd.Parameters.AddWithValue("@IRN", If(IRNClass.Item(0).IRNNo, ""))
            cmd.Parameters.AddWithValue("@ACKNO", If(IRNClass.Item(0).ACKNO, ""))
            cmd.Parameters.AddWithValue("@ACKDATE", If(IRNClass.Item(0).ACKDATE, ""))
            cmd.Parameters.AddWithValue("@invid", Fields(2))
            cmd.Connection = sqlconnection

            cmd.ExecuteReader()

            sqlconnection.Close()
            MsgBox(IRNClass.Item(0).IRNNo)
        End If

    End Function
    ''' <summary>
    ''' Handles commands whose second-to-last field is "STD". A last field of "S" leads to either
    ''' the sales invoice build or the IRN update, chosen by whether the third-from-last field is
    ''' "S", as in Main. Any other last field builds a note from the stock journal, which also reads
    ''' Fields(4). For example, "conn!77!a!b!PR!STD!J" has UBound 6, a last field other than "S" and
    ''' Fields(4) = "PR", so it yields a "DBN" document for vchID 77.
    ''' </summary>
    Public Function stdjson(ByVal Fields() As String)

        Dim EInvoiceRoot As List(Of EInvoiceRoot) = New List(Of EInvoiceRoot)()


        Dim ItemList As ItemList = New ItemList

        If Fields(UBound(Fields)) = "S" Then

            If Fields(UBound(Fields) - 2) = "S" Then


                EInvoiceRoot.Add(New ixvoZo.EInvoiceRoot())
                Dim sqlconnection = New SqlConnection(Fields(0))
                sqlconnection.Open()
                Dim sqlcommand As SqlCommand = New SqlCommand("Select *  from TBLSALES  where  INVID = @INVID", sqlconnection)
                sqlcommand.Parameters.AddWithValue("@INVID", Fields(1))
                Dim sqlReader As SqlDataReader = sqlcommand.ExecuteReader

                While sqlReader.Read
                    EInvoiceRoot.Item(0).TranDtls.TaxSch = "GST"
                    EInvoiceRoot.Item(0).TranDtls.SupTyp = "B2B"
                    EInvoiceRoot.Item(0).TranDtls.IgstOnIntra = "N"

                    EInvoiceRoot.Item(0).DocDtls.Typ = "INV"
                    EInvoiceRoot.Item(0).DocDtls.No = sqlReader("INVNO")
                    EInvoiceRoot.Item(0).DocDtls.Dt = Replace(CDate(sqlReader("INVDATE")).ToString("dd/MM/yyyy"), "-", "/")

                    EInvoiceRoot.Item(0).BuyerDtls.Gstin = sqlReader("PARTYGSTIN")
                    EInvoiceRoot.Item(0).BuyerDtls.LglNm = sqlReader("Party")

                    Dim sqlconnection2 = New SqlConnection(Fields(0))
                    sqlconnection2.Open()
                    Dim sqlcommand2 As SqlCommand = New SqlCommand("Select *  from tblcompanyMaster ", sqlconnection2)
                    Dim sqlReader2 As SqlDataReader = sqlcommand2.ExecuteReader
                    While sqlReader2.Read
                        EInvoiceRoot.Item(0).SellerDtls.Gstin = sqlReader2("kgst")
                        EInvoiceRoot.Item(0).SellerDtls.LglNm = sqlReader2("CompanyName")
                        EInvoiceRoot.Item(0).SellerDtls.Addr1 = sqlReader2("Address").ToString().Replace(Environment.NewLine, ",").Replace(vbCrLf, ",")
                        EInvoiceRoot.Item(0).SellerDtls.Loc = sqlReader2("City")
                        EInvoiceRoot.Item(0).SellerDtls.Pin = CInt(Val(sqlReader2("PostalCode")))
                        EInvoiceRoot.Item(0).SellerDtls.Stcd = Split(sqlReader2("StateOrProvince"), " - ")(1)
                        If Trim(sqlReader2("PhoneNumber")) <> "" Then
                            EInvoiceRoot.Item(0).SellerDtls.Ph = sqlReader2("PhoneNumber")
                        End If
                        If Trim(sqlReader2("Email_Id")) <> "" Then
                            EInvoiceRoot.Item(0).SellerDtls.Em = sqlReader2("Email_Id")
                        End If
                    End While
                    sqlconnection2.Close()
                    EInvoiceRoot.Item(0).BuyerDtls.Pos = sqlReader("stateid")
                    Dim sqlconnection3 = New SqlConnection(Fields(0))
                    sqlconnection3.Open()
                    ' The ledger e-mail comes from the email column here, whereas Main and projson
                    ' read emailaddress. The placeholder rule is the same.
                    Dim sqlcommand3 As SqlCommand = New SqlCommand("Select * ,case when email ='' then 'test@gmail.com'  when email is null then 'test@gmail.com' else email end AS emailaddress1  from tblLedger  where  Lid = @Lid", sqlconnection3)
                    sqlcommand3.Parameters.AddWithValue("@Lid", sqlReader("LedgerId"))
                    Dim sqlReader3 As SqlDataReader = sqlcommand3.ExecuteReader
                    ' As in projson, none of these buyer assignments is wrapped in a Try, so a
                    ' DBNull pincode or stateid aborts the run.
                    While sqlReader3.Read
                        EInvoiceRoot.Item(0).BuyerDtls.Addr1 = Replace(Replace(sqlReader3("address"), Environment.NewLine, ","), vbCrLf, ",")
                        EInvoiceRoot.Item(0).BuyerDtls.Loc = sqlReader3("Area")
                        EInvoiceRoot.Item(0).BuyerDtls.Pin = sqlReader3("Pincode")
                        EInvoiceRoot.Item(0).BuyerDtls.Stcd = sqlReader3("stateid")
                        EInvoiceRoot.Item(0).BuyerDtls.Ph = sqlReader3("MobileNo")
                        EInvoiceRoot.Item(0).BuyerDtls.Em = sqlReader3("emailaddress1")

                    End While
                    sqlconnection3.Close()
                    ' The assessable value subtracts both the item discount total and the
                    ' bill-level discount; for example, 1000 - (50 + 20) gives 930.00.
                    EInvoiceRoot.Item(0).ValDtls.AssVal = Format(Val(sqlReader("GrossAmt")) - (Val(sqlReader("ItemDiscountTotal")) + Val(sqlReader("discount"))), "0.00")
                    EInvoiceRoot.Item(0).ValDtls.IgstVal = Format(Val(sqlReader("IGSTTotal")), "0.00")
                    EInvoiceRoot.Item(0).ValDtls.CgstVal = Format(Val(sqlReader("CGSTTotal")), "0.00")
                    EInvoiceRoot.Item(0).ValDtls.SgstVal = Format(Val(sqlReader("CGSTTotal")), "0.00")
                    EInvoiceRoot.Item(0).ValDtls.CesVal = Format(Val(sqlReader("Cessontax")), "0.00")
                    EInvoiceRoot.Item(0).ValDtls.StCesVal = Format(Val(sqlReader("Floodcesstot")), "0.00")
                    EInvoiceRoot.Item(0).ValDtls.Discount = 0
                    EInvoiceRoot.Item(0).ValDtls.OthChrg = Format(Val(sqlReader("otherexpense").ToString()), "0.00")
                    EInvoiceRoot.Item(0).ValDtls.RndOffAmt = Format(Val(sqlReader("roundoff")), "0.00")
                    EInvoiceRoot.Item(0).ValDtls.TotInvVal = Format(Val(sqlReader("Billamt") + Val(sqlReader("otherexpense").ToString())), "0.00")


                    Dim sqlconnection4 = New SqlConnection(Fields(0))
                    sqlconnection4.Open()
                    Dim sqlcommand4 As SqlCommand = New SqlCommand("Select *  from tblsalesitem , tblitemmaster   where tblitemmaster.Itemid = tblsalesitem.Itemid  And   invid = @invid order by slno ", sqlconnection4)
                    sqlcommand4.Parameters.AddWithValue("@invid", sqlReader("Invid"))
                    Dim sqlReader4 As SqlDataReader = sqlcommand4.ExecuteReader
                    While sqlReader4.Read
                        If sqlReader4("ItemName") <> "" Then


                            ItemList.SlNo = CStr(sqlReader4("Slno"))
                            ItemList.PrdDesc = CStr(sqlReader4("ItemName"))
                            If InStr(1, CStr(sqlReader4("ProductType")), "STOCK") > 0 Then
                                ItemList.IsServc = "N"
                            Else
                                ItemList.IsServc = "Y"
                            End If
                            Dim sqlconnection6 = New SqlConnection(Fields(0))
                            sqlconnection6.Open()
                            Dim sqlcommand6 As SqlCommand = New SqlCommand("Select hsncode  from tblhsncode  where    hsnid = @hsnid", sqlconnection6)
                            sqlcommand6.Parameters.AddWithValue("@hsnid", sqlReader4("hsnid"))
                            Dim sqlReader6 As SqlDataReader = sqlcommand6.ExecuteReader
                            While sqlReader6.Read
                                ItemList.HsnCd = sqlReader6("hsncode")
                            End While
                            sqlconnection6.Close()
                            ItemList.Qty = Val(sqlReader4("QTY"))
                            If sqlReader4("unit").ToString().Contains("-") Then
                                ItemList.Unit = Mid(sqlReader4("unit"), 1, InStr(sqlReader4("unit"), "-") - 1)
                            Else
                                ItemList.Unit = sqlReader4("unit")
                            End If

                            ItemList.UnitPrice = Format(Val(CDec(Val(sqlReader4("rate")) + Val(sqlReader4("itemdiscount")) + Val(sqlReader4("discount")))), "0.00")
                            If Val(sqlReader4("Rateinclusive")) = 1 Then
                                ItemList.TotAmt = Format(Val(sqlReader4("ItaxableAmount")) + Val(sqlReader4("ItemDiscount")), "0.00")
                            Else
                                ' For a row that is not rate-inclusive, a non-zero discount is
                                ' added back to Amount; for example, 880 + 20 gives 900.00. With a
                                ' zero discount, Amount is used unchanged.
                                If Val(sqlReader4("discount")) = 0 Then
                                    ItemList.TotAmt = Format(Val(sqlReader4("Amount")), "0.00")
                                Else
                                    ItemList.TotAmt = Format(Val(sqlReader4("Amount")) + Val(sqlReader4("discount")), "0.00")
                                End If

                            End If
                            ItemList.Discount = Format(Val(sqlReader4("ItemDiscount")) + Val(sqlReader4("discount")), "0.00")
                            ItemList.PreTaxVal = 0
                            ItemList.AssAmt = Format(Val(sqlReader4("ItaxableAmount")), "0.00")
                            ItemList.GstRt = Val(sqlReader4("Taxper"))
                            ItemList.IgstAmt = Format(Val(sqlReader4("IGSTTAXAMT")), "0.00")
                            ItemList.CgstAmt = Format(Val(sqlReader4("CGSTTAXAMT")), "0.00")
                            ItemList.SgstAmt = Format(Val(sqlReader4("SGSTTAXAMT")), "0.00")
                            ItemList.CesRt = Val(sqlReader4("IcessPer"))
                            ItemList.CesAmt = Format(Val(sqlReader4("Icessontax")), "0.00")
                            ItemList.CesNonAdvlAmt = Format(Val(sqlReader4("icompcessqty")) * Val(sqlReader4("qty")), "0.00")
                            ItemList.StateCesRt = Val(sqlReader4("IfloodcessPer"))
                            ItemList.StateCesAmt = Format(Val(sqlReader4("IfloodcessAmt")), "0.00")
                            ItemList.StateCesNonAdvlAmt = 0
                            ItemList.OthChrg = 0
                            ItemList.TotItemVal = Format(Val(sqlReader4("InetAmt")), "0.00")
                            EInvoiceRoot(0).ItemList.Add(ItemList)
                            ItemList = New ItemList

                        End If
                    End While
                    sqlconnection4.Close()


                End While


                sqlconnection.Close()

                Dim JSONString As String = JsonConvert.SerializeObject(EInvoiceRoot(0))
                If JSONString <> "" Then

                    JSONString = "[" & JSONString & "]"


                    Dim ClsFileOperation1 As ClsFileOperation = New ClsFileOperation
                    Try
                        If Directory.Exists("C:\RALNEZOData\EInvoice") = False Then
                            Directory.CreateDirectory("C:\RALNEZOData\EInvoice")
                        End If
                    Catch ex As Exception

                    End Try


                    ClsFileOperation1.FileOperation("C:\RALNEZOData\EInvoice\EInvoice" + Now().ToString().Replace("/", "").Replace("\", "").Replace(":", "").Replace("-", "").Replace(" ", "") + ".json", False, JSONString)
                    Process.Start("C:\RALNEZOData\EInvoice")
                Else
                    MsgBox("JSON creation failed", MsgBoxStyle.Information)
                End If
            Else


                Dim sqlconnection = New SqlConnection(Fields(0))
                sqlconnection.Open()
                Dim IRNClass As List(Of IRNClass) = New List(Of IRNClass)()


                IRNClass.Add(New IRNClass)
                IRNClass.Item(0) = JsonConvert.DeserializeObject(Of IRNClass)(Fields(1))
                Dim cmd As SqlCommand = New SqlCommand("Update tblsales set IRN = @IRN , ACKNO = @ACKNO , ACKDATE = @ACKDATE  where  invid = @invid", sqlconnection)
                cmd.Parameters.AddWithValue("@IRN", If(IRNClass.Item(0).IRNNo, ""))
                cmd.Parameters.AddWithValue("@ACKNO", If(IRNClass.Item(0).ACKNO, ""))
                cmd.Parameters.AddWithValue("@ACKDATE", If(IRNClass.Item(0).ACKDATE, ""))
                cmd.Parameters.AddWithValue("@invid", Fields(2))
                cmd.Connection = sqlconnection

                cmd.ExecuteReader()

                sqlconnection.Close()
                MsgBox(IRNClass.Item(0).IRNNo)
            End If
        Else


            ' Stock-journal path. The header comes from TBLstockjournal keyed by vchID from
            ' Fields(1), and the rest of the document is built the same way as the sales paths,
            ' from different columns.
            EInvoiceRoot.Add(New ixvoZo.EInvoiceRoot())
            Dim sqlconnection = New SqlConnection(Fields(0))
            sqlconnection.Open()
            Dim sqlcommand As SqlCommand = New SqlCommand("Select *  from TBLstockjournal  where  vchID = @vchID", sqlconnection)
            sqlcommand.Parameters.AddWithValue("@vchID", Fields(1))
            Dim sqlReader As SqlDataReader = sqlcommand.ExecuteReader

            While sqlReader.Read
                EInvoiceRoot.Item(0).TranDtls.TaxSch = "GST"
                EInvoiceRoot.Item(0).TranDtls.SupTyp = "B2B"
                EInvoiceRoot.Item(0).TranDtls.IgstOnIntra = "N"
                ' Any Fields(4) containing "PR" (String.Contains is case-sensitive) makes this a
                ' debit note. It also switches the quantity to QTYOUT and the rate to PRATE below.
                ' Otherwise the document is a credit note using QTYIN and SRATE.
                If Fields(4).Contains("PR") Then
                    EInvoiceRoot.Item(0).DocDtls.Typ = "DBN"
                Else
                    EInvoiceRoot.Item(0).DocDtls.Typ = "CRN"
                End If

                EInvoiceRoot.Item(0).DocDtls.No = sqlReader("VCHNO")
                EInvoiceRoot.Item(0).DocDtls.Dt = Replace(CDate(sqlReader("VCHDATE")).ToString("dd/MM/yyyy"), "-", "/")

                EInvoiceRoot.Item(0).BuyerDtls.Gstin = sqlReader("PARTYGSTIN")
                EInvoiceRoot.Item(0).BuyerDtls.LglNm = sqlReader("Party")

                Dim sqlconnection2 = New SqlConnection(Fields(0))
                sqlconnection2.Open()
                Dim sqlcommand2 As SqlCommand = New SqlCommand("Select *  from tblcompanyMaster ", sqlconnection2)
                Dim sqlReader2 As SqlDataReader = sqlcommand2.ExecuteReader
                While sqlReader2.Read
                    EInvoiceRoot.Item(0).SellerDtls.Gstin = sqlReader2("kgst")
                    EInvoiceRoot.Item(0).SellerDtls.LglNm = sqlReader2("CompanyName")
                    EInvoiceRoot.Item(0).SellerDtls.Addr1 = sqlReader2("Address").ToString().Replace(Environment.NewLine, ",").Replace(vbCrLf, ",")
                    EInvoiceRoot.Item(0).SellerDtls.Loc = sqlReader2("City")
                    EInvoiceRoot.Item(0).SellerDtls.Pin = CInt(Val(sqlReader2("PostalCode")))
                    EInvoiceRoot.Item(0).SellerDtls.Stcd = Split(sqlReader2("StateOrProvince"), " - ")(1)
                    If Trim(sqlReader2("PhoneNumber")) <> "" Then
                        EInvoiceRoot.Item(0).SellerDtls.Ph = sqlReader2("PhoneNumber")
                    End If
                    If Trim(sqlReader2("Email_Id")) <> "" Then
                        EInvoiceRoot.Item(0).SellerDtls.Em = sqlReader2("Email_Id")
                    End If
                End While
                sqlconnection2.Close()
                EInvoiceRoot.Item(0).BuyerDtls.Pos = sqlReader("stateid")
                Dim sqlconnection3 = New SqlConnection(Fields(0))
                sqlconnection3.Open()
                Dim sqlcommand3 As SqlCommand = New SqlCommand("Select * ,case when email ='' then 'test@gmail.com'  when email is null then 'test@gmail.com' else email end AS emailaddress1  from tblLedger  where  Lid = @Lid", sqlconnection3)
                sqlcommand3.Parameters.AddWithValue("@Lid", sqlReader("LedgerId"))
                Dim sqlReader3 As SqlDataReader = sqlcommand3.ExecuteReader
                While sqlReader3.Read
                    EInvoiceRoot.Item(0).BuyerDtls.Addr1 = Replace(Replace(sqlReader3("address"), Environment.NewLine, ","), vbCrLf, ",")
                    EInvoiceRoot.Item(0).BuyerDtls.Loc = sqlReader3("Area")
                    EInvoiceRoot.Item(0).BuyerDtls.Pin = sqlReader3("Pincode")
                    EInvoiceRoot.Item(0).BuyerDtls.Stcd = sqlReader3("stateid")
                    EInvoiceRoot.Item(0).BuyerDtls.Ph = sqlReader3("MobileNo")
                    EInvoiceRoot.Item(0).BuyerDtls.Em = sqlReader3("emailaddress1")

                End While
                sqlconnection3.Close()
                ' The assessable value uses this table's GrossAmount column minus
                ' ItemDiscountTotal; for example, 1000 - 50 gives 950.00.
                EInvoiceRoot.Item(0).ValDtls.AssVal = Format(Val(sqlReader("GrossAmount")) - (Val(sqlReader("ItemDiscountTotal"))), "0.00")
                EInvoiceRoot.Item(0).ValDtls.IgstVal = Format(Val(sqlReader("IGSTTotal")), "0.00")
                EInvoiceRoot.Item(0).ValDtls.CgstVal = Format(Val(sqlReader("CGSTTotal")), "0.00")
                EInvoiceRoot.Item(0).ValDtls.SgstVal = Format(Val(sqlReader("CGSTTotal")), "0.00")
                EInvoiceRoot.Item(0).ValDtls.CesVal = Format(Val(sqlReader("Cessontax")), "0.00")
                EInvoiceRoot.Item(0).ValDtls.StCesVal = Format(Val(sqlReader("Floodcesstot")), "0.00")
                EInvoiceRoot.Item(0).ValDtls.Discount = 0
                EInvoiceRoot.Item(0).ValDtls.OthChrg = Format(Val(sqlReader("otherexpense").ToString()), "0.00")
                EInvoiceRoot.Item(0).ValDtls.RndOffAmt = Format(Val(sqlReader("roundoff")), "0.00")
                EInvoiceRoot.Item(0).ValDtls.TotInvVal = Format(Val(sqlReader("Billamt") + Val(sqlReader("otherexpense").ToString())), "0.00")


                Dim sqlconnection4 = New SqlConnection(Fields(0))
                sqlconnection4.Open()
                ' Details come from tblStockJournalDetail joined to tblitemmaster on Itemid,
                ' ordered by slno and keyed by the header's Vchid.
                Dim sqlcommand4 As SqlCommand = New SqlCommand("Select *  from tblStockJournalDetail , tblitemmaster   where tblitemmaster.Itemid = tblStockJournalDetail.Itemid  And   vchid = @vchid order by slno ", sqlconnection4)
                sqlcommand4.Parameters.AddWithValue("@vchid", sqlReader("Vchid"))
                Dim sqlReader4 As SqlDataReader = sqlcommand4.ExecuteReader
                While sqlReader4.Read
                    If sqlReader4("ItemName") <> "" Then


                        ItemList.SlNo = CStr(sqlReader4("Slno"))
                        ItemList.PrdDesc = CStr(sqlReader4("ItemName"))
                        If InStr(1, CStr(sqlReader4("ProductType")), "STOCK") > 0 Then
                            ItemList.IsServc = "N"
                        Else
                            ItemList.IsServc = "Y"
                        End If
                        Dim sqlconnection6 = New SqlConnection(Fields(0))
                        sqlconnection6.Open()
                        Dim sqlcommand6 As SqlCommand = New SqlCommand("Select hsncode  from tblhsncode  where    hsnid = @hsnid", sqlconnection6)
                        sqlcommand6.Parameters.AddWithValue("@hsnid", sqlReader4("hsnid"))
                        Dim sqlReader6 As SqlDataReader = sqlcommand6.ExecuteReader
                        While sqlReader6.Read
                            ItemList.HsnCd = sqlReader6("hsncode")
                        End While
                        sqlconnection6.Close()
                        ' QTYIN is assigned first and is overwritten by QTYOUT only for a "PR"
                        ' document, so the QTYIN figure is the default.
                        ItemList.Qty = Val(sqlReader4("QTYIN"))
                        If Fields(4).Contains("PR") Then
                            ItemList.Qty = Val(sqlReader4("QTYOUT"))
                        End If
                        If sqlReader4("unit").ToString().Contains("-") Then
                            ItemList.Unit = Mid(sqlReader4("unit"), 1, InStr(sqlReader4("unit"), "-") - 1)
                        Else
                            ItemList.Unit = sqlReader4("unit")
                        End If

                        ' The unit price is the stored SRATE, or PRATE for "PR". Unlike the sales
                        ' paths, no discounts are added back.
                        ItemList.UnitPrice = Format(Val(sqlReader4("SRATE")), "0.00")
                        If Fields(4).Contains("PR") Then
                            ItemList.UnitPrice = Format(Val(sqlReader4("PRATE")), "0.00")
                        End If

                        ' Discounts on this path come from DisAmount. Rate-inclusive rows add it
                        ' to the taxable amount to form the gross amount, and it also becomes the
                        ' line discount.
                        If Val(sqlReader4("Rateinclusive")) = 1 Then
                            ItemList.TotAmt = Format(Val(sqlReader4("ItaxableAmount")) + Val(sqlReader4("DisAmount")), "0.00")
                        Else
                            ItemList.TotAmt = Format(Val(sqlReader4("Amount")), "0.00")
                        End If
                        ItemList.Discount = Format(Val(sqlReader4("DisAmount")), "0.00")
                        ItemList.PreTaxVal = 0
                        ItemList.AssAmt = Format(Val(sqlReader4("ItaxableAmount")), "0.00")
                        ItemList.GstRt = Val(sqlReader4("Taxper"))
                        ItemList.IgstAmt = Format(Val(sqlReader4("IGSTTAXAMT")), "0.00")
                        ItemList.CgstAmt = Format(Val(sqlReader4("CGSTTAXAMT")), "0.00")
                        ItemList.SgstAmt = Format(Val(sqlReader4("SGSTTAXAMT")), "0.00")
                        ItemList.CesRt = Val(sqlReader4("IcessPer"))
                        ItemList.CesAmt = Format(Val(sqlReader4("Icessontax")), "0.00")
                        ' Both cess-by-quantity values and the state cess rate and amount are
                        ' fixed at zero on this path, whatever the item row holds.
                        ItemList.CesNonAdvlAmt = 0
                        ItemList.StateCesRt = 0
                        ItemList.StateCesAmt = 0
                        ItemList.StateCesNonAdvlAmt = 0
                        ItemList.OthChrg = 0
                        ItemList.TotItemVal = Format(Val(sqlReader4("InetAmount")), "0.00")
                        EInvoiceRoot(0).ItemList.Add(ItemList)
                        ItemList = New ItemList

                    End If
                End While
                sqlconnection4.Close()


            End While


            sqlconnection.Close()

            Dim JSONString As String = JsonConvert.SerializeObject(EInvoiceRoot(0))
            If JSONString <> "" Then

                JSONString = "[" & JSONString & "]"


                Dim ClsFileOperation1 As ClsFileOperation = New ClsFileOperation
                Try
                    If Directory.Exists("C:\RALNEZOData\EInvoice") = False Then
                        Directory.CreateDirectory("C:\RALNEZOData\EInvoice")
                    End If
                Catch ex As Exception

                End Try


                ClsFileOperation1.FileOperation("C:\RALNEZOData\EInvoice\EInvoice" + Now().ToString().Replace("/", "").Replace("\", "").Replace(":", "").Replace("-", "").Replace(" ", "") + ".json", False, JSONString)
                Process.Start("C:\RALNEZOData\EInvoice")
            Else
                MsgBox("JSON creation failed", MsgBoxStyle.Information)
            End If
        End If
    End Function
    ''' <summary>
    ''' Shape of the result JSON passed in Fields(1). Json.NET falls back to case-insensitive name
    ''' matching by default, and the UPDATE stores IRNNo, ACKNO and ACKDATE from it.
    ''' </summary>
    Public Class IRNClass

        Public Property IRNNo As String
        Public Property ACKNO As String
        Public Property ACKDATE As String
        Public Property SignedQRCODE As String
    End Class

    Public Class ClsFileOperation
        ''' <summary>
        ''' Reads or writes a whole text file. In read mode it returns the content, or an empty
        ''' string plus a message when the file is absent. Otherwise it writes WriteString,
        ''' appending when AppendFile is True and creating or overwriting the file when it is False.
        ''' Any exception is shown in a message box and not rethrown, so a caller cannot tell a
        ''' failed write from a successful one.
        ''' </summary>
        Public Function FileOperation(ByVal filename As String, ByVal blnIsRead As Boolean, Optional ByVal WriteString As String = "", Optional ByVal AppendFile As Boolean = False) As String
            Dim strFileRead As String = ""
            Try

                If blnIsRead Then
                    If My.Computer.FileSystem.FileExists(filename) Then
                        Dim objReader As System.IO.StreamReader
                        objReader = New System.IO.StreamReader(filename)
                        strFileRead = objReader.ReadToEnd()
                        objReader.Close()
                        objReader.Dispose()
                    Else
                        MsgBox("File Not Exist")
                    End If
                Else
                    If AppendFile = True Then
                        ' The True argument makes StreamWriter append to an existing file or
                        ' create a new one. Both writers use the default UTF-8 encoding without a
                        ' byte order mark.
                        Dim sw As StreamWriter = New StreamWriter(filename, True)
                        sw.Write(WriteString)
                        sw.Close()
                        sw.Dispose()
                    Else
                        Dim sw As New System.IO.StreamWriter(filename, False)
                        sw.Write(WriteString)
                        sw.Close()
                        sw.Dispose()
                    End If

                End If

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

            ' Returns the text read, or an empty string after a write, a missing file or any
            ' caught failure.
            Return strFileRead


        End Function
    End Class

End Module
