Imports System.Collections.Specialized.BitVector32
Imports System.Data.SqlClient
Imports System.Globalization
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Module ModuleAPI
    Public strSerUpdate As String
    Public StrAction As String
    Dim reader As SqlDataReader
    Public InvId As Long
    Public strUserName As String = "Admin"
    Public strUserid As String = "1"
    Public excmd As String = ""
    Public SqlServerName As String = ""
    Public TrType As String = ""
    Public TrTypeSave As String = ""
    Public TrTypeSaveSplit As String = ""
    Public Type As String
    Public CompanyCode As String = ""
    Public Network As String = ""
    Public CDKey As String = ""
    Public PRODUCT As String = ""
    Public Url As String = ""
    Public gspusername As String = ""
    Public gsppassword As String = ""
    Public gspcredential As String = ""
    Public gtGSTIN As String = ""
    Dim dt As New DataTable
    Dim applicationid As String
    Dim ParentId As Integer
    Public strLocalurl As String = ""
    Public BaseUrl As String = "http://localhost:7171/zrasandboxvsdc/"
    Public con As String
    Public tpin As String = ""
    Public bhfId As String = ""
    Public dvcSrlNo As String = ""

    ''' <summary>
    ''' Expects one argument made of fields joined by "æ": action, SQL Server name, company
    ''' database, supplier invoice number, then optional "~"-separated BaseUrl~tpin~bhfId.
    ''' </summary>
    Sub Main(args() As String)
        ' Only args(0) is read, so this guard stops the split below from running on an empty
        ' argument array.
        If args.Length = 0 Then
            MsgBox("Please enter an argument. There is no argument provided!", MsgBoxStyle.Information)
            Exit Sub
        End If
        strSerUpdate = args(0)
        ' For example, "SAVESTOCKITEMSæSRVæCOMPæ1042" gives action "SAVESTOCKITEMS", server "SRV",
        ' database "COMP" and Fields(3) "1042". An argument with fewer than three fields throws at
        ' Fields(1) or Fields(2).
        Dim Fields() As String = strSerUpdate.Split("æ")
        StrAction = Fields(0)
        SqlServerName = Fields(1)
        CompanyCode = Fields(2)
        ' The fifth field is optional. When present, it must split on "~" into at least three
        ' pieces, for example "A~B~C", or VsdcFields(1) or VsdcFields(2) throws.
        If Fields.Length > 4 AndAlso Fields(4) <> "" Then
            Dim VsdcFields() As String = Fields(4).Split("~")
            BaseUrl = VsdcFields(0)
            tpin = VsdcFields(1)
            bhfId = VsdcFields(2)
        End If
        ' con is built before dispatch because every database helper in the module reads this
        ' field rather than taking a connection string from its caller.
        con = "Data Source=" & SqlServerName & ";Initial Catalog=" & CompanyCode & ";Persist Security Info=True;User ID=sa;Password=YOUR_DB_PASSWORD"
        ' Each of the three recognised actions also needs Fields(3). Any other action ends Main
        ' without doing any work.
        If StrAction = "SAVESTOCKITEMS" Then
            FnUpdateStock(Fields(3))
        ElseIf StrAction = "SAVESTOCKMASTER" Then
            FnUpdateStockInfo(Fields(3))
        ElseIf StrAction = "UPDATEITEMSTOCKPURCHASE" Then
            FnUpdateStockItemInfo(Fields(3))
        End If
    End Sub

