' Pushes one purchase invoice, found by its supplier invoice number, to a remote stock API in two
' separate stages. The first stage reads every line of the invoice from TblTransPurchaseSaleInfo,
' posts the header and items to the stock items endpoint, and records the reply in the result
' columns. The second stage reads the same rows as item codes with quantities, posts them to the
' stock master endpoint, and records that reply in the Update columns. Each stage hands the raw
' reply text to FnUpdateResultstaus, shows it in a message box, and catches its own exceptions, so
' a failure in the first stage does not stop the second.
Imports System.Net.Http
Imports System.Text
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Partial Public Module ModuleAPI

    ''' <summary>
    ''' Every HTTP call waits on .Result, so the method blocks the calling thread until both replies
    ''' arrive or fail. Nothing is returned: outcomes reach the table through FnUpdateResultstaus
    ''' and reach the user through message boxes.
    ''' </summary>
    Private Sub FnUpdateStockItemInfo(ByVal spplrInvcNo As String)
        ' The outer Catch is empty, so nothing thrown inside this method, including from the inner
        ' handlers, reaches the caller.
        Try
            ' Stage one. Any exception here, such as a failed cast or a network error, skips the
            ' rest of the stage, including its result update, and control passes to stage two.
            Try
                Dim apiResponseMessageStockSave As String

                apiResponseMessageStockSave = ""
                Dim strParameters1 As String
                ' Each row is one invoice line with the invoice header repeated beside it. The
                ' request body fills tpin, bhfId and the register and modifier fields from tpin,
                ' bhfId, strUserid and strUserName, not from the row. Style 112 turns cfmDt into
                ' eight digits in yyyyMMdd form.
                strParameters1 = "SELECT '' tpin, '' bhfId, spplrInvcNo sarNo, 0 orgSarNo, 'M' regTyCd, spplrTpin custTpin, spplrNm custNm, spplrBhfId custBhfId, pmtTyCd sarTyCd, CONVERT(VARCHAR(8), cfmDt, 112) AS   ocrnDt, totItemCnt, totTaxblAmt, totTaxAmt, totAmt, remark, 'ADMIN' regrId, 'ADMIN' regrNm, 'ADMIN' modrNm, 'ADMIN' modrId, itemSeq, itemCd, itemClsCd, itemNm, pkgUnitCd, pkg, qtyUnitCd, qty, prc, splyAmt, taxblAmt, vatCatCd, vatAmt AS taxAmt, dcAmt totDcAmt, totAmt FROM TblTransPurchaseSaleInfo WHERE spplrInvcNo = @spplrInvcNo"
                Using connection As New SqlConnection(con)
                    Dim command As New SqlCommand(strParameters1, connection)
                    ' A null invoice number is sent as an empty string, so the query then matches
                    ' only rows whose spplrInvcNo is empty.
                    command.Parameters.AddWithValue("@spplrInvcNo", If(spplrInvcNo, ""))
                    connection.Open()
                    Dim reader As SqlDataReader = command.ExecuteReader()
                    Dim stockItemList1 As New List(Of String)
                    Dim sarNo As String = ""
                    Dim orgSarNo As Integer = 0
                    Dim regTyCd As String = ""
                    Dim custTpin As String = ""
                    Dim custNm As String = ""
                    Dim custBhfId As String = ""
                    Dim sarTyCd As String = ""
                    Dim ocrnDt As String = ""
                    Dim totItemCnt As Integer = 0
                    Dim totTaxblAmt As Decimal = 0.0
                    Dim totTaxAmt As Decimal = 0.0
                    Dim totAmt As Decimal = 0.0
                    Dim remark As String = ""
                    Dim itemSeq As Integer
                    Dim itemCd As String
                    Dim itemClsCd As String
                    Dim itemNm As String
                    Dim pkgUnitCd As String
                    Dim pkg As Integer
                    Dim qtyUnitCd As String
                    Dim qty As Integer
                    Dim prc As Decimal
                    Dim splyAmt As Decimal
                    Dim taxblAmt As Decimal
                    Dim vatCatCd As String
                    Dim taxAmt As Decimal
                    Dim totDcAmt As Decimal
                    Dim totAmt1 As Decimal
                    Dim stockItem As String

                    ' The header variables are overwritten on each row, so the header that is sent
                    ' comes from the last row. With no rows, they keep the defaults above and an
                    ' empty itemList is still posted. totItemCnt is taken from the column, not
                    ' counted from the rows.
                    Do While reader.Read()
                        sarNo = reader("sarNo").ToString()
                        ' Convert.ToInt32 and Convert.ToDecimal throw on DBNull, which ends stage
                        ' one. Only custTpin, custNm, custBhfId and remark may be null, and they
                        ' become JSON null.
                        orgSarNo = Convert.ToInt32(reader("orgSarNo"))
                        regTyCd = reader("regTyCd").ToString()
                        custTpin = If(IsDBNull(reader("custTpin")), Nothing, reader("custTpin").ToString())
                        custNm = If(IsDBNull(reader("custNm")), Nothing, reader("custNm").ToString())
                        custBhfId = If(IsDBNull(reader("custBhfId")), Nothing, reader("custBhfId").ToString())
                        sarTyCd = reader("sarTyCd").ToString()
                        ocrnDt = reader("ocrnDt").ToString()
                        totItemCnt = Convert.ToInt32(reader("totItemCnt"))
                        totTaxblAmt = Convert.ToDecimal(reader("totTaxblAmt"))
                        totTaxAmt = Convert.ToDecimal(reader("totTaxAmt"))
                        totAmt = Convert.ToDecimal(reader("totAmt"))
                        remark = If(IsDBNull(reader("remark")), Nothing, reader("remark").ToString())
                        ' itemSeq is converted implicitly from the Object, so a null or
                        ' non-numeric value also throws here.
                        itemSeq = reader("itemSeq")
                        itemCd = reader("itemCd").ToString()
                        itemClsCd = reader("itemClsCd").ToString()
                        itemNm = reader("itemNm").ToString()
                        pkgUnitCd = reader("pkgUnitCd").ToString()
                        pkg = Convert.ToInt32(reader("pkg"))
                        qtyUnitCd = reader("qtyUnitCd").ToString()
                        qty = Convert.ToInt32(reader("qty"))
                        prc = Convert.ToDecimal(reader("prc"))
                        splyAmt = Convert.ToDecimal(reader("splyAmt"))
                        taxblAmt = Convert.ToDecimal(reader("taxblAmt"))
                        vatCatCd = reader("vatCatCd").ToString()
                        taxAmt = Convert.ToDecimal(reader("taxAmt"))
                        totDcAmt = Convert.ToDecimal(reader("totDcAmt"))
                        totAmt1 = Convert.ToDecimal(reader("totAmt"))

                        ' JSON is built by string concatenation. Text is placed as an escaped JSON
                        ' string, and numbers are placed bare, decimals in invariant form.
                        stockItem = "{
                " & """itemSeq"": " & itemSeq & ",
                " & """itemCd"": " & JsonConvert.ToString(itemCd) & ",
                " & """itemClsCd"": " & JsonConvert.ToString(itemClsCd) & ",
                " & """itemNm"": " & JsonConvert.ToString(itemNm) & ",
                " & """pkgUnitCd"": " & JsonConvert.ToString(pkgUnitCd) & ",
                " & """pkg"": " & pkg & ",
                " & """qtyUnitCd"": " & JsonConvert.ToString(qtyUnitCd) & ",
                " & """qty"": " & qty & ",
                " & """prc"": " & JsonConvert.ToString(prc) & ",
                " & """splyAmt"": " & JsonConvert.ToString(splyAmt) & ",
                " & """taxblAmt"": " & JsonConvert.ToString(taxblAmt) & ",
                " & """vatCatCd"": " & JsonConvert.ToString(vatCatCd) & ",
                " & """taxAmt"": " & JsonConvert.ToString(taxAmt) & ",
                " & """totDcAmt"": " & JsonConvert.ToString(totDcAmt) & ",
                " & """totAmt"": " & JsonConvert.ToString(totAmt1) & "
            }"

                        ' Items are collected as JSON fragments in reader order and are later
                        ' joined with commas into the itemList array.
                        stockItemList1.Add(stockItem)
                    Loop
                    ' orgSarNo is always 0 because the query selects a constant. tpin, bhfId,
                    ' regTyCd, ocrnDt and the user fields are wrapped in quotes without escaping,
                    ' unlike the fields passed through JsonConvert.ToString, so they are expected
                    ' to contain no quote or backslash.
                    Dim requestBody1 = "{
           " & """tpin"": """ & tpin & """,
            " & """bhfId"": """ & bhfId & """,
            " & """sarNo"": " & JsonConvert.ToString(sarNo) & ",
            " & """orgSarNo"": " & orgSarNo & ",
            " & """regTyCd"": """ & regTyCd & """,
            " & """custTpin"": " & JsonConvert.ToString(custTpin) & ",
            " & """custNm"": " & JsonConvert.ToString(custNm) & ",
            " & """custBhfId"": " & JsonConvert.ToString(custBhfId) & ",
            " & """sarTyCd"": " & JsonConvert.ToString(sarTyCd) & ",
            " & """ocrnDt"": """ & ocrnDt & """,
            " & """totItemCnt"": " & totItemCnt & ",
            " & """totTaxblAmt"": " & JsonConvert.ToString(totTaxblAmt) & ",
            " & """totTaxAmt"": " & JsonConvert.ToString(totTaxAmt) & ",
            " & """totAmt"": " & JsonConvert.ToString(totAmt) & ",
            " & """remark"": " & JsonConvert.ToString(remark) & ",
            " & """regrId"": """ & strUserid & """,
            " & """regrNm"":""" & strUserName & """,
            " & """modrNm"":""" & strUserName & """,
            " & """modrId"": """ & strUserid & """,
            " & """itemList"": [" & String.Join(",", stockItemList1) & "]
        }"

                    ' A new HttpClient is created for this request and is disposed when the block
                    ' ends.
                    Using httpClient As New HttpClient()
                        Dim apiUrl = BaseUrl & "/stock/saveStockItems"
                        Dim content1 = New StringContent(requestBody1, Encoding.UTF8, "application/json")

                        ' Send the POST request
                        Dim response = httpClient.PostAsync(apiUrl, content1).Result

                        ' Read the response content
                        apiResponseMessageStockSave = response.Content.ReadAsStringAsync().Result
                        ' When the service rejects custTpin with exactly this text, the request is
                        ' resent once with a fixed numeric custTpin. Any other reply is kept as it
                        ' is.
                        If apiResponseMessageStockSave.Contains("'custTpin': Must be a valid TPIN") Then
                            ' The pattern matches only a quoted value, so "custTpin": "ABC"
                            ' becomes "custTpin": 1000000000. A null custTpin is left unchanged,
                            ' and the retry then resends the same body.
                            requestBody1 = Regex.Replace(requestBody1, """custTpin"":\s*""[^""]*""", """custTpin"": 1000000000")
                            Using httpClientInner As New HttpClient()
                                Dim apiUrlInner = BaseUrl & "/stock/saveStockItems"
                                Dim contentInner = New StringContent(requestBody1, Encoding.UTF8, "application/json")

                                ' Send the POST request
                                Dim responseInner = httpClient.PostAsync(apiUrlInner, contentInner).Result

                                ' Read the response content
                                apiResponseMessageStockSave = responseInner.Content.ReadAsStringAsync().Result
                            End Using
                        End If
                        ' If a retry was made, its reply replaces the first one. The invoice
                        ' number is placed in the WHERE text with its single quotes doubled, so
                        ' A'1 becomes 'A''1'. Val passes the leading numeric part as a Double:
                        ' "123A" gives 123 and "A1" gives 0.
                        FnUpdateResultstaus(apiResponseMessageStockSave, "UPDATE TblTransPurchaseSaleInfo SET resultDt = @resultDt, resultMsg = @resultMsg ,resultCd = @resultCd, data = @data WHERE spplrInvcNo = '" & If(spplrInvcNo, "").Replace("'", "''") & "'", Val(spplrInvcNo))

                    End Using
                    ' The final reply text is shown as it is, whether it reports success or an
                    ' error.
                    MessageBox.Show(apiResponseMessageStockSave)
                End Using
            Catch ex As Exception
                ' Errors are written only to the console, so if the stage fails before the update
                ' above, the result columns keep their earlier values.
                Console.WriteLine("An error occurred: " & ex.Message)

            End Try
            ' Stage two runs even when stage one failed, and it opens its own connection to read
            ' the same invoice rows again.
            Try
                Dim apiResponseMessageStockMsSave As String

                apiResponseMessageStockMsSave = ""

                Dim strParameters As String
                ' Only itemCd and qty feed the request, with qty sent as rsdQty. Each row gives
                ' one entry, so an item code that appears on two rows is sent twice.
                strParameters = "SELECT '' AS tpin, '' AS bhfId, 'Admin' AS regrId, 'Admin' AS regrNm, 'Admin' AS modrNm, 'Admin' AS modrId, itemCd, qty AS rsdQty FROM TblTransPurchaseSaleInfo WHERE spplrInvcNo = @spplrInvcNo"

                Using connection As New SqlConnection(con)
                    Dim command As New SqlCommand(strParameters, connection)
                    command.Parameters.AddWithValue("@spplrInvcNo", If(spplrInvcNo, ""))
                    connection.Open()
                    Dim reader As SqlDataReader = command.ExecuteReader()
                    Dim stockItemList1 As New List(Of String)
                    Dim itemCd As String
                    Dim rsdQty As Integer
                    Dim stockItem As String
                    ' Convert.ToInt32 rounds a fractional qty to the nearest integer, with halves
                    ' going to even, so 2.5 becomes 2. A null qty throws and ends this stage.
                    Do While reader.Read()
                        itemCd = reader("itemCd").ToString()
                        rsdQty = Convert.ToInt32(reader("rsdQty"))
                        stockItem = "{
                " & """itemCd"": " & JsonConvert.ToString(itemCd) & ",
                " & """rsdQty"": " & rsdQty & "
            }"

                        stockItemList1.Add(stockItem)
                    Loop
                    ' Unlike stage one, this body has no header or totals, only the identity
                    ' fields and stockItemList. Zero rows give an empty array that is still
                    ' posted.
                    Dim requestBody1 = "{
            " & """tpin"": """ & tpin & """,
            " & """bhfId"": """ & bhfId & """,
            " & """regrId"": """ & strUserid & """,
            " & """regrNm"": """ & strUserName & """,
            " & """modrNm"":""" & strUserName & """,
            " & """modrId"": """ & strUserid & """,
            " & """stockItemList"": [" & String.Join(",", stockItemList1) & "]
        }"
                    Using httpClient As New HttpClient()
                        Dim apiUrl = BaseUrl & "/stockMaster/saveStockMaster"
                        Dim content = New StringContent(requestBody1, Encoding.UTF8, "application/json")

                        ' Send the POST request
                        Dim response = httpClient.PostAsync(apiUrl, content).Result
                        apiResponseMessageStockMsSave = response.Content.ReadAsStringAsync().Result
                        ' This reply is written to the Update columns, so stage one's result
                        ' columns stay as they are. This stage has no retry for the TPIN message.
                        FnUpdateResultstaus(apiResponseMessageStockMsSave, "UPDATE TblTransPurchaseSaleInfo SET resultDtUpdate = @resultDt, resultMsgUpdate = @resultMsg ,resultCdUpdate = @resultCd, dataUpdate = @data WHERE spplrInvcNo = '" & If(spplrInvcNo, "").Replace("'", "''") & "'", Val(spplrInvcNo))

                    End Using
                    MessageBox.Show(apiResponseMessageStockMsSave)
                End Using


            Catch ex As Exception
                ' A failure here is only logged, and the Update columns keep their earlier values.
                Console.WriteLine("An error occurred: " & ex.Message)
            End Try
        Catch ex As Exception
        End Try

    End Sub

End Module
