' Stand-in for GWSDTAService, the web service that loads this library: the session of a partner,
' its flow and audit logs, and the base class of a service. Each public operation calls its
' *_Implementation and does nothing more: that is how the web service calls a service.
Imports GBasic
Imports GDta
Imports GDta.GDTAPersist
Imports GWSDTACommon

Namespace GWSDTAService

    Public Class GSession
        Public partner As GPartner
        Public mdb As GMDB
        Public IsFlowLog As Boolean
        Public ReadOnly FlowLog As New List(Of String)
        Public ReadOnly AuditLog As New List(Of String)

        Public Sub TraceToBookerFlow(requestId As String, trace As String)
            FlowLog.Add(requestId & " > " & trace)
        End Sub

        Public Sub TraceToBookerFlow(requestId As String, bookerRequestId As String, trace As String)
            FlowLog.Add(requestId & "/" & bookerRequestId & " > " & trace)
        End Sub

        Public Sub TraceFromBookerFlow(requestId As String, trace As String)
            FlowLog.Add(requestId & " < " & trace)
        End Sub

        Public Sub TraceFromBookerFlow(requestId As String, bookerRequestId As String, trace As String)
            FlowLog.Add(requestId & "/" & bookerRequestId & " < " & trace)
        End Sub

        ''' <summary>
        ''' GService calls this one whatever IsFlowLog is, so it checks IsFlowLog itself.
        ''' </summary>
        Public Sub TraceFromBookerFlow(requestId As String, locations As List(Of GDTASaleAPI.LocationStatusView))
            If IsFlowLog AndAlso locations IsNot Nothing Then FlowLog.Add(requestId & " < " & String.Join(",", locations.Select(Function(l) l.Status)))
        End Sub

        Public Sub AddNewAuditLog(type As GDeclaration.ELogType, message As String)
            AuditLog.Add(type.ToString() & ": " & message)
        End Sub
    End Class

    Public Class GLogMaker
        Public Shared Function GetStateWithId(state As String, id As String) As String
            Return state & " (" & id & ")"
        End Function
    End Class

    Public MustInherit Class GService
        Protected session As GSession

        Public Enum ErrorCodeEnum
            NoError = 0
            CouldNotFindPublishedTicket = 1
            NoDTAPropertyFound = 2
            CouldNotFindPermission = 3
            NoDatacarrierIdentification = 4
            NoPersistentOrderItem = 5
            MiscellaneousProcessingError = 99
        End Enum

        Public Sub New(session As GSession)
            Me.session = session
        End Sub

        Protected Function GetErrorInfo(code As ErrorCodeEnum) As ErrorInformation
            Return New ErrorInformation(code, code.ToString())
        End Function

        Protected Function GetPublishedTicket(productId As String, consumerCategoryId As String, priceCategoryId As String, ByRef pt As GPublishedTicket) As Boolean
            Dim stored As GPublishedTicket = GPublishedTicket.Retrieve(productId, consumerCategoryId, priceCategoryId, session.mdb)
            If stored Is Nothing Then Return False
            pt = stored
            Return True
        End Function

        Protected Function GetPublishedTicket(ticketOrderItem As TicketOrderItem, ByRef pt As GPublishedTicket) As Boolean
            Return GetPublishedTicket(ticketOrderItem.ProductId, ticketOrderItem.ConsumerCategoryId, ticketOrderItem.PriceCategoryId, pt)
        End Function

        Protected Sub SetConfirmations(ticketOrderItem As TicketOrderItem, errorInformation As ErrorInformation)
            For Each tip As TicketItem In ticketOrderItem.TicketItems
                SetConfirmation(tip, errorInformation)
            Next
        End Sub

        ''' <summary>
        ''' With a validation id, that id becomes the item's reservation number.
        ''' </summary>
        Protected Sub SetConfirmation(ticketItem As TicketItem, errorInformation As ErrorInformation, Optional validationId As String = Nothing)
            ticketItem.Confirmation = errorInformation
            If validationId IsNot Nothing Then ticketItem.ACReservationNumber = validationId
        End Sub

        ''' <summary>
        ''' A barcode when its text is set, else a card when its serial is set, else Nothing.
        ''' </summary>
        Protected Function GetPersistIdentification(identification As Identification) As AbstractIdentification
            If identification.Barcode IsNot Nothing Then Return New BarcodeIdentification With {.Identificator = identification.Barcode, .Symbology = identification.Symbology}
            If identification.SerialNumber Is Nothing Then Return Nothing
            Return New DataCarrierDescriptor With {.ChipId = identification.ChipId, .SerialNumber = identification.SerialNumber, .LuhnNumber = identification.LuhnNumber}
        End Function

        Public Sub BookTicketOrderItems(requestId As String, orderId As String, sellerId As String, orderItems As List(Of TicketOrderItem))
            BookTicketOrderItems_Implementation(requestId, orderId, sellerId, orderItems)
        End Sub

        Public Function CancelTicketOrderItem(requestId As String, ticketOrderItem As TicketOrderItem) As CancelationError()
            Return CancelTicketOrderItem_Implementation(requestId, ticketOrderItem)
        End Function

        Public Function GetPermissions(requestId As String, identification As Identification, startDate As Date, startDateSpecified As Boolean, endDate As Date, endDateSpecified As Boolean, onlyValidOnes As Boolean) As Permission()
            Return GetPermissions_Implementation(requestId, identification, startDate, startDateSpecified, endDate, endDateSpecified, onlyValidOnes)
        End Function

        Public Function GetPermission(requestId As String, permissionSerialNumber As String) As Permission
            Return GetPermission_Implementation(requestId, permissionSerialNumber)
        End Function

        Public Function CheckIdentifiersConsumptionStatus(requestId As String, identifiers As List(Of ConsumptionIdentifier)) As ConsumptionItem()
            Return CheckIdentifiersConsumptionStatus_Implementation(requestId, identifiers)
        End Function

        Public Function CheckOnlineStatus(requestId As String) As AccessLocationItem()
            Return CheckOnlineStatus_Implementation(requestId)
        End Function

        Public Function BlockPermissions(requestId As String, items As BlockPermissionCallItem()) As PermissionError()
            Return BlockPermissions_Implementation(requestId, items)
        End Function

        Public Function UnblockPermissions(requestId As String, permissionSerialNumbers As String()) As PermissionError()
            Return UnblockPermissions_Implementation(requestId, permissionSerialNumbers)
        End Function

        Public Function BlockIdentifications(requestId As String, items As BlockIdentificationCallItem()) As IdentificationError()
            Return BlockIdentifications_Implementation(requestId, items)
        End Function

        Public Function UnblockIdentifications(requestId As String, identifications As Identification()) As IdentificationError()
            Return UnblockIdentifications_Implementation(requestId, identifications)
        End Function

        Protected MustOverride Sub BookTicketOrderItems_Implementation(requestId As String, orderId As String, sellerId As String, orderItems As List(Of TicketOrderItem))
        Protected MustOverride Function CancelTicketOrderItem_Implementation(requestId As String, ticketOrderItem As TicketOrderItem) As CancelationError()
        Protected MustOverride Function GetPermissions_Implementation(requestId As String, identification As Identification, startDate As Date, startDateSpecified As Boolean, endDate As Date, endDateSpecified As Boolean, onlyValidOnes As Boolean) As Permission()
        Protected MustOverride Function GetPermission_Implementation(requestId As String, permissionSerialNumber As String) As Permission
        Protected MustOverride Function CheckIdentifiersConsumptionStatus_Implementation(requestId As String, identifiers As List(Of ConsumptionIdentifier)) As ConsumptionItem()
        Protected MustOverride Function CheckOnlineStatus_Implementation(requestId As String) As AccessLocationItem()
        Protected MustOverride Function BlockPermissions_Implementation(requestId As String, items As BlockPermissionCallItem()) As PermissionError()
        Protected MustOverride Function UnblockPermissions_Implementation(requestId As String, permissionSerialNumbers As String()) As PermissionError()
        Protected MustOverride Function BlockIdentifications_Implementation(requestId As String, items As BlockIdentificationCallItem()) As IdentificationError()
        Protected MustOverride Function UnblockIdentifications_Implementation(requestId As String, identifications As Identification()) As IdentificationError()
    End Class

End Namespace