#Region "EINVOICE"
    ''' <summary>
    ''' Turns a database value into the narrowest JSON token it fits. DBNull or blank text becomes
    ''' JSON null. After that it tries integer, then decimal, then date, then falls back to plain
    ''' text. For example, "12" becomes an integer, "12.50" a decimal and "abc" a string. Callers
    ''' must pass a non-Nothing value, because ToString is called on it directly.
    ''' </summary>
    Public Function SafeParse(value As Object) As JToken
        If value Is DBNull.Value OrElse value.ToString().Trim() = "" Then
            Return JValue.CreateNull()
        End If

        Dim strValue As String = value.ToString().Trim()

        ' Try parsing as Int
        Dim intValue As Integer
        ' Integer is tried first so that whole numbers stay integral. A number outside the Int32
        ' range, such as "3000000000", fails here and becomes a decimal below.
        If Integer.TryParse(strValue, intValue) Then
            Return New JValue(intValue)
        End If

        ' Try parsing as Decimal (for amounts etc.)
        Dim decValue As Decimal
        If Decimal.TryParse(strValue, decValue) Then
            Return New JValue(decValue)
        End If

        ' Try parsing as DateTime
        Dim dateValue As DateTime
        ' Only non-numeric text reaches this step. Like Decimal.TryParse above, it parses with the
        ' current culture, so the same text can give different results on machines with different
        ' regional settings.
        If DateTime.TryParse(strValue, dateValue) Then
            Return New JValue(dateValue)
        End If

        ' Default fallback to string
        Return New JValue(strValue)
    End Function
    ''' <summary>
    ''' Fills a table from the query over con. SqlDataAdapter.Fill opens and closes the connection
    ''' itself. On any error the user sees a message box and the table comes back with whatever rows
    ''' it held, which is none if the query failed.
    ''' </summary>
    Private Function GetData(query As String) As DataTable
        Dim dt As New DataTable()
        Try
            Using conn As New SqlConnection(con)
                Using cmd As New SqlCommand(query, conn)
                    Dim da As New SqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Database error: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Returns the first column of the first row as text. It returns an empty string when there is
    ''' no row, when the value is DBNull, or when any exception occurs, so callers cannot tell a
    ''' missing value from a failure.
    ''' </summary>
    Public Function GetTableValue(tableName As String, fieldToSearch As String, Optional condition As String = "", Optional conncestr As String = "") As String
        Dim value As String = String.Empty
        Try
            Dim connectionString As String = String.Empty
            connectionString = con
            Using connection As New SqlConnection(connectionString)
                If connection.State = ConnectionState.Closed Then
                    connection.Open()
                End If
                ' Construct the query to search for the field value in the specified table
                Dim query As String = "Select " & fieldToSearch & " as Field1 from " & tableName & " " & condition
                Dim command As New SqlCommand(query, connection)
                ' Execute the command and get the result
                Dim result As Object = command.ExecuteScalar()
                ' If the result is not null, convert it to string
                If result IsNot Nothing AndAlso result IsNot DBNull.Value Then
                    value = Convert.ToString(result)
                End If
            End Using
        Catch ex As Exception
        End Try
        Return value
    End Function
    ''' <summary>
    ''' Returns the tax-exclusive unit rate of an item on an invoice. An itemid of 0, or no matching
    ''' row, returns 0. A non-numeric itemid makes CDbl throw, which the Catch also turns into 0.
    ''' </summary>
    Public Function GetRateExclusive(ByVal itemid As String, ByVal invid As String) As Double
        Try
            Dim RateExclusive As Double
            Dim Rate As Double
            Dim Amount As Double
            Dim d As Double = 0
            Dim p As Double = 0
            Dim pp As Double = 0
            Dim gst As Double = 0
            Dim cs As Double = 0
            Dim GSTPER As Double = 0
            Dim EDCessPer As Double = 0
            Dim EDCessPer2 As Double = 0
            Dim RateInclusive As Double = 0
            Dim SRate As Double = 0
            If CDbl(itemid) <> 0 Then
                Dim connectionString As String
                connectionString = con
                Dim cb1 As String = ""
                ' StrAction picks the source of the rate. PURCHASE and PURCHASERETURN read
                ' tblPurchaseItem.Rate, STOCK reads tblStockJournalDetail.PRATE, and every other
                ' action reads tblsalesItem.Rate. The GST and cess figures always come from
                ' VWSTOCKQTY.
                If StrAction = "PURCHASE" Or StrAction = "PURCHASERETURN" Then
                    cb1 = "SELECT distinct   isnull(GSTPER,0) as GSTPER,isnull(s.EDCessPer,0) as EDCessPer,isnull(s.EDCessPer2,0)
