' Stand-in for GDta and GDta.GDTAPersist, the maker's data layer: partners, counters, published
' tickets and orders, read from and written to the in-memory GMDB.
Imports GBasic

Namespace GDta

    Public Class GDeclaration
        Public Enum EOperationType
            Sale
        End Enum

        Public Enum ELogType
            Warning
        End Enum
    End Class

    Public Class GPartner
        Public CompanyCode As GBString
        Public Code As GBString
        Public CashDeskCompanyCode As GBString
        Public CashDeskCode As GBInteger
    End Class

    Public Class GCounter
        Public Key As String
        Public CValue As Integer

        Public Sub New()
        End Sub

        Public Sub New(key As String, value As Integer)
            Me.Key = key
            CValue = value
        End Sub

        Public Function Find(key As GBString, mdb As GMDB) As Boolean
            Me.Key = key.Value
            Return mdb.Counters.TryGetValue(key.Value, CValue)
        End Function

        ''' <summary>
        ''' False when the key exists already.
        ''' </summary>
        Public Function AddNew(mdb As GMDB, commit As Boolean) As Boolean
            Return mdb.Counters.TryAdd(Key, CValue)
        End Function

        ''' <summary>
        ''' False when the key does not exist.
        ''' </summary>
        Public Function Update(mdb As GMDB, commit As Boolean) As Boolean
            If Not mdb.Counters.ContainsKey(Key) Then Return False
            mdb.Counters(Key) = CValue
            Return True
        End Function
    End Class

    Public Class GPublishedProperty
        Public PKey As GBString
        Public PValue As GBString
    End Class

    Public Class GCollectionGPublishedProperty
        Inherits List(Of GPublishedProperty)
    End Class

    Public Class GPublishedTicket
        Public ProductId As String
        Public ConsumerCategoryId As String
        Public PriceCategoryId As String
        Public IsControlled As GBBoolean
        Public ValidityCategoryID As GBInteger
        Public Properties As New GCollectionGPublishedProperty

        ''' <summary>
        ''' The stored ticket with these ids, or Nothing.
        ''' </summary>
        Public Shared Function Retrieve(productId As String, consumerCategoryId As String, priceCategoryId As String, mdb As GMDB) As GPublishedTicket
            Return mdb.PublishedTickets.Find(Function(t) t.ProductId = productId AndAlso t.ConsumerCategoryId = consumerCategoryId AndAlso t.PriceCategoryId = priceCategoryId)
        End Function

        ''' <summary>
        ''' The properties stored with this ticket; empty, never Nothing, when it has none.
        ''' </summary>
        Public Function GetProperties(mdb As GMDB) As GCollectionGPublishedProperty
            Dim result As New GCollectionGPublishedProperty
            Dim stored As GPublishedTicket = Retrieve(ProductId, ConsumerCategoryId, PriceCategoryId, mdb)
            If stored IsNot Nothing Then result.AddRange(stored.Properties)
            Return result
        End Function
    End Class

    Public Class GPartnerB2B
        Public CompanyCode As String
        Public PartnerCode As String
        Public SellerId As String
        Public ContractCustomer_Code As GBString

        Public Function Find(companyCode As GBString, partnerCode As GBString, sellerId As GBString, mdb As GMDB) As Boolean
            Dim stored As GPartnerB2B = mdb.PartnersB2B.Find(Function(p) p.CompanyCode = companyCode.Value AndAlso p.PartnerCode = partnerCode.Value AndAlso p.SellerId = sellerId.Value)
            If stored Is Nothing Then Return False
            ContractCustomer_Code = stored.ContractCustomer_Code
            Return True
        End Function
    End Class

End Namespace

Namespace GDta.GDTAPersist

    Public Enum PersistenceDepthEnum
        Shallow
        Deep
    End Enum

    Public MustInherit Class AbstractOrderItem
        Public OperationType As GDeclaration.EOperationType

        ''' <summary>
        ''' The partner's order item one of whose ticket items has that permission serial number, else Nothing.
        ''' </summary>
        Public Shared Function RetrieveFromPermission(partner As GPartner, permissionSerialNumber As String, operationType As GDeclaration.EOperationType, depth As PersistenceDepthEnum, mdb As GMDB) As AbstractOrderItem
            For Each o As Order In mdb.Orders.Where(Function(x) x.Partner.Code.Value = partner.Code.Value)
                For Each item As AbstractOrderItem In o.OrderItems
                    Dim toi As TicketOrderItem = TryCast(item, TicketOrderItem)
                    If item.OperationType = operationType AndAlso toi IsNot Nothing AndAlso toi.TicketItems.Exists(Function(t) t.PermissionSerialNumber = permissionSerialNumber) Then Return item
                Next
            Next
            Return Nothing
        End Function
    End Class

    Public Class TicketOrderItem
        Inherits AbstractOrderItem
        Public ProductId As String
        Public ConsumerCategoryId As String
        Public PriceCategoryId As String
        Public ValidFrom As Date
        Public ValidFromSpecified As Boolean
        Public IsDepotTicket As Boolean
        Public TicketItems As New List(Of TicketItem)
        Public Attributes As New List(Of AbstractAttribute)
    End Class

    Public Class TicketItem
        Public Id As String
        Public PermissionSerialNumber As String
        Public ACReservationNumber As String
        Public Identification As AbstractIdentification
        Public IsBookingWithoutIdentification As Boolean
        Public Photo As Byte()
        Public Attributes As New List(Of AbstractAttribute)
        ''' <summary>The host's confirmation of the last booking.</summary>
        Public Confirmation As GWSDTACommon.ErrorInformation
    End Class

    Public Class Order
        Public Partner As GPartner
        Public InsertDate As GBDate
        Public OrderItems As New List(Of AbstractOrderItem)

        ''' <summary>
        ''' The partner's order holding that item, else Nothing.
        ''' </summary>
        Public Shared Function Retrieve(partner As GPartner, ticketOrderItem As TicketOrderItem, depth As PersistenceDepthEnum, mdb As GMDB) As Order
            Return mdb.Orders.Find(Function(o) o.Partner.Code.Value = partner.Code.Value AndAlso o.OrderItems.Contains(ticketOrderItem))
        End Function
    End Class

    Public Class ConsumptionIdentifier
        Public TicketItemId As String
        Public ReservationId As String
        Public ACReservationId As String
        Public ProductId As String
        Public ConsumerCategoryId As String
        Public PriceCategoryId As String
        Public Identification As AbstractIdentification
    End Class

    Public MustInherit Class AbstractIdentification
    End Class

    Public Class DataCarrierDescriptor
        Inherits AbstractIdentification
        Public ChipId As Integer
        Public SerialNumber As String
        Public LuhnNumber As Integer
    End Class

    Public Enum BarcodeSymbologyEnum
        Code128
        QRCode
    End Enum

    Public Class BarcodeIdentification
        Inherits AbstractIdentification
        Public Identificator As String
        Public Symbology As BarcodeSymbologyEnum
    End Class

    Public MustInherit Class AbstractAttribute
        Public Key As String
    End Class

    Public Class StringAttribute
        Inherits AbstractAttribute
        Public Value As String
    End Class

End Namespace
