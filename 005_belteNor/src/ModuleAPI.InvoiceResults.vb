' Plain data classes mirror the JSON of e-invoice requests and the replies about invoices and
' e-way bills, and Newtonsoft.Json reads and writes them. EInvoiceRoot is the outgoing invoice and
' holds the transaction, document, party, value and item sections. Each reply class wraps a
' success flag and a message around a result object. Near-identical variants differ only in key
' names, and the caller picks the variant whose names match the reply.
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json

Partial Public Module ModuleAPI

    Partial Public Class ValDtls
        ''' <summary>
        ''' Money amounts are Decimal, so totals keep exact base-10 values and do not pick up binary
        ''' floating-point rounding.
        ''' </summary>
        Public Property Discount As Decimal
        Public Property AssVal As Decimal
        Public Property OthChrg As Decimal
        Public Property IgstVal As Decimal
        Public Property RndOffAmt As Decimal
        Public Property SgstVal As Decimal
        Public Property CesVal As Decimal
        Public Property TotInvVal As Decimal
        Public Property TotInvValFc As Decimal
        Public Property StCesVal As Integer
    End Class
    Public Class EwbDtls
        Public Property TransDocNo As String
        Public Property VehNo As String
        Public Property VehType As String
        Public Property TransId As String
        Public Property TransMode As String
        ''' <summary>
        ''' Distance is Decimal, so fractional values are accepted and are not truncated.
        ''' </summary>
        Public Property Distance As Decimal
    End Class

    Public Class EInvoiceRoot
        Public Property Version As String
        Public Property TranDtls As TranDtls
        Public Property DocDtls As DocDtls
        Public Property SellerDtls As SellerDtls
        Public Property BuyerDtls As BuyerDtls
        Public Property ValDtls As ValDtls
        Public Property ItemList As List(Of ItemList)
        ''' <summary>
        ''' The constructor creates every nested section and an empty item list, so callers can
        ''' assign values such as SellerDtls members or add items at once with no Nothing checks.
        ''' Version starts as "1.1" unless it is overwritten.
        ''' </summary>
        Sub New()
            Me.Version = "1.1"
            Me.TranDtls = New TranDtls()
            Me.DocDtls = New DocDtls()
            Me.SellerDtls = New SellerDtls()
            Me.BuyerDtls = New BuyerDtls()
            Me.ValDtls = New ValDtls()
            Me.ItemList = New List(Of ItemList)()
        End Sub
    End Class

    Public Class EInvoiceSignedJSON
        ''' <summary>
        ''' AckNo is numeric here but a String in details. The date and validity fields stay as raw
        ''' text and are never parsed into dates.
        ''' </summary>
        Public Property AckNo As Long
        Public Property AckDt As String
        Public Property Irn As String
        Public Property SignedInvoice As String
        Public Property SignedQRCode As String
        Public Property Status As String
        Public Property EwbNo As String
        Public Property EwbDt As String
        Public Property EwbValidTill As String
        Public Property Remarks As String
        Public Property message As String
    End Class
    Public Class EInvoiceResultJson
        Public Property success As String
        Public Property message As String
        Public Property result As EInvoiceSignedJSON
        ''' <summary>
        ''' Result is created up front so that reading its members after construction does not fail.
        ''' If a reply carries a JSON null for result, Json.NET still sets it to Nothing.
        ''' </summary>
        Sub New()
            Me.result = New EInvoiceSignedJSON()
        End Sub
        Public Property info As String
    End Class
    Public Class EInvoiceDUPResultJson
        Public Property success As String
        Public Property message As String
        ''' <summary>
        ''' Result is a public field rather than a property, and Json.NET still reads and writes it
        ''' the same way.
        ''' </summary>
        Public result As List(Of EinvoiceDUPJSON)
        Sub New()
            Me.result = New List(Of EinvoiceDUPJSON)()
        End Sub
    End Class

    Public Class EinvoiceDUPJSON
        Public Property InfCd As String
        ''' <summary>
        ''' Desc is a nested object, so the JSON "Desc" value must be an object with AckNo, AckDt
        ''' and Irn, not a plain string.
        ''' </summary>
        Public Property Desc As details

    End Class

    Public Class details
        Public Property AckNo As String
        Public Property AckDt As String
        Public Property Irn As String

    End Class

    Public Class EwayfromirnResultJson
        Public Property success As String
        Public Property message As String
        Public Property result As ewayfromirn
        Sub New()
            Me.result = New ewayfromirn()
        End Sub
    End Class

    ''' <summary>
    ''' This matches EwayfromirnResultJson except for the result type. Json.NET maps keys to
    ''' property names case-insensitively by default, so EwbNo/EwbDate/EwbValidTill replies need
    ''' this variant and EwayBillNo/EwayBillDate/ValidUpto replies need the other. Keys that match
    ''' neither leave the fields Nothing.
    ''' </summary>
    Public Class EwayfromirnResultJson1
        Public Property success As String
        Public Property message As String
        Public Property result As ewayfromirn1
        Sub New()
            Me.result = New ewayfromirn1()
        End Sub
    End Class

    Public Class ewayfromirn
        Public Property EwayBillNo As String
        Public Property EwayBillDate As String
        Public Property ValidUpto As String
    End Class

    Public Class ewayfromirn1
        Public Property EwbNo As String
        Public Property EwbDate As String
        Public Property EwbValidTill As String
    End Class


    Public Class getewaybillbyirn1
        Public Property success As String
        Public Property message As String
        Public Property result As ewaybyirndetails1
        Sub New()
            Me.result = New ewaybyirndetails1()
        End Sub
    End Class

    Public Class getewaybillbyirn
        Public Property success As String
        Public Property message As String
        Public Property result As ewaybyirndetails
        Sub New()
            Me.result = New ewaybyirndetails()
        End Sub
    End Class

    ''' <summary>
    ''' This differs from ewaybyirndetails1 only in EwbDt versus EwbDate. With the wrong variant the
    ''' date stays Nothing while the other fields still fill.
    ''' </summary>
    Public Class ewaybyirndetails
        Public Property EwbNo As String
        Public Property Status As String
        Public Property GenGstin As String
        Public Property EwbDt As String
        Public Property EwbValidTill As String
    End Class
    Public Class ewaybyirndetails1
        Public Property EwbNo As String
        Public Property Status As String
        Public Property GenGstin As String
        Public Property EwbDate As String
        Public Property EwbValidTill As String
    End Class

    Partial Public Class EInvoiceCancel
        ''' <summary>
        ''' Irn names the invoice to cancel. CnlRsn is kept as text and is sent exactly as the
        ''' caller sets it.
        ''' </summary>
        Public Property Irn As String
        Public Property CnlRsn As String

    End Class

End Module