as  EDCessPer2, isnull(s.RateInclusive,0) as  RateInclusive, isnull(I.Rate,0) as  SRate
FROM tblPurchaseItem I INNER JOIN VWSTOCKQTY S ON I.ItemID = S.ITEMID WHERE i.InvID = @invid  and  I.ItemID = @itemid"

                ElseIf StrAction = "STOCK" Then
                    cb1 = "SELECT distinct   isnull(GSTPER,0) as GSTPER,isnull(s.EDCessPer,0) as EDCessPer,isnull(s.EDCessPer2,0)
as  EDCessPer2, isnull(s.RateInclusive,0) as  RateInclusive, isnull(I.PRATE,0) as  SRate
FROM tblStockJournalDetail I INNER JOIN VWSTOCKQTY S ON I.ItemID = S.ITEMID WHERE i.InvID = @invid  and  I.ItemID = @itemid"

                Else
                    cb1 = "SELECT distinct   isnull(GSTPER,0) as GSTPER,isnull(s.EDCessPer,0) as EDCessPer,isnull(s.EDCessPer2,0)
as  EDCessPer2, isnull(s.RateInclusive,0) as  RateInclusive, isnull(I.Rate,0) as  SRate
FROM tblsalesItem I INNER JOIN VWSTOCKQTY S ON I.ItemID = S.ITEMID WHERE i.InvID = @invid  and  I.ItemID = @itemid"

                End If
                Using connection As New SqlConnection(connectionString)
                    Dim cmd As New SqlCommand(cb1, connection)
                    cmd.Parameters.AddWithValue("@invid", invid)
                    cmd.Parameters.AddWithValue("@itemid", itemid)
                    connection.Open()
                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        ' Only the first row is used. If DISTINCT yields several rows for the same
                        ' item and invoice, the rest are ignored.
                        If reader.Read() Then
                            GSTPER = CDbl(SafeParse(reader("GSTPER")))
                            RateInclusive = Convert.ToDouble(reader("RateInclusive"))
                            EDCessPer = Convert.ToDouble(reader("EDCessPer"))
                            EDCessPer2 = Convert.ToDouble(reader("EDCessPer2"))
                            SRate = Convert.ToDouble(reader("SRate"))
                            ' RateInclusive acts as a flag: any value of 1 or more means the
                            ' stored rate already contains GST. For example, SRate 118 with GSTPER
                            ' 18 gives 118 / 1.18 = 100, while a flag of 0 returns 118 unchanged.
                            If RateInclusive >= 1 Then
                                RateExclusive = SRate / (1 + (GSTPER / 100))
                            Else
                                RateExclusive = SRate
                            End If
                            gst = GSTPER
                            cs = EDCessPer
                            pp = EDCessPer2

                        End If
                    End Using
                End Using
            End If
            ' d and p are always 0 here, so Rate equals RateExclusive and that is the value
            ' returned.
            Rate = RateExclusive + (d * p / 10000)
            Amount = Rate / (1 + (gst / 100) + (gst * (cs + pp) / 10000))
            GetRateExclusive = Rate
        Catch ex As Exception
            GetRateExclusive = 0
        End Try
    End Function
    ''' <summary>
    ''' Walks a JSON tree recursively and replaces any object property whose string value is exactly
    ''' "null" with a real JSON null. The match is case-sensitive, so "NULL" stays as it is. Arrays
    ''' are descended into, but a "null" string sitting directly in an array is not replaced,
    ''' because only object properties are tested.
    ''' </summary>
    Public Sub ReplaceNullStrings(token As JToken)
        If token.Type = JTokenType.Object Then
            Dim obj As JObject = CType(token, JObject)
            For Each prop As JProperty In obj.Properties().ToList()
                If prop.Value.Type = JTokenType.String AndAlso prop.Value.ToString() = "null" Then
                    prop.Value = JValue.CreateNull()
                Else
                    ReplaceNullStrings(prop.Value)
                End If
            Next
        ElseIf token.Type = JTokenType.Array Then
            Dim arr As JArray = CType(token, JArray)
            For Each item As JToken In arr
                ReplaceNullStrings(item)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Expects yyyyMMdd text. A date more than 30 days before or after today is replaced by today,
    ''' and a date exactly 30 days away is kept. Text that does not parse, including Nothing, also
    ''' yields today in yyyyMMdd form.
    ''' </summary>
    Public Function ValidateAndCorrectDate(salesDt As String) As String
        Try
            Dim parsedDate As DateTime = DateTime.ParseExact(salesDt, "yyyyMMdd", CultureInfo.InvariantCulture)
            Dim today As DateTime = DateTime.Today
            If parsedDate < today.AddDays(-30) OrElse parsedDate > today.AddDays(30) Then
                parsedDate = today
            End If
            Return parsedDate.ToString("yyyyMMdd")
        Catch
            Return DateTime.Today.ToString("yyyyMMdd")
        End Try
    End Function

    ''' <summary>
    ''' Runs the caller's update query with values taken from the response JSON. The query text must
    ''' use exactly the parameter names this method binds for the current StrAction. Any failure,
    ''' including a missing resultDt or resultMsg key, is only written to the console and never
    ''' reaches the caller.
    ''' </summary>
    Public Sub FnUpdateResultstaus(ByVal jsonString As String, ByVal query As String, ByVal CustId As Decimal)
        Try
            Dim connectionString As String = con
            Dim json As JObject = JObject.Parse(jsonString)
            Dim resultDt As String = json("resultDt").ToString()
            Dim resultMsg As String = json("resultMsg").ToString()
            Dim resultCd As String = ""
            Dim data As String = ""
            Using connection As New SqlConnection(connectionString)
                Using command As New SqlCommand(query, connection)
                    command.Parameters.AddWithValue("@resultDt", resultDt)
                    command.Parameters.AddWithValue("@resultMsg", resultMsg)
                    ' CUSTOMER binds CustId as @lid and ITEM binds it as @ItemID. The four stock
                    ' actions do not bind CustId at all; instead they bind @resultCd and @data.
                    If StrAction = "CUSTOMER" Then
                        command.Parameters.AddWithValue("@lid", CustId)
                    ElseIf StrAction = "ITEM" Then
                        command.Parameters.AddWithValue("@ItemID", CustId)
                    ElseIf StrAction = "SAVESTOCKITEMS" Or StrAction = "SAVESTOCKMASTER" Or StrAction = "UPDATEIMPORTITEMS" Or StrAction = "UPDATEITEMSTOCKPURCHASE" Then
                        resultCd = json("resultCd").ToString()
                        ' ToString on the nested data token gives its whole JSON text, which is
                        ' stored in the database as a single string.
                        data = json("data").ToString()
                        command.Parameters.AddWithValue("@resultCd", resultCd)
                        command.Parameters.AddWithValue("@data", data)
                    End If
                    connection.Open()
                    Dim rowsAffected As Integer = command.ExecuteNonQuery()
                    ' An update that matches no row is only logged, so a wrong key fails silently
                    ' apart from the console message.
                    If rowsAffected > 0 Then
                        Console.WriteLine("Record updated successfully.")
                    Else
                        Console.WriteLine("No record found with the specified lid.")
                    End If
                End Using
            End Using
        Catch ex As Exception
            Console.WriteLine("An error occurred: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Inserts one TblBranchInfo row for each entry in data.bhflist, reusing one open connection
    ''' for all of them. A missing or empty list is logged and nothing is written.
    ''' </summary>
    Private Sub InsertBranchInfo(json As JObject)
        Dim bhfList As JArray = json.SelectToken("data.bhflist")
        If bhfList Is Nothing OrElse Not bhfList.HasValues Then
            Console.WriteLine("No 'bhflist' array found in the JSON.")
            Return
        End If
        Dim connectionString As String = con
        Using connection As New SqlConnection(connectionString)
            connection.Open()
            ' Each element must be a JSON object, or the For Each conversion throws. Any such
            ' exception escapes this method, because it has no outer Try.
            For Each item As JObject In bhfList
                ' The ?. operator yields Nothing for absent keys. Together with the IsNullOrEmpty
                ' checks below, absent or empty values are stored as database NULL.
                Dim tin As String = item("tin")?.ToString()
                ' This local hides the module-level bhfId field, so inserting branches never
                ' changes the value Main set.
                Dim bhfId As String = item("bhfId")?.ToString()
                Dim bhfNm As String = item("bhfNm")?.ToString()
                Dim bhfSttsCd As String = item("bhfSttsCd")?.ToString()
                Dim prvncNm As String = item("prvncNm")?.ToString()
                Dim dstrtNm As String = item("dstrtNm")?.ToString()
                Dim sctrNm As String = item("sctrNm")?.ToString()
                Dim locDesc As String = item("locDesc")?.ToString()
                Dim mgrNm As String = item("mgrNm")?.ToString()
                Dim mgrTelNo As String = item("mgrTelNo")?.ToString()
                Dim mgrEmail As String = item("mgrEmail")?.ToString()
                Dim hqYn As String = item("hqYn")?.ToString()
                Dim insertQuery As String = "INSERT INTO TblBranchInfo (
                    tin, bhfId, bhfNm, bhfSttsCd, prvncNm, dstrtNm, sctrNm, locDesc, 
                    mgrNm, mgrTelNo, mgrEmail, hqYn
                ) VALUES (
                    @tin, @bhfId, @bhfNm, @bhfSttsCd, @prvncNm, @dstrtNm, @sctrNm, @locDesc, 
                    @mgrNm, @mgrTelNo, @mgrEmail, @hqYn
                )"
                Using command As New SqlCommand(insertQuery, connection)
                    command.Parameters.AddWithValue("@tin", If(String.IsNullOrEmpty(tin), DBNull.Value, tin))
                    command.Parameters.AddWithValue("@bhfId", If(String.IsNullOrEmpty(bhfId), DBNull.Value, bhfId))
                    command.Parameters.AddWithValue("@bhfNm", If(String.IsNullOrEmpty(bhfNm), DBNull.Value, bhfNm))
                    command.Parameters.AddWithValue("@bhfSttsCd", If(String.IsNullOrEmpty(bhfSttsCd), DBNull.Value, bhfSttsCd))
                    command.Parameters.AddWithValue("@prvncNm", If(String.IsNullOrEmpty(prvncNm), DBNull.Value, prvncNm))
                    command.Parameters.AddWithValue("@dstrtNm", If(String.IsNullOrEmpty(dstrtNm), DBNull.Value, dstrtNm))
                    command.Parameters.AddWithValue("@sctrNm", If(String.IsNullOrEmpty(sctrNm), DBNull.Value, sctrNm))
                    command.Parameters.AddWithValue("@locDesc", If(String.IsNullOrEmpty(locDesc), DBNull.Value, locDesc))
                    command.Parameters.AddWithValue("@mgrNm", If(String.IsNullOrEmpty(mgrNm), DBNull.Value, mgrNm))
                    command.Parameters.AddWithValue("@mgrTelNo", If(String.IsNullOrEmpty(mgrTelNo), DBNull.Value, mgrTelNo))
                    command.Parameters.AddWithValue("@mgrEmail", If(String.IsNullOrEmpty(mgrEmail), DBNull.Value, mgrEmail))
                    command.Parameters.AddWithValue("@hqYn", If(String.IsNullOrEmpty(hqYn), DBNull.Value, hqYn))
                    ' The Try wraps each insert separately, so one failed row is logged and the
                    ' remaining branches are still inserted.
                    Try
                        Dim rows As Integer = command.ExecuteNonQuery()
                        Console.WriteLine("Inserted " & rows & " row(s) into TblBranchInfo.")
                    Catch ex As Exception
                        Console.WriteLine("Error inserting into TblBranchInfo: " & ex.Message)
                    End Try
                End Using
            Next
        End Using
    End Sub
    ''' <summary>
    ''' Writes the response back to the invoice row whose INVID equals CustId. PURCHASE and
    ''' PURCHASERETURN update tblPurchase with resultDt, resultMsg and resultCd. Every other action
    ''' updates tblSales with receipt fields from the nested data object. Unlike
    ''' FnUpdateResultstaus, it logs the error and then rethrows it.
    ''' </summary>
    Public Sub FnUpdateResultstausTrans(ByVal jsonString As String, ByVal CustId As Decimal)
        Try
            Dim connectionString As String = con
            Dim json As JObject = JObject.Parse(jsonString)
            Dim resultDt As String = json("resultDt").ToString()
            Dim resultMsg As String = json("resultMsg").ToString()
            Dim resultCd As String
            Dim rcptNo, intrlData, rcptSign, sdcId, mrcNo, qrCodeUrl As String
            Dim VsdcRcptPbctDate As Object
            If StrAction = "PURCHASE" Or StrAction = "PURCHASERETURN" Then
                resultCd = json("resultCd").ToString()
            Else
                ' For sales, data must contain all seven keys read below. A missing key makes
                ' ToString throw, which is logged and rethrown.
                Dim data As JObject = json("data")
                rcptNo = data("rcptNo").ToString()
                intrlData = data("intrlData").ToString()
                rcptSign = data("rcptSign").ToString()
                VsdcRcptPbctDate = data("vsdcRcptPbctDate").ToString()
                sdcId = data("sdcId").ToString()
                mrcNo = data("mrcNo").ToString()
                qrCodeUrl = data("qrCodeUrl").ToString()
            End If
            Dim query As String
            If StrAction = "PURCHASE" Or StrAction = "PURCHASERETURN" Then
                query = "UPDATE tblPurchase SET resultDt = @resultDt, resultMsg = @resultMsg, resultCd = @resultCd  WHERE INVID = @Invid"
            Else
                ' resultDt and resultMsg are parsed for every action but are bound only in the
                ' purchase branch, because this sales update does not use them.
                query = "UPDATE tblSales SET rcptNo = @rcptNo, intrlDATA = @intrlData, RcptSign = @rcptSign, VsdcRcptPbcDate = @VsdcRcptPbctDate, sdcld = @sdcId, mrcNo = @mrcNo, qrCodeUrl = @qrCodeUrl WHERE INVID = @Invid"
            End If
            Using connection As New SqlConnection(connectionString)
                Using command As New SqlCommand(query, connection)
                    If StrAction = "PURCHASE" Or StrAction = "PURCHASERETURN" Then
                        command.Parameters.AddWithValue("@resultDt", resultDt)
                        command.Parameters.AddWithValue("@resultMsg", resultMsg)
                        command.Parameters.AddWithValue("@resultCd", resultCd)
                    Else
                        command.Parameters.AddWithValue("@VsdcRcptPbctDate", VsdcRcptPbctDate)
                        command.Parameters.AddWithValue("@sdcId", sdcId)
                        command.Parameters.AddWithValue("@mrcNo", mrcNo)
                        command.Parameters.AddWithValue("@qrCodeUrl", qrCodeUrl)
                        command.Parameters.AddWithValue("@rcptNo", rcptNo)
                        command.Parameters.AddWithValue("@intrlData", intrlData)
                        command.Parameters.AddWithValue("@rcptSign", rcptSign)
                    End If
                    ' @Invid is bound outside the branch because both update statements filter on
                    ' INVID.
                    command.Parameters.AddWithValue("@Invid", CustId)
                    connection.Open()
                    Dim rowsAffected As Integer = command.ExecuteNonQuery()
                    If rowsAffected > 0 Then
                        Console.WriteLine("Record updated successfully.")
                    Else
                        Console.WriteLine("No record found with the specified INVID.")
                    End If
                End Using
            End Using
        Catch ex As Exception
            Console.WriteLine("An error occurred: " & ex.Message)
            ' Throw without an argument rethrows the original exception with its stack trace, so
            ' the caller sees the real failure after the console message.
            Throw
        End Try
    End Sub


#End Region
End Module
