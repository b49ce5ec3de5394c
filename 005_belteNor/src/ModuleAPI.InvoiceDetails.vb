' Provides a SQL-to-table helper, two functions that turn EnumDocType values into short code
' strings, and a set of plain data classes whose property names match the keys of an invoice JSON
' payload. getDt runs a query and returns its entire result as a DataTable. getDocType and
' getVehType only translate the value they are given. The nested classes hold no logic; caller
' code fills them, and Newtonsoft.Json writes each member under its own name by default, so
' renaming a member changes the JSON key. None of the members share state.
Imports Newtonsoft.Json
Imports System.Data.SqlClient

Partial Public Module ModuleAPI


    ''' <summary>
    ''' Opens a new connection on each call and runs strcmd exactly as given. It reads every row
    ''' into a fresh DataTable, which is returned typed as Object. The Using block disposes the
    ''' connection even if the query throws.
    ''' </summary>
    Public Function getDt(ByVal strcon As String, ByVal strcmd As String) As Object
        Using conaut As New SqlClient.SqlConnection(strcon)
            Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand(strcmd, conaut)
            command.Connection.Open()
            Dim reader As SqlDataReader = command.ExecuteReader()
            Dim myTable As DataTable = New DataTable()
            ' Load reads the reader to its end, so the table holds the whole result set before the
            ' connection is closed.
            myTable.Load(reader)
            conaut.Close()
            getDt = myTable
        End Using
    End Function
    ''' <summary>
    ''' Maps five document-type values to three-letter codes; for example, enumDTBillOfEntry gives
    ''' "BOE". Any other value matches no branch and returns the empty string set at the start.
    ''' </summary>
    Public Function getDocType(ByVal iDocType As EnumDocType) As String
        getDocType = ""
        Try
            If iDocType = EnumDocType.enumDTTaxInvoice Then
                getDocType = "INV"
            ElseIf iDocType = EnumDocType.enumDTBillOfSupply Then
                getDocType = "BIL"
            ElseIf iDocType = EnumDocType.enumDTBillOfEntry Then
                getDocType = "BOE"
            ElseIf iDocType = EnumDocType.enumDTDeliveryChellan Then
                getDocType = "CHL"
            ElseIf iDocType = EnumDocType.enumDTOthers Then
                getDocType = "OTH"
            End If

        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Compares the argument against EnumDocType members: enumDTTaxInvoice yields "R",
    ''' enumDTBillOfSupply yields "O", and every other value yields the empty string.
    ''' </summary>
    Public Function getVehType(ByVal iVehicleType As EnumDocType) As String
        getVehType = ""
        Try

            If iVehicleType = EnumDocType.enumDTTaxInvoice Then
                getVehType = "R"
            ElseIf iVehicleType = EnumDocType.enumDTBillOfSupply Then
                getVehType = "O"
            End If

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Newtonsoft.Json uses these property names as JSON keys by default, so they must keep this
    ''' exact spelling. RegRev is typed Object and can hold any value or Nothing.
    ''' </summary>
    Public Class TranDtls
        Public Property TaxSch As String
        Public Property SupTyp As String
        Public Property IgstOnIntra As String

        Public Property RegRev As Object

    End Class
    Public Class DocDtls
        Public Property Typ As String
        Public Property No As String
        Public Property Dt As String
    End Class

    ''' <summary>
    ''' Pin is Integer here but Long in the buyer, shipping and dispatch classes. Addr2 and Em are
    ''' Object and can be left as Nothing.
    ''' </summary>
    Public Class SellerDtls
        Public Property Loc As String
        Public Property Addr1 As String
        Public Property Gstin As String
        Public Property Addr2 As Object
        Public Property Pin As Integer
        Public Property Stcd As String
        Public Property Em As Object
        Public Property LglNm As String

    End Class
    Public Class BuyerDtls
        Public Property Loc As String
        Public Property Addr1 As String
        Public Property Gstin As String
        Public Property Addr2 As Object
        Public Property Pin As Long
        Public Property Pos As String
        Public Property Stcd As String
        Public Property LglNm As String

    End Class

    Public Class ShipDtls
        Public Property Loc As String
        Public Property Addr1 As String
        Public Property Gstin As String
        Public Property Addr2 As Object
        Public Property Pin As Long
        Public Property Stcd As String
        Public Property LglNm As String

    End Class

    Public Class DispDtls
        Public Property Loc As String
        Public Property Addr1 As String
        Public Property Gstin As String
        Public Property Addr2 As Object
        Public Property Pin As Long
        Public Property Stcd As String
        Public Property Nm As String

    End Class

    ''' <summary>
    ''' Amounts, rates and quantities are Decimal, which keeps base-ten values exact. SlNo and HsnCd
    ''' are strings, so any leading zeros are kept.
    ''' </summary>
    Public Class ItemList
        Public Property SgstAmt As Decimal
        Public Property Discount As Decimal
        Public Property OthChrg As Decimal
        Public Property IsServc As String
        Public Property TotAmt As Decimal
        Public Property CesNonAdvlAmt As Decimal
        Public Property HsnCd As String
        Public Property Unit As String
        Public Property CesRt As Decimal
        Public Property CgstAmt As Decimal
        Public Property CesAmt As Decimal
        Public Property PrdDesc As String
        Public Property UnitPrice As Decimal
        Public Property StateCesRt As Decimal
        Public Property AssAmt As Decimal
        Public Property GstRt As Decimal
        Public Property Qty As Decimal
        Public Property StateCesAmt As Decimal
        Public Property SlNo As String
        Public Property IgstAmt As Decimal
        Public Property TotItemVal As Decimal
    End Class
    ''' <summary>
    ''' Declares public fields rather than properties; Newtonsoft.Json serializes public fields as
    ''' well, so these names also become keys. HsnCode is Long, unlike the string HsnCd in ItemList,
    ''' and quantity is Integer, holding whole numbers only.
    ''' </summary>
    Public Class ItemListewaybill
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
    ''' Has no members, so an instance serializes as an empty JSON object.
    ''' </summary>
    Public Class ExpDtls

    End Class

    Public Class PayDtls
        Public Property PaidAmt As Decimal
        Public Property Crday As Decimal
        Public Property Nm As String
        Public Property PaymtDue As Decimal
    End Class

    Partial Public Class ValDtls
        Public Property CgstVal As Decimal

    End Class
End Module
