' Pushes one purchase invoice, identified by its supplier invoice number, from the
' TblTransPurchaseSaleInfo table to a remote stock service in two phases. Each phase reads the
' invoice's rows, builds a JSON body by string concatenation, posts it synchronously under BaseUrl
' and passes the response text to FnUpdateResultstaus, which stores it against the same invoice
' rows. The first phase sends every item line to /stock/saveStockItems. The second sends item
' codes with quantities to /stockMaster/saveStockMaster. Each phase has its own Try, so a failure
' in the first does not stop the second. FnUpdateStock shows each response in a message box, while
' FnUpdateStockInfo runs the same two phases silently; both read the shared values con, BaseUrl,
' tpin, bhfId, strUserid and strUserName.
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Text

Partial Public Module ModuleAPI

    ''' <summary>
    ''' Runs the item post and then the stock master post for one invoice, showing each response
    ''' body to the user between them.
    ''' </summary>
    Private Sub FnUpdateStock(spplrInvcNo As String)
        ' The outer Catch discards anything that escapes the two inner handlers, so the caller
        ' never receives an exception from this method.
        Try
            ' First phase: one JSON header plus one itemList entry per table row.
            Try

                ' Holds the response body; if an exception comes before the post, control jumps to
                ' the Catch and no message box is shown for this phase.
                Dim data As String = ""
                'BUILD SALES FIRST!

                Dim selStockQuery As String = "SELECT '' tpin, '' bhfId, spplrInvcNo sarNo, 0 orgSarNo, 'M' regTyCd, spplrTpin custTpin, spplrNm custNm, spplrBhfId custBhfId, pmtTyCd sarTyCd, CONVERT(VARCHAR(8), cfmDt, 112) AS   ocrnDt, totItemCnt, totTaxblAmt, totTaxAmt, totAmt, remark, 'ADMIN' regrId, 'ADMIN' regrNm, 'ADMIN' modrNm, 'ADMIN' modrId, itemSeq, itemCd, itemClsCd, itemNm, pkgUnitCd, pkg, qtyUnitCd, qty, prc, splyAmt, taxblAmt, vatCatCd, vatAmt AS taxAmt, dcAmt totDcAmt, totAmt FROM TblTransPurchaseSaleInfo WHERE spplrInvcNo = @spplrInvcNo"
                ' The query returns one row per item line, with the invoice-level columns repeated
                ' on every row. Aliases rename the table columns to the field names used in the
                ' body, and CONVERT style 112 turns cfmDt into an eight-character yyyymmdd string.
                Using conn As New SqlConnection(con)
                    Dim cmd As New SqlCommand(selStockQuery, conn)
                    ' A Nothing invoice number is bound as an empty string, so only rows with an
                    ' empty spplrInvcNo match. The Replace call before FnUpdateResultstaus then
                    ' throws on Nothing, and control lands in the Catch of this phase.
                    cmd.Parameters.AddWithValue("@spplrInvcNo", If(spplrInvcNo, ""))
                    conn.Open()

                    ' When no row matches, the loop body never runs, the header keeps the defaults
                    ' below and itemList is posted as an empty array.
                    Dim reader As SqlDataReader = cmd.ExecuteReader()

                    ' Collects one JSON object text per row; String.Join later puts commas between
                    ' them.
                    Dim allItemList As New List(Of String)()
                    ' Header fields start with defaults, so an invoice with no rows still yields a
                    ' complete body with empty strings and zero amounts.
                    Dim Sarno As String = ""
                    Dim orgSarNo As Integer = 0
                    Dim regTyCd As String = ""
                    Dim custTpin As String = ""
                    Dim custNm As String = ""
                    Dim custBhfId As String = ""
                    Dim sarTyCd As String = ""
                    Dim ocrnDt As String = ""
                    ' totItemCnt comes from the table column, not from counting rows here, so it
                    ' can differ from the number of itemList entries sent.
                    Dim totItemCnt As Integer = 0
                    Dim totTaxblAmt As Decimal = 0
                    Dim totTaxAmt As Decimal = 0
                    Dim totAmt As Decimal = 0
                    Dim remark As String = ""

                    'itemList
                    Dim itemSeq As Integer
                    ' Per-item values are overwritten on every row before they are used, so they
                    ' need no initial values.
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

                    ' Each pass overwrites the header variables, so after the loop they hold the
                    ' values from the last row read.
                    While reader.Read()

                        orgSarNo = Convert.ToInt32(reader("orgSarNo"))
                        regTyCd = reader("regTyCd").ToString()
                        ' Only custTpin, custNm, custBhfId and remark are checked for DBNull; they
                        ' become Nothing, which JsonConvert.ToString writes as the JSON literal
                        ' null. A DBNull in a numeric column makes Convert throw
                        ' InvalidCastException and ends this phase in the Catch.
                        custTpin = If(IsDBNull(reader("custTpin")), Nothing, reader("custTpin").ToString())
                        custNm = If(IsDBNull(reader("custNm")), Nothing, reader("custNm").ToString())
                        custBhfId = If(IsDBNull(reader("custBhfId")), Nothing, reader("custBhfId").ToString())
                        sarTyCd = reader("sarTyCd").ToString()
                        ' ocrnDt is later wrapped in plain quotes rather than escaped, so it must
                        ' not contain a double quote or backslash. A NULL cfmDt gives an empty
                        ' string here.
                        ocrnDt = reader("ocrnDt").ToString()
                        totItemCnt = Convert.ToInt32(reader("totItemCnt"))
                        totTaxblAmt = Convert.ToDecimal(reader("totTaxblAmt"))
                        totTaxAmt = Convert.ToDecimal(reader("totTaxAmt"))
                        totAmt = Convert.ToDecimal(reader("totAmt"))
                        remark = If(IsDBNull(reader("remark")), Nothing, reader("remark").ToString())

                        itemSeq = CInt(reader("itemSeq"))
                        itemCd = reader("itemCd").ToString()
                        itemClsCd = reader("itemClsCd").ToString()
                        itemNm = reader("itemNm").ToString()
                        pkgUnitCd = reader("pkgUnitCd").ToString()
                        pkg = Convert.ToInt32(reader("pkg"))
                        qtyUnitCd = reader("qtyUnitCd").ToString()
                        ' If the column holds a fraction, Convert.ToInt32 rounds to the nearest
                        ' even integer, so 2.5 is sent as 2 and 3.5 as 4.
                        qty = Convert.ToInt32(reader("qty"))
                        prc = Convert.ToDecimal(reader("prc"))
                        splyAmt = Convert.ToDecimal(reader("splyAmt"))
                        taxblAmt = Convert.ToDecimal(reader("taxblAmt"))
                        vatCatCd = reader("vatCatCd").ToString()
                        taxAmt = Convert.ToDecimal(reader("taxAmt"))
                        totDcAmt = Convert.ToDecimal(reader("totDcAmt"))
                        ' The SELECT lists totAmt twice, and both entries are the same table
                        ' column, so totAmt1 always equals the header totAmt for this row.
                        totAmt1 = Convert.ToDecimal(reader("totAmt"))

                        '' Use itemSeq or another unique identifier for each item
                        Dim jsonItem As String = "{" & vbCrLf & "                ""itemSeq"": " & itemSeq & "," & vbCrLf & "                ""itemCd"": " & JsonConvert.ToString(itemCd) & ","
                        ' Each item is built as indented JSON text; the line breaks and spaces are
                        ' whitespace between tokens and do not change the object.
                        jsonItem += vbCrLf & "                ""itemClsCd"": " & JsonConvert.ToString(itemClsCd) & ","
                        jsonItem += vbCrLf & "                ""itemNm"": " & JsonConvert.ToString(itemNm) & ","
                        jsonItem += vbCrLf & "                ""pkgUnitCd"": " & JsonConvert.ToString(pkgUnitCd) & ","
                        ' Integer fields such as pkg and qty go in unquoted as JSON numbers, and
                        ' text fields are escaped by JsonConvert.ToString.
                        jsonItem += vbCrLf & "                ""pkg"": " & pkg & ","
                        jsonItem += vbCrLf & "                ""qtyUnitCd"": " & JsonConvert.ToString(qtyUnitCd) & ","
                        jsonItem += vbCrLf & "                ""qty"": " & qty & ","
                        ' Text is written as an escaped JSON string and decimals in invariant
                        ' form, so a quote in a name or a ',' culture keeps the body valid JSON.
                        jsonItem += vbCrLf & "                ""prc"": " & JsonConvert.ToString(prc) & ","
                        jsonItem += vbCrLf & "                ""splyAmt"": " & JsonConvert.ToString(splyAmt) & ","
                        jsonItem += vbCrLf & "                ""taxblAmt"": " & JsonConvert.ToString(taxblAmt) & ","
                        jsonItem += vbCrLf & "                ""vatCatCd"": " & JsonConvert.ToString(vatCatCd) & ","
                        jsonItem += vbCrLf & "                ""taxAmt"": " & JsonConvert.ToString(taxAmt) & ","

                        jsonItem += vbCrLf & "                ""totDcAmt"": " & JsonConvert.ToString(totDcAmt) & ","

                        ' The last field closes the object without a trailing comma, which JSON
                        ' would not accept.
                        jsonItem += vbCrLf & "                ""totAmt"": " & JsonConvert.ToString(totAmt1) & vbCrLf & "            }"
                        allItemList.Add(jsonItem)

                        ' sarNo is read after the item is added, so it also ends up holding the
                        ' last row's value.
                        Sarno = reader("sarNo").ToString()

                    End While

                    ' tpin, bhfId, regTyCd, ocrnDt and the user fields are wrapped in plain quotes
                    ' without escaping, so the body stays valid JSON only while they contain no
                    ' double quote or backslash. The other text fields go through
                    ' JsonConvert.ToString.
                    Dim json As String = "{" & vbCrLf &
                        "           ""tpin"": """ & tpin & """," & vbCrLf &
                        "            ""bhfId"": """ & bhfId & """," & vbCrLf &
                        "            ""sarNo"": " & JsonConvert.ToString(Sarno) & "," & vbCrLf &
                        "            ""orgSarNo"": " & orgSarNo & "," & vbCrLf &
                        "            ""regTyCd"": """ & regTyCd & """," & vbCrLf &
                        "            ""custTpin"": " & JsonConvert.ToString(custTpin) & "," & vbCrLf &
                        "            ""custNm"": " & JsonConvert.ToString(custNm) & "," & vbCrLf &
                        "            ""custBhfId"": " & JsonConvert.ToString(custBhfId) & "," & vbCrLf &
                        "            ""sarTyCd"": " & JsonConvert.ToString(sarTyCd) & "," & vbCrLf &
                        "            ""ocrnDt"": """ & ocrnDt & """," & vbCrLf &
                        "            ""totItemCnt"": " & totItemCnt & "," & vbCrLf &
                        "            ""totTaxblAmt"": " & JsonConvert.ToString(totTaxblAmt) & "," & vbCrLf &
                        "            ""totTaxAmt"": " & JsonConvert.ToString(totTaxAmt) & "," & vbCrLf &
                        "            ""totAmt"": " & JsonConvert.ToString(totAmt) & "," & vbCrLf &
                        "            ""remark"": " & JsonConvert.ToString(remark) & "," & vbCrLf &
                        "            ""regrId"": """ & strUserid & """," & vbCrLf &
                        "            ""regrNm"":""" & strUserName & """," & vbCrLf &
                        "            ""modrNm"":""" & strUserName & """," & vbCrLf &
                        "            ""modrId"": """ & strUserid & """," & vbCrLf &
                        "            ""itemList"": [" & String.Join(",", allItemList) & "]" & vbCrLf &
                        "        }"
                    ' A new HttpClient is created for this post and disposed at End Using.
                    Using client As New HttpClient()

                        Dim url As String = BaseUrl + "/stock/saveStockItems"
                        Dim content = New StringContent(json, Encoding.UTF8, "application/json")

                        ' .Result blocks the calling thread until the post completes. The body is
                        ' then read whatever the status code, so an error body reaches the check
                        ' below and FnUpdateResultstaus just like a success body.
                        Dim response = client.PostAsync(url, content).Result
                        data = response.Content.ReadAsStringAsync().Result
                        ' The retry runs only when the response body contains this exact text.
                        If data.Contains("'custTpin': Must be a valid TPIN") Then
                            ' The pattern replaces a quoted custTpin value with the bare number
                            ' 1000000000, so "custTpin": "ABC" becomes "custTpin": 1000000000. A
                            ' null custTpin has no quotes, is not matched, and the second post
                            ' sends the same body.
                            json = System.Text.RegularExpressions.Regex.Replace(json, """custTpin"":\s*""[^""]*""", """custTpin"": 1000000000")

                            ' Post data using HttpClient
                            Using newClient As New HttpClient()
                                ' The retry posts to the same endpoint, and its response replaces
                                ' data, so only the second response is stored and shown.
                                Dim newUrl As String = BaseUrl + "/stock/saveStockItems"

                                ' Create the StringContent with the new JSON
                                Dim newContent = New StringContent(json, Encoding.UTF8, "application/json")

                                ' Send the POST request with the new content
                                Dim newResponse = client.PostAsync(newUrl, newContent).Result
                                ' Read the response data
                                data = newResponse.Content.ReadAsStringAsync().Result
                            End Using
                        End If

                        ' The invoice number is embedded as a SQL literal with single quotes
                        ' doubled, so O'Brien becomes O''Brien. Val gives the unused CustId
                        ' argument, so an invoice number with letters is stored too.
                        FnUpdateResultstaus(data, "UPDATE TblTransPurchaseSaleInfo SET resultDt = @resultDt, resultMsg = @resultMsg ,resultCd = @resultCd, data = @data WHERE spplrInvcNo = '" + spplrInvcNo.Replace("'", "''") + "'", Val(spplrInvcNo))
                    End Using
                    ' Shows the final response body of the item post. The call waits until the
                    ' user closes the box, so the master stock post does not start before then.
                    MessageBox.Show(data)
                End Using
            Catch ex As Exception
                ' Only the message reaches the console. If the exception comes before
                ' FnUpdateResultstaus, the result columns are not written for this phase.
                Console.WriteLine("An error occurred: " & ex.Message)
            End Try

            'update master stock
            Try
                ' Second phase: sends each row's item code with its quantity, whether or not the
                ' first phase succeeded.
                Dim data As String = ""
                'BUILD SALES FIRST!


                Dim selStockNEW As String = "SELECT '' AS tpin, '' AS bhfId, 'Admin' AS regrId, 'Admin' AS regrNm, 'Admin' AS modrNm, 'Admin' AS modrId, itemCd, qty AS rsdQty FROM TblTransPurchaseSaleInfo WHERE spplrInvcNo = @spplrInvcNo"
                ' qty is aliased to rsdQty, the field name used in each stockItemList entry.
                Using conn As New SqlConnection(con)
                    Dim cmd As New SqlCommand(selStockNEW, conn)
                    cmd.Parameters.AddWithValue("@spplrInvcNo", If(spplrInvcNo, ""))
                    conn.Open()
                    Dim reader As SqlDataReader = cmd.ExecuteReader()

                    Dim allItemListUpdateStock As New List(Of String)()
                    Dim itemCd As String
                    Dim qty As Integer
                    While reader.Read()
                        itemCd = reader("itemCd").ToString()
                        ' Each row's qty is sent as it is, so rows that share an itemCd produce
                        ' separate entries rather than one summed quantity.
                        qty = Convert.ToInt32(reader("rsdQty"))
                        ' Each entry has exactly two fields: the escaped item code and the integer
                        ' quantity.
                        Dim jsonItem As String = "{" & vbCrLf &
                            "                ""itemCd"": " & JsonConvert.ToString(itemCd) & "," & vbCrLf &
                            "                ""rsdQty"": " & qty & vbCrLf &
                            "            }"

                        allItemListUpdateStock.Add(jsonItem)
                    End While
                    ' This body carries no invoice fields, only the branch identifiers, the user
                    ' values and the item list. With no rows, stockItemList is an empty array.
                    Dim json As String = "{" & vbCrLf &
                        "            ""tpin"": """ & tpin & """," & vbCrLf &
                        "            ""bhfId"": """ & bhfId & """," & vbCrLf &
                        "            ""regrId"": """ & strUserid & """," & vbCrLf &
                        "            ""regrNm"": """ & strUserName & """," & vbCrLf &
                        "            ""modrNm"":""" & strUserName & """," & vbCrLf &
                        "            ""modrId"": """ & strUserid & """," & vbCrLf &
                        "            ""stockItemList"": [" & String.Join(",", allItemListUpdateStock) & "]" & vbCrLf &
                        "        }"


                    Using client As New HttpClient()


                        Dim url As String = BaseUrl + "/stockMaster/saveStockMaster"
                        Dim content1 = New StringContent(json, Encoding.UTF8, "application/json")
                        ' As in the first phase, the thread blocks on .Result. No retry is made
                        ' for this endpoint.
                        Dim response = client.PostAsync(url, content1).Result
                        data = response.Content.ReadAsStringAsync().Result
                        ' The response goes into the *Update result columns, so the two phases
                        ' keep separate results on the same invoice rows.
                        FnUpdateResultstaus(data, "UPDATE TblTransPurchaseSaleInfo SET resultDtUpdate = @resultDt, resultMsgUpdate = @resultMsg ,resultCdUpdate = @resultCd, dataUpdate = @data WHERE spplrInvcNo = '" + spplrInvcNo.Replace("'", "''") + "'", Val(spplrInvcNo))


                    End Using

                    ' Shows the master stock response, again waiting until the user closes it.
                    MessageBox.Show(data)
                End Using
            Catch ex As Exception
                ' A failure here leaves any result already stored by the item post in place, and
                ' only the console shows it.
                Console.WriteLine("An error occurred: " & ex.Message)
            End Try
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same two posts as FnUpdateStock, with the same queries, bodies, retry and result columns,
    ''' but with no message box, so it needs no user interaction. Errors reach only the console.
    ''' </summary>
    Private Sub FnUpdateStockInfo(spplrInvcNo As String)
        ' The outer Catch again discards whatever escapes the inner handlers.
        Try
            Try

                ' Stays empty if the post never runs; in this method data is used only as input to
                ' FnUpdateResultstaus.
                Dim data As String = ""
                'BUILD SALES FIRST!


                'SALES

                Dim selStockQuery As String = "SELECT '' tpin, '' bhfId, spplrInvcNo sarNo, 0 orgSarNo, 'M' regTyCd, spplrTpin custTpin, spplrNm custNm, spplrBhfId custBhfId, pmtTyCd sarTyCd, CONVERT(VARCHAR(8), cfmDt, 112) AS   ocrnDt, totItemCnt, totTaxblAmt, totTaxAmt, totAmt, remark, 'ADMIN' regrId, 'ADMIN' regrNm, 'ADMIN' modrNm, 'ADMIN' modrId, itemSeq, itemCd, itemClsCd, itemNm, pkgUnitCd, pkg, qtyUnitCd, qty, prc, splyAmt, taxblAmt, vatCatCd, vatAmt AS taxAmt, dcAmt totDcAmt, totAmt FROM TblTransPurchaseSaleInfo WHERE spplrInvcNo = @spplrInvcNo"
                ' One row per item line with the invoice columns repeated, exactly as in the first
                ' phase of FnUpdateStock.
                Using conn As New SqlConnection(con)
                    Dim cmd As New SqlCommand(selStockQuery, conn)
                    ' A Nothing invoice number queries for an empty spplrInvcNo. It then throws at
                    ' Replace before any result is stored.
                    cmd.Parameters.AddWithValue("@spplrInvcNo", If(spplrInvcNo, ""))
                    conn.Open()

                    ' An invoice with no rows keeps the defaults below and posts an empty
                    ' itemList.
                    Dim reader As SqlDataReader = cmd.ExecuteReader()

                    Dim allItemList As New List(Of String)()
                    Dim Sarno As String = ""
                    Dim orgSarNo As Integer = 0
                    Dim regTyCd As String = ""
                    Dim custTpin As String = ""
                    Dim custNm As String = ""
                    Dim custBhfId As String = ""
                    Dim sarTyCd As String = ""
                    Dim ocrnDt As String = ""
                    Dim totItemCnt As Integer = 0
                    Dim totTaxblAmt As Decimal = 0
                    Dim totTaxAmt As Decimal = 0
                    Dim totAmt As Decimal = 0
                    Dim remark As String = ""

                    'itemList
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

                    ' Header fields and sarNo end up holding the last row's values, as in
                    ' FnUpdateStock.
                    While reader.Read()

                        orgSarNo = Convert.ToInt32(reader("orgSarNo"))
                        regTyCd = reader("regTyCd").ToString()
                        ' Only these four columns and remark tolerate DBNull; a NULL in a numeric
                        ' column throws InvalidCastException and skips to the Catch.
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

                        itemSeq = CInt(reader("itemSeq"))
                        itemCd = reader("itemCd").ToString()
                        itemClsCd = reader("itemClsCd").ToString()
                        itemNm = reader("itemNm").ToString()
                        pkgUnitCd = reader("pkgUnitCd").ToString()
                        pkg = Convert.ToInt32(reader("pkg"))
                        qtyUnitCd = reader("qtyUnitCd").ToString()
                        ' A fractional quantity is rounded to the nearest even integer before it
                        ' is sent.
                        qty = Convert.ToInt32(reader("qty"))
                        prc = Convert.ToDecimal(reader("prc"))
                        splyAmt = Convert.ToDecimal(reader("splyAmt"))
                        taxblAmt = Convert.ToDecimal(reader("taxblAmt"))
                        vatCatCd = reader("vatCatCd").ToString()
                        taxAmt = Convert.ToDecimal(reader("taxAmt"))
                        totDcAmt = Convert.ToDecimal(reader("totDcAmt"))
                        ' Reads the same table column as the header totAmt, so the two values
                        ' match per row.
                        totAmt1 = Convert.ToDecimal(reader("totAmt"))

                        '' Use itemSeq or another unique identifier for each item
                        Dim jsonItem As String = "{" & vbCrLf & "                ""itemSeq"": " & itemSeq & "," & vbCrLf & "                ""itemCd"": " & JsonConvert.ToString(itemCd) & ","
                        jsonItem += vbCrLf & "                ""itemClsCd"": " & JsonConvert.ToString(itemClsCd) & ","
                        jsonItem += vbCrLf & "                ""itemNm"": " & JsonConvert.ToString(itemNm) & ","
                        jsonItem += vbCrLf & "                ""pkgUnitCd"": " & JsonConvert.ToString(pkgUnitCd) & ","
                        jsonItem += vbCrLf & "                ""pkg"": " & pkg & ","
                        jsonItem += vbCrLf & "                ""qtyUnitCd"": " & JsonConvert.ToString(qtyUnitCd) & ","
                        jsonItem += vbCrLf & "                ""qty"": " & qty & ","
                        ' Decimals go through JsonConvert.ToString, so the separator is a period
                        ' whatever the current culture.
                        jsonItem += vbCrLf & "                ""prc"": " & JsonConvert.ToString(prc) & ","
                        jsonItem += vbCrLf & "                ""splyAmt"": " & JsonConvert.ToString(splyAmt) & ","
                        jsonItem += vbCrLf & "                ""taxblAmt"": " & JsonConvert.ToString(taxblAmt) & ","
                        jsonItem += vbCrLf & "                ""vatCatCd"": " & JsonConvert.ToString(vatCatCd) & ","
                        jsonItem += vbCrLf & "                ""taxAmt"": " & JsonConvert.ToString(taxAmt) & ","

                        jsonItem += vbCrLf & "                ""totDcAmt"": " & JsonConvert.ToString(totDcAmt) & ","

                        ' Closes the item object without a trailing comma.
                        jsonItem += vbCrLf & "                ""totAmt"": " & JsonConvert.ToString(totAmt1) & vbCrLf & "            }"
                        allItemList.Add(jsonItem)

                        Sarno = reader("sarNo").ToString()

                    End While

                    ' Fields in plain quotes are not escaped and must be free of double quotes and
                    ' backslashes for the body to parse.
                    Dim json As String = "{" & vbCrLf &
                        "           ""tpin"": """ & tpin & """," & vbCrLf &
                        "            ""bhfId"": """ & bhfId & """," & vbCrLf &
                        "            ""sarNo"": " & JsonConvert.ToString(Sarno) & "," & vbCrLf &
                        "            ""orgSarNo"": " & orgSarNo & "," & vbCrLf &
                        "            ""regTyCd"": """ & regTyCd & """," & vbCrLf &
                        "            ""custTpin"": " & JsonConvert.ToString(custTpin) & "," & vbCrLf &
                        "            ""custNm"": " & JsonConvert.ToString(custNm) & "," & vbCrLf &
                        "            ""custBhfId"": " & JsonConvert.ToString(custBhfId) & "," & vbCrLf &
                        "            ""sarTyCd"": " & JsonConvert.ToString(sarTyCd) & "," & vbCrLf &
                        "            ""ocrnDt"": """ & ocrnDt & """," & vbCrLf &
                        "            ""totItemCnt"": " & totItemCnt & "," & vbCrLf &
                        "            ""totTaxblAmt"": " & JsonConvert.ToString(totTaxblAmt) & "," & vbCrLf &
                        "            ""totTaxAmt"": " & JsonConvert.ToString(totTaxAmt) & "," & vbCrLf &
                        "            ""totAmt"": " & JsonConvert.ToString(totAmt) & "," & vbCrLf &
                        "            ""remark"": " & JsonConvert.ToString(remark) & "," & vbCrLf &
                        "            ""regrId"": """ & strUserid & """," & vbCrLf &
                        "            ""regrNm"":""" & strUserName & """," & vbCrLf &
                        "            ""modrNm"":""" & strUserName & """," & vbCrLf &
                        "            ""modrId"": """ & strUserid & """," & vbCrLf &
                        "            ""itemList"": [" & String.Join(",", allItemList) & "]" & vbCrLf &
                        "        }"
                    Using client As New HttpClient()

                        Dim url As String = BaseUrl + "/stock/saveStockItems"
                        Dim content = New StringContent(json, Encoding.UTF8, "application/json")

                        ' Blocks until the response arrives and reads the body regardless of the
                        ' status code.
                        Dim response = client.PostAsync(url, content).Result
                        data = response.Content.ReadAsStringAsync().Result
                        ' Retries only on this exact response text, replacing a quoted custTpin
                        ' with 1000000000; a null custTpin is left unchanged.
                        If data.Contains("'custTpin': Must be a valid TPIN") Then
                            json = System.Text.RegularExpressions.Regex.Replace(json, """custTpin"":\s*""[^""]*""", """custTpin"": 1000000000")

                            ' Post data using HttpClient
                            Using newClient As New HttpClient()
                                ' The retried response overwrites data, so only it is stored.
                                Dim newUrl As String = BaseUrl + "/stock/saveStockItems"

                                ' Create the StringContent with the new JSON
                                Dim newContent = New StringContent(json, Encoding.UTF8, "application/json")

                                ' Send the POST request with the new content
                                Dim newResponse = client.PostAsync(newUrl, newContent).Result
                                ' Read the response data
                                data = newResponse.Content.ReadAsStringAsync().Result
                            End Using
                        End If

                        ' Records the response in the same columns as the stock-items post in
                        ' FnUpdateStock.
                        FnUpdateResultstaus(data, "UPDATE TblTransPurchaseSaleInfo SET resultDt = @resultDt, resultMsg = @resultMsg ,resultCd = @resultCd, data = @data WHERE spplrInvcNo = '" + spplrInvcNo.Replace("'", "''") + "'", Val(spplrInvcNo))
                    End Using
                End Using
            Catch ex As Exception
                ' If the exception comes before FnUpdateResultstaus, nothing is stored for this
                ' phase, and the master stock post still runs.
                Console.WriteLine("An error occurred: " & ex.Message)
            End Try

            'update master stock
            Try
                ' Second phase, run even when the item post failed.
                Dim data As String = ""
                'BUILD SALES FIRST!


                Dim selStockNEW As String = "SELECT '' AS tpin, '' AS bhfId, 'Admin' AS regrId, 'Admin' AS regrNm, 'Admin' AS modrNm, 'Admin' AS modrId, itemCd, qty AS rsdQty FROM TblTransPurchaseSaleInfo WHERE spplrInvcNo = @spplrInvcNo"
                ' Returns itemCd with qty aliased to rsdQty, one row per item line.
                Using conn As New SqlConnection(con)
                    Dim cmd As New SqlCommand(selStockNEW, conn)
                    cmd.Parameters.AddWithValue("@spplrInvcNo", If(spplrInvcNo, ""))
                    conn.Open()
                    Dim reader As SqlDataReader = cmd.ExecuteReader()

                    Dim allItemListUpdateStock As New List(Of String)()
                    Dim itemCd As String
                    Dim qty As Integer
                    While reader.Read()
                        itemCd = reader("itemCd").ToString()
                        ' Rows that share an itemCd are sent as separate entries, each with its
                        ' own quantity.
                        qty = Convert.ToInt32(reader("rsdQty"))
                        Dim jsonItem As String = "{" & vbCrLf &
                            "                ""itemCd"": " & JsonConvert.ToString(itemCd) & "," & vbCrLf &
                            "                ""rsdQty"": " & qty & vbCrLf &
                            "            }"

                        allItemListUpdateStock.Add(jsonItem)
                    End While
                    ' With no rows, stockItemList is posted as an empty array.
                    Dim json As String = "{" & vbCrLf &
                        "            ""tpin"": """ & tpin & """," & vbCrLf &
                        "            ""bhfId"": """ & bhfId & """," & vbCrLf &
                        "            ""regrId"": """ & strUserid & """," & vbCrLf &
                        "            ""regrNm"": """ & strUserName & """," & vbCrLf &
                        "            ""modrNm"":""" & strUserName & """," & vbCrLf &
                        "            ""modrId"": """ & strUserid & """," & vbCrLf &
                        "            ""stockItemList"": [" & String.Join(",", allItemListUpdateStock) & "]" & vbCrLf &
                        "        }"


                    Using client As New HttpClient()


                        Dim url As String = BaseUrl + "/stockMaster/saveStockMaster"
                        Dim content1 = New StringContent(json, Encoding.UTF8, "application/json")
                        ' Blocks on .Result; no retry is made for the master stock endpoint.
                        Dim response = client.PostAsync(url, content1).Result
                        data = response.Content.ReadAsStringAsync().Result
                        ' Stores the response in the *Update columns, separate from the item
                        ' post's result columns.
                        FnUpdateResultstaus(data, "UPDATE TblTransPurchaseSaleInfo SET resultDtUpdate = @resultDt, resultMsgUpdate = @resultMsg ,resultCdUpdate = @resultCd, dataUpdate = @data WHERE spplrInvcNo = '" + spplrInvcNo.Replace("'", "''") + "'", Val(spplrInvcNo))


                    End Using


                End Using
            Catch ex As Exception
                ' A failure here is written to the console only, and any stored item post result
                ' stays in place.
                Console.WriteLine("An error occurred: " & ex.Message)
            End Try
        Catch ex As Exception

        End Try

    End Sub

End Module
