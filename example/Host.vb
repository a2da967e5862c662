''' <summary>
''' The web service's part: a partner's data in a GMDB, the stand-in access system started for the
''' partner's company, a session and the service. Each host has a company code of its own.
''' </summary>
Public Class Host
    ''' <summary>
    ''' Shared by every Host and only changed through Interlocked.Increment, so hosts built on
    ''' several threads still get distinct company codes C1, C2 and so on.
    ''' </summary>
    Private Shared hostCount As Integer
    Public ReadOnly Mdb As New GMDB
    Public ReadOnly Partner As GPartner
    Public ReadOnly Ticket As GPublishedTicket
    Public ReadOnly Order As Order
    Public ReadOnly Item As TicketOrderItem
    ''' <summary>
    ''' The first ticket item's descriptor copies these three values when the host is built, so Card
    ''' and that item describe the same carrier. A later change to Card is not carried over to the
    ''' item.
    ''' </summary>
    Public ReadOnly Card As New Identification With {.ChipId = 3, .SerialNumber = "A1B2C3", .LuhnNumber = 7}
    ''' <summary>
    ''' Stays Nothing when the host is built with startAccessSystem False. Program reads it
    ''' directly, so Program needs the default.
    ''' </summary>
    Public ReadOnly AccessSystem As GDTASaleAPI.AccessSystem
    Public ReadOnly Session As GWSDTAService.GSession
    Public ReadOnly Service As GWSDTAServiceHS2.GService

    Public Sub New(Optional startAccessSystem As Boolean = True)
        ' The counter is incremented before it is read, so the first host gets "C1" and the second
        ' "C2".
        Dim companyCode As String = "C" & Threading.Interlocked.Increment(hostCount)
        Partner = New GPartner With {.CompanyCode = New GBString(companyCode), .Code = New GBString("P1"), .CashDeskCompanyCode = New GBString("01"), .CashDeskCode = New GBInteger(3)}
        ' This record carries the same company code and partner code "P1" as Partner. Its SellerId
        ' "S1" is the value Book passes as the seller.
        Mdb.PartnersB2B.Add(New GPartnerB2B With {.CompanyCode = companyCode, .PartnerCode = "P1", .SellerId = "S1", .ContractCustomer_Code = New GBString("K-100")})

        ' The product, consumer and price ids match the ticket order item built below, which is
        ' what ties the item to this published ticket.
        Ticket = New GPublishedTicket With {.ProductId = "DAY", .ConsumerCategoryId = "ADULT", .PriceCategoryId = "STD", .IsControlled = New GBBoolean(True), .ValidityCategoryID = New GBInteger(7)}
        ' The purchased days are stored as the string "3", not as a number.
        Ticket.Properties.Add(New GPublishedProperty With {.PKey = New GBString("PurchasedDays"), .PValue = New GBString("3")})
        Mdb.PublishedTickets.Add(Ticket)

        Item = New TicketOrderItem With {.ProductId = "DAY", .ConsumerCategoryId = "ADULT", .PriceCategoryId = "STD", .ValidFrom = Today, .ValidFromSpecified = True}
        ' T1 is identified by the card, and its descriptor gets Card's values copied into it.
        Item.TicketItems.Add(New TicketItem With {.Id = "T1", .PermissionSerialNumber = "PSN-1", .Identification = New DataCarrierDescriptor With {.ChipId = Card.ChipId, .SerialNumber = Card.SerialNumber, .LuhnNumber = Card.LuhnNumber}})
        ' T2 is identified by a Code128 barcode, so lookups by Card concern T1 only.
        Item.TicketItems.Add(New TicketItem With {.Id = "T2", .PermissionSerialNumber = "PSN-2", .Identification = New BarcodeIdentification With {.Identificator = "5-1234", .Symbology = GDTAPersist.BarcodeSymbologyEnum.Code128}})
        ' The order is dated yesterday.
        Order = New Order With {.Partner = Partner, .InsertDate = New GBDate(Today.AddDays(-1))}
        Order.OrderItems.Add(Item)
        Mdb.Orders.Add(Order)

        ' Runs after the database is filled, and with the same company code that Partner carries.
        If startAccessSystem Then AccessSystem = GDTASaleAPI.AccessSystem.Start(companyCode)
        ' The session holds this host's partner and database, and the service is built over that
        ' session.
        Session = New GWSDTAService.GSession With {.partner = Partner, .mdb = Mdb}
        Service = New GWSDTAServiceHS2.GService(Session)
    End Sub

    Public Sub Book()
        ' Books the host's single ticket order item, under seller "S1" as stored for the partner
        ' above.
        Service.BookTicketOrderItems("R-book", "O1", "S1", New List(Of TicketOrderItem) From {Item})
    End Sub

    ''' <summary>
    ''' The consumption identifier of one booked ticket item.
    ''' </summary>
    Public Function Identifier(index As Integer) As ConsumptionIdentifier
        ' Index 0 is T1 (card) and index 1 is T2 (barcode). Any other index throws
        ' ArgumentOutOfRangeException from the List indexer.
        Dim tip As TicketItem = Item.TicketItems(index)
        ' ReservationId is "RES-" plus the item id, for example "RES-T1". ACReservationId is read
        ' when this is called, so an identifier taken before Book carries whatever the item held
        ' then.
        Return New ConsumptionIdentifier With {.TicketItemId = tip.Id, .ReservationId = "RES-" & tip.Id, .ACReservationId = tip.ACReservationNumber,
            .ProductId = Item.ProductId, .ConsumerCategoryId = Item.ConsumerCategoryId, .PriceCategoryId = Item.PriceCategoryId, .Identification = tip.Identification}
    End Function
End Class
