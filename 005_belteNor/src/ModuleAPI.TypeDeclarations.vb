' Plain data types that shape request and response payloads: cancellation details, an
' IRN-to-e-way-bill request, a token response, a batch of e-way bills with line items, numeric
' code enums, and a branch-list result. There is no logic here beyond constructors that create
' nested objects and lists. Because those constructors run first, callers can set nested members
' or call Add without creating the child object themselves. Newtonsoft.Json handles both public
' properties and public fields, so either style of member takes part in serialization.
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Net.Http
Imports Microsoft.VisualBasic.FileIO

Partial Public Module ModuleAPI


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '       Type Declarations
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Partial Public Class EInvoiceCancel

        Public Property CnlRem As String
    End Class

    ''' <summary>
    ''' All three members are strings, so a numeric bill number or reason code is carried as text.
    ''' </summary>
    Public Class EWBCancel
        Public Property ewbNo As String
        Public Property cancelRsnCode As String
        Public Property cancelRmrk As String
    End Class


    Public Class IRNtoEWB
        ''' <summary>
        ''' Creating ExpShipDtls here means code such as obj.ExpShipDtls.Pin = 560001 works straight
        ''' after New, with no Nothing check.
        ''' </summary>
        Public Sub New()
            ExpShipDtls = New ExpShipDtls
        End Sub
        Public Property Irn As String
        Public Property TransId As String
        Public Property TransMode As String
        Public Property TransDocNo As String
        Public Property TransDocDt As String
        Public Property VehNo As String
        ''' <summary>
        ''' Distance is an Integer, so it reads 0 until it is set.
        ''' </summary>
        Public Property Distance As Integer
        Public Property VehType As String
        Public Property TransName As String
        Public Property ExpShipDtls As ExpShipDtls

    End Class
    Public Class ExpShipDtls
        Public Property Addr1 As String
        Public Property Addr2 As String
        Public Property Loc As String
        ''' <summary>
        ''' Pin is a Long, and 0 means it was never set.
        ''' </summary>
        Public Property Pin As Long
        Public Property Stcd As String
    End Class
    ''' <summary>
    ''' expires_in is a String, so working out an expiry time needs a parse to a number first.
    ''' </summary>
    Public Class AccessToken
        Public Property access_token As String
        Public Property token_type As String
        Public Property expires_in As String
        Public Property scope As String
        Public Property jti As String
    End Class

    Public Class EWayBillJSONTags
        ''' <summary>
        ''' The list is created here so that BillLists.Add works at once; BillLists is a field, not
        ''' a property.
        ''' </summary>
        Public Sub New()
            BillLists = New List(Of BillList)
        End Sub
        Public BillLists As List(Of BillList)
    End Class

    Public Class BillList
        Public Sub New()
            ItemList = New List(Of ItemListewaybill)
        End Sub
        Public SupplyType As String 'C
        Public SubSupplyType As Integer 'N
        Public SubSupplydesc As String
        Public DocType As String 'C
        Public DocNo As String 'C
        Public DocDate As String
        Public FromGSTIN As String
        Public FromTrdName As String
        Public FromAddr1 As String
        Public FromAddr2 As String
        Public FromPlace As String
        ''' <summary>
        ''' Pincodes are Integers, so an unset pincode holds 0.
        ''' </summary>
        Public FromPincode As Integer
        Public actFromStateCode As String
        Public fromStateCode As String
        Public toGstin As String
        Public ToTrdname As String
        Public toAddr1 As String
        Public toAddr2 As String
        Public toPlace As String
        Public toPincode As Integer
        ''' <summary>
        ''' The "to" state codes are Integers while the "from" state codes are Strings, so any
        ''' leading zero is dropped only on the "to" side.
        ''' </summary>
        Public actToStateCode As Integer
        Public toStatecode As Integer
        Public transactionType As Integer
        Public DispatchfromGstin As String
        Public DispatchFromTradeName As String
        Public ShipToGstin As String
        Public ShipToTradeName As String
        Public OtherValue As Decimal
        Public totalValue As Decimal
        Public CGSTValue As Decimal
        Public SGSTValue As Decimal
        Public IGSTValue As Decimal
        Public CessValue As Decimal
        Public TotNonAdvolVal As Decimal
        Public totInvValue As Decimal
        Public transporterId As String
        Public transporterName As String
        Public transDocNo As String
        Public transMode As String
        ''' <summary>
        ''' transDistance is text here, unlike the Integer Distance in IRNtoEWB, so a number must be
        ''' converted with ToString.
        ''' </summary>
        Public transDistance As String
        Public transDocDate As String
        Public VehicleNo As String
        Public VehicleType As String
        Public mainHsnCode As Integer
        Public ItemList As List(Of ItemListewaybill)
    End Class

    ''' <summary>
    ''' Members get implicit values from 0, so enumDTNone is 0, enumDTTaxInvoice is 1 and
    ''' enumDTOthers is 5 when cast to Integer.
    ''' </summary>
    Public Enum EnumDocType
        enumDTNone
        enumDTTaxInvoice
        enumDTBillOfSupply
        enumDTBillOfEntry
        enumDTDeliveryChellan
        enumDTOthers
    End Enum

    Public Enum EnumSubType
        enumSTNone
        enumSTSupply
        enumSTImport
        enumSTExport
        enumSTJobWork
        enumSTForOwnUse
        enumSTJobRetrnWork
        enumSTSalesReturn
        enumSTOthers
        enumSTSKD
        enumSTLineSales
        enumSTReceiptNotKnow
        enumSTExhibitionOrFairs
    End Enum


    ''' <summary>
    ''' On an Integer cast, enumTRTRegular is 1 and enumTRTCmbination is 4, with 0 kept for None.
    ''' </summary>
    Public Enum EnumTransType
        enumTRTNone
        enumTRTRegular
        enumTRTBillToshipto
        enumTRTBillfromDispatchFrom
        enumTRTCmbination
    End Enum

    Public Enum EnumTransMode
        enumTMNone
        enumTMRoad
        enumTMRail
        enumTMAir
        enumTMship
    End Enum

    Public Enum EnumVehicleType
        enumVTNone
        enumVTRegular
        enumVTODC
    End Enum

    ''' <summary>
    ''' After deserialization, any member missing from the JSON keeps its default, so data can be
    ''' Nothing.
    ''' </summary>
    Public Class RootObject
        Public Property resultCd As String
        Public Property resultMsg As String
        Public Property resultDt As String
        Public Property data As BranchData
    End Class
    Public Class BranchData
        ''' <summary>
        ''' bhfList has no constructor to create it, so it stays Nothing unless the source supplies
        ''' it; check it before looping.
        ''' </summary>
        Public Property bhfList As List(Of BranchInfo)
    End Class
    Public Class BranchInfo
        Public Property tin As String
        Public Property bhfId As String
        Public Property bhfNm As String
        Public Property bhfSttsCd As String
        Public Property prvncNm As String
        Public Property dstrtNm As String
        Public Property sctrNm As String
        Public Property locDesc As String
        Public Property mgrNm As String
        Public Property mgrTelNo As String
        Public Property mgrEmail As String
        Public Property hqYn As String
    End Class
End Module
