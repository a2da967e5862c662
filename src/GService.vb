' Connects sale-system requests to an access-control handshake server through
' `GDTASaleAPI.ACHandShake.SaleManager`, converting persisted orders, ticket items and
' identifications into handshake views and turning the results back into service result objects.
' Each request opens a communication view for the partner's company code. It then loops over the
' input items, calls one `SaleManager` operation per item and traces both directions of every
' call. Failures are collected into an error list instead of stopping the loop. Shared state is
' limited to the session, a per-partner serial-number counter that the constructor sets up and
' `GetNewSerialNumber` draws from, and `WPropertySet` instances whose `properties` are refilled by
' each `HasProperty` call.
Imports System.Text
Imports GDTASaleAPI.ACHandShake
Imports GDta
Imports GDta.GDTAPersist
Imports GBasic
Imports GKDLibCS.Coding.Handshake

Public Class GService
	Inherits GWSDTAService.GService

    ''' <summary>
    ''' Takes the session and prepares the serial-number counter under the same key that
    ''' `GetNewSerialNumber` later reads, so bookings can draw permission serial numbers from it.
    ''' </summary>
    Public Sub New(ByVal session As GWSDTAService.GSession)
        MyBase.New(session)
        GSynchronizer.CreateCounter(GSynchronizer.GetSerialNumberCounterKey(session.partner), session.mdb)
    End Sub

#Region "Handshake properties"

    ''' <summary>
    ''' Holds the published properties read for the most recent ticket. `properties` is only
    ''' meaningful after `HasProperty` has run, and each later call replaces it. Callers reuse one
    ''' instance across loop iterations, so they must call `HasProperty` for the current ticket
    ''' before reading `properties`.
    ''' </summary>
    Private Class WPropertySet
        Public properties As GCollectionGPublishedProperty
        ''' <summary>
        ''' Loads the ticket's properties into `properties` and reports whether there is at least
        ''' one. An empty collection makes the ticket unusable for handshake calls that need
        ''' properties.
        ''' </summary>
        Public Function HasProperty(ByVal pt As GPublishedTicket, ByVal mdb As GBasic.GMDB) As Boolean
            properties = pt.GetProperties(mdb)
            Return properties.Count > 0
        End Function
    End Class

#End Region

#Region "Flow log"

    ''' <summary>
    ''' Does nothing unless flow logging is on. This overload passes `TraceSend` unchanged, while
    ''' the other trace overloads wrap the text through `FormatTrace`.
    ''' </summary>
    Private Sub TraceToBookerFlow(ByVal requestId As String, ByVal validation As GDTASaleAPI.ValidationView)
        If session.IsFlowLog Then
            session.TraceToBookerFlow(requestId, validation.TraceSend)
        End If
    End Sub

    ''' <summary>
    ''' Logs the outgoing message for one item of a batch. The second id (a permission serial
    ''' number, ticket item id or data carrier text) lets separate items of one request be told
    ''' apart in the log.
    ''' </summary>
    Private Sub TraceToBookerFlow(ByVal requestId As String, ByVal bookerRequestId As String, ByVal validation As GDTASaleAPI.ValidationView)
        If session.IsFlowLog Then
            session.TraceToBookerFlow(requestId, bookerRequestId, FormatTrace(validation.TraceSend))
        End If
    End Sub

    ''' <summary>
    ''' Logs the server's reply (`TraceReceive`) with an XML declaration prepended, only when flow
    ''' logging is enabled.
    ''' </summary>
    Private Sub TraceFromBookerFlow(ByVal requestId As String, ByVal validation As GDTASaleAPI.ValidationView)
        If session.IsFlowLog Then
            session.TraceFromBookerFlow(requestId, FormatTrace(validation.TraceReceive))
        End If
    End Sub

    Private Sub TraceFromBookerFlow(ByVal requestId As String, ByVal bookerRequestId As String, ByVal validation As GDTASaleAPI.ValidationView)
        If session.IsFlowLog Then
            session.TraceFromBookerFlow(requestId, bookerRequestId, FormatTrace(validation.TraceReceive))
        End If
    End Sub

    ''' <summary>
    ''' Prepends a UTF-8 XML declaration line to the raw trace. `AppendLine` also adds a line break
    ''' after the trace, so the result always ends with a newline.
    ''' </summary>
    Private Function FormatTrace(ByVal trace As String) As String
        Dim sb As New StringBuilder
        sb.AppendLine("<?xml version=""1.0"" encoding=""utf-8""?>")
        sb.AppendLine(trace)
        Return sb.ToString()
    End Function

#End Region

#Region "BlockPermissions"

    ''' <summary>
    ''' Blocks each permission on its data carrier and returns only the failures, so an empty array
    ''' means every permission was blocked. A permission whose local order item or identified ticket
    ''' item cannot be found gets `CouldNotFindPermission` and is never sent to the server. One
    ''' communication view and one `SaleManager` serve the whole batch.
    ''' </summary>
    Protected Overrides Function BlockPermissions_Implementation(ByVal requestId As String, ByVal BlockPermissionCallItems() As GWSDTACommon.BlockPermissionCallItem) As GWSDTACommon.PermissionError()
        Dim handshakeComView As GDTASaleAPI.ACHandShake.AccessControlCommunicationView = GDataProxy.GetComView(session.partner.CompanyCode.Value)
        Dim saleManager As New GDTASaleAPI.ACHandShake.SaleManager
        Dim errlst As New List(Of GWSDTACommon.PermissionError)

        ' Reused across iterations. `GetDataCarrierFromPermission` resets it to `Nothing` at the
        ' start of each call, so no carrier from a previous item can leak into the next.
        Dim dataCarrier As GDTASaleAPI.DataCarrierIdView = Nothing

        For Each onePermission As GWSDTACommon.BlockPermissionCallItem In BlockPermissionCallItems
            If Not GetDataCarrierFromPermission(onePermission.PermissionSerialNumber, dataCarrier) Then
                errlst.Add(New GWSDTACommon.PermissionError(onePermission.PermissionSerialNumber, GetErrorInfo(ErrorCodeEnum.CouldNotFindPermission)))
                Continue For
            End If
            ' The blocking period is clamped to begin no earlier than now and end no later than
            ' one year from now, as computed by the two helpers below.
            Dim startDate As DateTime = GetBlockingStartDate(onePermission)
            Dim endDate As DateTime = GetBlockingEndDate(onePermission)
            Dim validView As GDTASaleAPI.ValidationView = saleManager.BlockPermission(handshakeComView, dataCarrier, onePermission.PermissionSerialNumber, startDate, endDate, GetBlockingMessage(onePermission))
            TraceToBookerFlow(requestId, onePermission.PermissionSerialNumber, validView)
            TraceFromBookerFlow(requestId, onePermission.PermissionSerialNumber, validView)
            ' A false `Value` means the server rejected the block, and its own error code and
            ' message are passed back unchanged.
            If Not validView.Value Then
                errlst.Add(New GWSDTACommon.PermissionError(onePermission.PermissionSerialNumber, validView.ErrorCode, validView.ErrorMessage))
            End If
        Next
        Return errlst.ToArray()
    End Function

    ''' <summary>
    ''' Uses the caller's reason when it was supplied, otherwise the fixed permission text. The
    ''' identification overload further down uses different fallback text.
    ''' </summary>
    Private Function GetBlockingMessage(ByVal bif As GWSDTACommon.BlockPermissionCallItem) As String
        If bif.BlockingReasonSpecified Then
            Return bif.BlockingReason.ToString()
        End If
        Return "Perm. blocked"
    End Function

    ''' <summary>
    ''' A start date in the past, or one not specified, becomes the current time. For example, a
    ''' requested start of yesterday yields now, while a requested start next week is kept.
    ''' </summary>
    Private Function GetBlockingStartDate(ByVal blockPerm As GWSDTACommon.BlockPermissionCallItem) As DateTime
        If blockPerm.ValidityStartDateSpecified AndAlso blockPerm.ValidityStartDate > Now Then
            Return blockPerm.ValidityStartDate
        End If

        Return Now
    End Function

    ''' <summary>
    ''' Caps the end at one year from now. A specified end six months ahead is kept, one two years
    ''' ahead becomes now plus one year, and an unspecified end also becomes now plus one year.
    ''' </summary>
    Private Function GetBlockingEndDate(ByVal blockPerm As GWSDTACommon.BlockPermissionCallItem) As DateTime

        If blockPerm.ValidityEndDateSpecified Then
            If blockPerm.ValidityEndDate < Now.AddYears(1) Then
                Return blockPerm.ValidityEndDate
            End If
        End If

        Return Now.AddYears(1)
    End Function

    ''' <summary>
    ''' Convenience overload for callers that need only the data carrier. The ticket order item
    ''' found along the way is discarded.
    ''' </summary>
    Private Function GetDataCarrierFromPermission(ByVal permissionSerialNumber As String, ByRef dataCarrier As GDTASaleAPI.DataCarrierIdView) As Boolean
        Dim ticketOrderItem As GDTAPersist.TicketOrderItem = Nothing
        Return GetDataCarrierFromPermission(permissionSerialNumber, ticketOrderItem, dataCarrier)
    End Function

    ''' <summary>
    ''' Finds the persisted ticket order item for the serial number, then takes the first of its
    ''' ticket items that has the same serial number and a non-null identification. It returns False
    ''' if there is no order item, if the order item is not a ticket order item, or if no ticket
    ''' item matches. In that last case `ticketOrderItem` has already been set even though the
    ''' result is False.
    ''' </summary>
    Private Function GetDataCarrierFromPermission(ByVal permissionSerialNumber As String, ByRef ticketOrderItem As GDTAPersist.TicketOrderItem, ByRef dataCarrier As GDTASaleAPI.DataCarrierIdView) As Boolean
        dataCarrier = Nothing
        If Not GetOrderItemFromPermission(permissionSerialNumber, ticketOrderItem) Then
            Return False
        End If

        For Each tip As GDTAPersist.TicketItem In ticketOrderItem.TicketItems
            If tip.PermissionSerialNumber = permissionSerialNumber And tip.Identification IsNot Nothing Then
                ' Converting the identification can throw for an unsupported identification type.
                ' The exception is not caught in this method.
                dataCarrier = GetDatacarrierIdView(tip.Identification)
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Looks up a sale order item by permission serial number at shallow depth and accepts it only
    ''' when it is a `TicketOrderItem`. Any other order item type counts as not found.
    ''' </summary>
    Private Function GetOrderItemFromPermission(ByVal permissionSerialNumber As String, ByRef ticketOrderItem As GDTAPersist.TicketOrderItem) As Boolean
        Dim orderItem As GDTAPersist.AbstractOrderItem = GDTAPersist.AbstractOrderItem.RetrieveFromPermission(session.partner, permissionSerialNumber, GDeclaration.EOperationType.Sale, GDTAPersist.PersistenceDepthEnum.Shallow, session.mdb)
        If orderItem Is Nothing OrElse Not TypeOf orderItem Is GDTAPersist.TicketOrderItem Then
            Return False
        End If

        ticketOrderItem = CType(orderItem, GDTAPersist.TicketOrderItem)
        Return True
    End Function

#End Region

#Region "CheckIdentifiersConsumptionStatus"

    ''' <summary>
    ''' Reports for each identifier whether its permission has been used. It asks the handshake
    ''' server to validate a cancellation and treats a rejected validation as "used". Identifiers
    ''' whose published ticket, ticket properties or numeric reservation id are missing are logged
    ''' as warnings and skipped. The result can therefore hold fewer entries than the input.
    ''' </summary>
    Protected Overrides Function CheckIdentifiersConsumptionStatus_Implementation(ByVal requestId As String, ByVal identifiers As System.Collections.Generic.List(Of GDta.GDTAPersist.ConsumptionIdentifier)) As GWSDTACommon.ConsumptionItem()
        Dim handshakeComView As GDTASaleAPI.ACHandShake.AccessControlCommunicationView = GDataProxy.GetComView(session.partner.CompanyCode.Value)

        Dim consumptionList As New List(Of GWSDTACommon.ConsumptionItem)
        ' `propertySet` and `pt` are shared by every iteration. Each identifier refreshes them
        ' through `GetPublishedTicket` and `HasProperty` before they are read.
        Dim propertySet As New WPropertySet
        Dim pt As New GPublishedTicket
        Dim validView As GDTASaleAPI.ValidationView = Nothing

        Dim saleManager As New GDTASaleAPI.ACHandShake.SaleManager

        For Each identifier As ConsumptionIdentifier In identifiers
            With identifier
                If Not GetPublishedTicket(.ProductId, .ConsumerCategoryId, .PriceCategoryId, pt) Then
                    session.AddNewAuditLog(GDta.GDeclaration.ELogType.Warning, GetErrorInfo(ErrorCodeEnum.CouldNotFindPublishedTicket).ErrorMessage)
                    Continue For
                End If

                If Not propertySet.HasProperty(pt, session.mdb) Then
                    session.AddNewAuditLog(GDeclaration.ELogType.Warning, GetErrorInfo(ErrorCodeEnum.NoDTAPropertyFound).ErrorMessage)
                    Continue For
                End If

                Dim acReservationId As Integer
                ' The access-control reservation id arrives as text but the permission id needs an
                ' integer. For example, "1234" parses to 1234, while "12A" is logged and skipped.
                If Not Integer.TryParse(identifier.ACReservationId, acReservationId) Then
                    session.AddNewAuditLog(GDeclaration.ELogType.Warning, GWSDTAService.GLogMaker.GetStateWithId("Invalid numeric reservation number", identifier.ACReservationId))
                    Continue For
                End If


                Dim opview As New GDTASaleAPI.OrderItemView
                With opview
                    .DatacarrierId = GetDatacarrierIdView(identifier.Identification)
                    ' Copies every published property as a string property keyed by its property
                    ' key.
                    For Each publishedProperty As GPublishedProperty In propertySet.properties
                        .DTAProperties.Add(New GDTASaleAPI.StringPropertyView(publishedProperty.PKey.Value, publishedProperty.PValue.Value), publishedProperty.PKey.Value)
                    Next

                    .G7PermissionId.CompanyCode = session.partner.CashDeskCompanyCode.Value
                    .G7PermissionId.CashDeskCode = session.partner.CashDeskCode.Value
                    .G7PermissionId.SerialNumber = acReservationId
                End With
                validView = saleManager.ValidateCancelOrderItem(handshakeComView, opview)
                TraceToBookerFlow(requestId, identifier.TicketItemId, validView)
                TraceFromBookerFlow(requestId, identifier.TicketItemId, validView)
                ' The status is derived from the negated validation result. If cancellation would
                ' be accepted the permission is `NotUsed`; if it would be refused it is `Used`.
                consumptionList.Add(New GWSDTACommon.ConsumptionItem(identifier.TicketItemId, identifier.ReservationId, GetPermissionStatus(Not validView.Value)))
            End With
        Next

        Return consumptionList.ToArray()

    End Function

    ''' <summary>
    ''' Maps True to `Used` and False to `NotUsed`.
    ''' </summary>
    Private Function GetPermissionStatus(ByVal consumed As Boolean) As GWSDTACommon.PermissionStatusEnum
        If consumed Then Return GWSDTACommon.PermissionStatusEnum.Used
        Return GWSDTACommon.PermissionStatusEnum.NotUsed
    End Function

#End Region

#Region "CheckOnlineStatus"

    ''' <summary>
    ''' Asks the handshake server for its access locations and reports a single entry for the
    ''' partner's company. Only the first returned location's status is used. A null or empty list
    ''' yields an empty array.
    ''' </summary>
    Protected Overrides Function CheckOnlineStatus_Implementation(ByVal requestId As String) As GWSDTACommon.AccessLocationItem()
        Dim saleManager As New GDTASaleAPI.ACHandShake.SaleManager
        Dim al As New List(Of GWSDTACommon.AccessLocationItem)
        Dim lvlst As List(Of GDTASaleAPI.LocationStatusView) = saleManager.CheckOnlineDTALocations(GDataProxy.GetComView(session.partner.CompanyCode.Value))
        ' This trace goes through the session overload that takes the location list directly, with
        ' no flow-log check in this method.
        session.TraceFromBookerFlow(requestId, lvlst)

        If Not lvlst Is Nothing AndAlso lvlst.Count > 0 Then
            Dim ali As New GWSDTACommon.AccessLocationItem
            ali.AccessLoccationId = session.partner.CompanyCode.Value
            ali.SystemOnlineFlag = lvlst(0).Status
            al.Add(ali)
        End If
        Return al.ToArray()
    End Function

#End Region

#Region "BlockIdentifications"

    ''' <summary>
    ''' Blocks each identification's data carrier for one year starting now and returns only the
    ''' failures. Unlike permission blocking, no local lookup happens first: every item is sent to
    ''' the server. An identification that cannot be converted to a data carrier view throws and
    ''' ends the whole call.
    ''' </summary>
    Protected Overrides Function BlockIdentifications_Implementation(ByVal requestId As String, ByVal BlockIdentificationCallItems() As GWSDTACommon.BlockIdentificationCallItem) As GWSDTACommon.IdentificationError()
        Dim handshakeComView As GDTASaleAPI.ACHandShake.AccessControlCommunicationView = GDataProxy.GetComView(session.partner.CompanyCode.Value)
        Dim saleManager As New GDTASaleAPI.ACHandShake.SaleManager
        Dim errlst As New List(Of GWSDTACommon.IdentificationError)
        For Each keyCarditem As GWSDTACommon.BlockIdentificationCallItem In BlockIdentificationCallItems
            Dim dataCarrier As GDTASaleAPI.DataCarrierIdView = GetDatacarrierIdView(GetPersistIdentification(keyCarditem.Identification))
            Dim validView As GDTASaleAPI.ValidationView = saleManager.BlockDataCarrier(handshakeComView, dataCarrier, Now, Now.AddYears(1), GetBlockingMessage(keyCarditem))
            ' The data carrier's text form serves as the per-item id in the flow log.
            TraceToBookerFlow(requestId, dataCarrier.ToString(), validView)
            TraceFromBookerFlow(requestId, dataCarrier.ToString(), validView)
            If Not validView.Value Then
                errlst.Add(New GWSDTACommon.IdentificationError(keyCarditem.Identification, validView.ErrorCode, validView.ErrorMessage))
            End If
        Next
        Return errlst.ToArray()
    End Function

    ''' <summary>
    ''' Same rule as the permission overload, with the fixed keycard text as the fallback.
    ''' </summary>
    Private Function GetBlockingMessage(ByVal bif As GWSDTACommon.BlockIdentificationCallItem) As String
        If bif.BlockingReasonSpecified Then
            Return bif.BlockingReason.ToString()
        End If
        Return "Keycard blocked"
    End Function

#End Region

#Region "UnblockIdentifications"

    ''' <summary>
    ''' Unblocks each identification's data carrier and returns only the identifications the server
    ''' refused. An empty result means all were unblocked.
    ''' </summary>
    Protected Overrides Function UnblockIdentifications_Implementation(ByVal requestId As String, ByVal identifications() As GWSDTACommon.Identification) As GWSDTACommon.IdentificationError()
        Dim handshakeComView As GDTASaleAPI.ACHandShake.AccessControlCommunicationView = GDataProxy.GetComView(session.partner.CompanyCode.Value)
        Dim saleManager As New GDTASaleAPI.ACHandShake.SaleManager
        Dim errlst As New List(Of GWSDTACommon.IdentificationError)

        For Each identification As GWSDTACommon.Identification In identifications
            Dim dataCarrier As GDTASaleAPI.DataCarrierIdView = GetDatacarrierIdView(GetPersistIdentification(identification))

            Dim validView As GDTASaleAPI.ValidationView = saleManager.UnblockDataCarrier(handshakeComView, dataCarrier)
            TraceToBookerFlow(requestId, dataCarrier.ToString(), validView)
            TraceFromBookerFlow(requestId, dataCarrier.ToString(), validView)
            If Not validView.Value Then
                errlst.Add(New GWSDTACommon.IdentificationError(identification, validView.ErrorCode, validView.ErrorMessage))
            End If
        Next
        Return errlst.ToArray()
    End Function

#End Region

#Region "UnblockPermissions"

    ''' <summary>
    ''' Mirror of `BlockPermissions_Implementation` without dates or a message. Each serial number
    ''' is first resolved to its data carrier locally; unresolvable ones are reported as
    ''' `CouldNotFindPermission` without contacting the server.
    ''' </summary>
    Protected Overrides Function UnblockPermissions_Implementation(ByVal requestId As String, ByVal PermissionSerialNumbers() As String) As GWSDTACommon.PermissionError()
        Dim handshakeComView As GDTASaleAPI.ACHandShake.AccessControlCommunicationView = GDataProxy.GetComView(session.partner.CompanyCode.Value)
        Dim saleManager As New GDTASaleAPI.ACHandShake.SaleManager
        Dim errlst As New List(Of GWSDTACommon.PermissionError)

        Dim dataCarrier As GDTASaleAPI.DataCarrierIdView = Nothing

        For Each permissionNumber As String In PermissionSerialNumbers
            If Not GetDataCarrierFromPermission(permissionNumber, dataCarrier) Then
                errlst.Add(New GWSDTACommon.PermissionError(permissionNumber, GetErrorInfo(ErrorCodeEnum.CouldNotFindPermission)))
                Continue For
            End If
            Dim validView As GDTASaleAPI.ValidationView = saleManager.UnblockPermission(handshakeComView, dataCarrier, permissionNumber)
            TraceToBookerFlow(requestId, permissionNumber, validView)
            TraceFromBookerFlow(requestId, permissionNumber, validView)
            If Not validView.Value Then
                errlst.Add(New GWSDTACommon.PermissionError(permissionNumber, validView.ErrorCode, validView.ErrorMessage))
            End If
        Next
        Return errlst.ToArray()
    End Function

#End Region

#Region "GetPermissions"

    ''' <summary>
    ''' Lists the permissions the handshake server holds for one identification, enriched from the
    ''' local order and published ticket. It returns `Nothing`, not an empty array, when the
    ''' identification is missing, when the server call fails, or when none of the returned
    ''' permissions could be matched locally. Unmatched permissions are logged and left out.
    ''' </summary>
    Protected Overrides Function GetPermissions_Implementation(ByVal requestId As String, ByVal identification As GWSDTACommon.Identification, ByVal StartDate As Date, ByVal StartDateSpecified As Boolean, ByVal EndDate As Date, ByVal EndDateSpecified As Boolean, ByVal OnlyValidOnes As Boolean) As GWSDTACommon.Permission()
        Dim hshPermission As List(Of GDTASaleAPI.PermissionView) = Nothing
        Dim wsPermissionList As New List(Of GWSDTACommon.Permission)
        Dim handShakeView As GDTASaleAPI.ValidationView = Nothing

        If identification Is Nothing Then
            session.AddNewAuditLog(GDeclaration.ELogType.Warning, GetErrorInfo(ErrorCodeEnum.NoDatacarrierIdentification).ErrorMessage)
            Return Nothing
        End If

        ' On failure the server's error message is written to the audit log. The out parameter
        ' `handShakeView` carries that message even when the call fails.
        If Not GetHandShakePermissions(requestId, identification, StartDate, StartDateSpecified, EndDate, EndDateSpecified, OnlyValidOnes, handShakeView, hshPermission) Then
            session.AddNewAuditLog(GDeclaration.ELogType.Warning, handShakeView.ErrorMessage)
            Return Nothing
        End If

        For Each permission As GDTASaleAPI.PermissionView In hshPermission
            Dim ticketOrderItem As GDTAPersist.TicketOrderItem = Nothing
            Dim order As GDTAPersist.Order = Nothing
            Dim pt As New GPublishedTicket

            ' The permission's `UPId` acts as the serial number for the local lookup. The order is
            ' loaded at deep depth because its insert date feeds the history list.
            If Not GetOrderItemFromPermission(permission.UPId, ticketOrderItem) OrElse Not GetOrderFromOrderItem(ticketOrderItem, order) Then
                session.AddNewAuditLog(GDeclaration.ELogType.Warning, GWSDTAService.GLogMaker.GetStateWithId(GetErrorInfo(ErrorCodeEnum.CouldNotFindPermission).ErrorMessage, permission.UPId))
                Continue For
            End If

            If Not GetPublishedTicket(ticketOrderItem, pt) Then
                session.AddNewAuditLog(GDeclaration.ELogType.Warning, GetErrorInfo(ErrorCodeEnum.CouldNotFindPublishedTicket).ErrorMessage)
                Continue For
            End If

            wsPermissionList.Add(GetPermissionData(order, pt, permission.UPId, permission))
        Next

        If wsPermissionList.Count > 0 Then
            Return wsPermissionList.ToArray
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the data carrier from the identification and converts the optional date bounds. An
    ''' unspecified bound is passed as `Nothing` rather than a default date. `hshPermissions` is
    ''' passed on to `saleManager.GetPermissions`, and the caller iterates whatever it holds
    ''' afterwards. The boolean result is the server's `Value` flag.
    ''' </summary>
    Private Function GetHandShakePermissions(ByVal requestId As String, ByVal identification As GWSDTACommon.Identification, ByVal startDate As Date, ByVal startDateSpecified As Boolean, ByVal endDate As Date, ByVal endDateSpecified As Boolean, ByVal onlyValidOnes As Boolean, ByRef validationView As GDTASaleAPI.ValidationView, ByRef hshPermissions As List(Of GDTASaleAPI.PermissionView)) As Boolean
        Dim handshakeComView As GDTASaleAPI.ACHandShake.AccessControlCommunicationView = GDataProxy.GetComView(session.partner.CompanyCode.Value)
        Dim dataCarrier As GDTASaleAPI.DataCarrierIdView = GetDatacarrierIdView(GetPersistIdentification(identification))
        Dim saleManager As New GDTASaleAPI.ACHandShake.SaleManager
        Dim gbDate1 As GBasic.GBDate = Nothing
        If startDateSpecified Then gbDate1 = New GBasic.GBDate(startDate)
        Dim gbDate2 As GBasic.GBDate = Nothing
        If endDateSpecified Then gbDate2 = New GBasic.GBDate(endDate)

        validationView = saleManager.GetPermissions(handshakeComView, dataCarrier, gbDate1, gbDate2, onlyValidOnes, hshPermissions)
        TraceToBookerFlow(requestId, validationView)
        TraceFromBookerFlow(requestId, validationView)
        Return validationView.Value
    End Function

    ''' <summary>
    ''' Returns one permission by serial number. The order of checks is: local data carrier and
    ''' order first, then the handshake server, then a null check on the server's permission, then
    ''' the published ticket. Any failure logs a warning (except the null permission) and returns
    ''' `Nothing`.
    ''' </summary>
    Protected Overrides Function GetPermission_Implementation(ByVal requestId As String, ByVal permissionSerialNumber As String) As GWSDTACommon.Permission

        Dim dataCarrier As GDTASaleAPI.DataCarrierIdView = Nothing
        Dim ticketOrderItem As GDTAPersist.TicketOrderItem = Nothing
        Dim order As GDTAPersist.Order = Nothing
        Dim hshPermission As GDTASaleAPI.PermissionView = Nothing
        Dim handShakeView As GDTASaleAPI.ValidationView = Nothing
        Dim pt As New GPublishedTicket


        If Not GetDataCarrierFromPermission(permissionSerialNumber, ticketOrderItem, dataCarrier) OrElse Not GetOrderFromOrderItem(ticketOrderItem, order) Then
            session.AddNewAuditLog(GDeclaration.ELogType.Warning, GWSDTAService.GLogMaker.GetStateWithId(GetErrorInfo(ErrorCodeEnum.CouldNotFindPermission).ErrorMessage, permissionSerialNumber))
            Return Nothing
        End If

        ' The local data carrier found above is what identifies the permission to the server, so
        ' the local lookup must come first.
        If Not GetHandShakePermission(requestId, permissionSerialNumber, dataCarrier, handShakeView, hshPermission) Then
            session.AddNewAuditLog(GDeclaration.ELogType.Warning, GWSDTAService.GLogMaker.GetStateWithId(handShakeView.ErrorMessage, permissionSerialNumber))
            Return Nothing
        End If

        ' The server can report success without returning a permission view. This guard stops
        ' `GetPermissionData` from being called with `Nothing`.
        If hshPermission Is Nothing Then
            Return Nothing
        End If

        If Not GetPublishedTicket(ticketOrderItem, pt) Then
            session.AddNewAuditLog(GDeclaration.ELogType.Warning, GetErrorInfo(ErrorCodeEnum.CouldNotFindPublishedTicket).ErrorMessage)
            Return Nothing
        End If

        Return GetPermissionData(order, pt, permissionSerialNumber, hshPermission)
    End Function

    ''' <summary>
    ''' Single-permission counterpart of `GetHandShakePermissions`. It traces both directions under
    ''' the request id only and returns the server's `Value` flag.
    ''' </summary>
    Private Function GetHandShakePermission(ByVal requestId As String, ByVal permissionSerialNumber As String, ByVal dataCarrier As GDTASaleAPI.DataCarrierIdView, ByRef validationView As GDTASaleAPI.ValidationView, ByRef hshPermission As GDTASaleAPI.PermissionView) As Boolean
        Dim handshakeComView As GDTASaleAPI.ACHandShake.AccessControlCommunicationView = GDataProxy.GetComView(session.partner.CompanyCode.Value)
        Dim saleManager As New GDTASaleAPI.ACHandShake.SaleManager

        validationView = saleManager.GetPermission(handshakeComView, dataCarrier, permissionSerialNumber, hshPermission)
        TraceToBookerFlow(requestId, validationView)
        TraceFromBookerFlow(requestId, validationView)

        Return validationView.Value

    End Function

    ''' <summary>
    ''' Merges three sources into the service permission. The serial number comes from the caller,
    ''' the validity category from the published ticket, and usage, validity dates, history and
    ''' value counters from the server's permission view. `ExpiryDate` is set to the same value as
    ''' `ValidTo`.
    ''' </summary>
    Private Function GetPermissionData(ByVal order As GDta.GDTAPersist.Order, ByVal publishedTicket As GDta.GPublishedTicket, ByVal permissionSerialNumber As String, ByVal hshPermission As GDTASaleAPI.PermissionView) As GWSDTACommon.Permission
        Dim wsPermission As New GWSDTACommon.Permission
        With wsPermission
            .SerialNumber = permissionSerialNumber
            .ValidityCategoryId = publishedTicket.ValidityCategoryID.Value
            .IsUsed = hshPermission.PermissionUsed
            .ValidFrom = hshPermission.ValidFrom
            .ValidTo = hshPermission.ValidTo
            .ExpiryDate = hshPermission.ValidTo
            .HistoryList = GetPermissionHistoryList(order, permissionSerialNumber, hshPermission)
            .ValueInfoList = GetValueInfoList(hshPermission)
        End With

        Return wsPermission
    End Function

    ''' <summary>
    ''' Emits at most one value entry, chosen in the priority order days, then points, then time;
    ''' only the first category with a positive purchased amount is used. For example, 0 days with
    ''' 10 points purchased and 4 remaining yields one entry of 10 points total and 4 remaining. If
    ''' none is positive it returns `Nothing`.
    ''' </summary>
    Private Function GetValueInfoList(ByVal hshPermission As GDTASaleAPI.PermissionView) As GWSDTACommon.ValueInfo()
        Dim l As New List(Of GWSDTACommon.ValueInfo)
        If hshPermission.PurchasedDays > 0 Then
            Dim valueTotal As New GWSDTACommon.Value(hshPermission.PurchasedDays, GWSDTACommon.ValueUnitEnum.Days)
            Dim valueRemaining As New GWSDTACommon.Value(hshPermission.RemainingDays, GWSDTACommon.ValueUnitEnum.Days)
            l.Add(New GWSDTACommon.ValueInfo(valueTotal, Nothing, valueRemaining))
        ElseIf hshPermission.PurchasedPoints > 0 Then
            Dim valueTotal As New GWSDTACommon.Value(hshPermission.PurchasedPoints, GWSDTACommon.ValueUnitEnum.Points)
            Dim valueRemaining As New GWSDTACommon.Value(hshPermission.RemainingPoints, GWSDTACommon.ValueUnitEnum.Points)
            l.Add(New GWSDTACommon.ValueInfo(valueTotal, Nothing, valueRemaining))
        ElseIf hshPermission.PurchasedTime > 0 Then
            Dim valueTotal As New GWSDTACommon.Value(hshPermission.PurchasedTime, GWSDTACommon.ValueUnitEnum.Trips)
            Dim valueRemaining As New GWSDTACommon.Value(hshPermission.RemainingTime, GWSDTACommon.ValueUnitEnum.Trips)
            l.Add(New GWSDTACommon.ValueInfo(valueTotal, Nothing, valueRemaining))
        End If

        If l.Count <> 0 Then
            Return l.ToArray
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Builds the history with a sale entry first, dated by the order's insert date. It then adds
    ''' one entry-location entry per server transaction, in the order the server returned them.
    ''' </summary>
    Private Function GetPermissionHistoryList(ByVal order As GDTAPersist.Order, ByVal permissionSerialNumber As String, ByVal hshPermission As GDTASaleAPI.PermissionView) As GWSDTACommon.HistoryEntry()
        Dim hslst As New List(Of GWSDTACommon.HistoryEntry)
        hslst.Add(New GWSDTACommon.SalesHistoryEntry(permissionSerialNumber, GWSDTACommon.UsageEnum.Sold, order.InsertDate.Value))

        For Each transaction As GDTASaleAPI.TransactionView In hshPermission.colTransactions
            Dim ahi As New GWSDTACommon.AccessHistoryEntry
            ahi.Id = transaction.TransactionId.ToString
            ahi.Usage = GWSDTACommon.UsageEnum.EnteredLocation
            ahi.UsageTime = transaction.TransactionDate

            ' Every access entry gets the same fixed English location text, because the
            ' transaction view's own location data is not used here.
            ahi.EnteredLocationName = New GWSDTACommon.LocalizedText() {New GWSDTACommon.LocalizedText With {.LanguageCode = GWSDTACommon.LanguageCodeEnum.eng, .Text = "Entered Location"}}
            hslst.Add(ahi)
        Next

        Return hslst.ToArray()
    End Function

    ''' <summary>
    ''' Loads the full order that owns the ticket order item at deep depth. A missing order makes
    ''' the caller treat the permission as not found.
    ''' </summary>
    Private Function GetOrderFromOrderItem(ByRef ticketOrderItem As GDTAPersist.TicketOrderItem, ByRef order As GDTAPersist.Order) As Boolean
        order = GDTAPersist.Order.Retrieve(session.partner, ticketOrderItem, GDTAPersist.PersistenceDepthEnum.Deep, session.mdb)
        Return order IsNot Nothing
    End Function

#End Region

#Region "BookTicketOrderItems"

    ''' <summary>
    ''' Books every ticket item of every order item on the handshake server and records a
    ''' confirmation per item instead of returning results. Order items whose published ticket or
    ''' properties are missing receive that error on all their items. Uncontrolled tickets are
    ''' confirmed as `NoError` without contacting the server. If at least one request was sent and
    ''' every sent request failed with a socket error code, the method throws so the caller sees the
    ''' server as unreachable rather than as per-item failures.
    ''' </summary>
    Protected Overrides Sub BookTicketOrderItems_Implementation(ByVal requestId As String, ByVal orderId As String, ByVal sellerId As String, ByVal orderItems As System.Collections.Generic.List(Of GDta.GDTAPersist.TicketOrderItem))

        Dim propertySet As New WPropertySet
        Dim pt As New GPublishedTicket
        ' Starts True and can only be cleared, never set again. A success, a non-socket failure or
        ' an exception during booking clears it.
        Dim allFailedWithSocketError As Boolean = True
        Dim nbRequestSent As Integer = 0

        For Each toi As GDTAPersist.TicketOrderItem In orderItems
            If Not GetPublishedTicket(toi, pt) Then
                SetConfirmations(toi, GetErrorInfo(ErrorCodeEnum.CouldNotFindPublishedTicket))
                Continue For
            End If

            If Not pt.IsControlled.Value Then
                SetConfirmations(toi, GetErrorInfo(ErrorCodeEnum.NoError))
                Continue For
            End If

            If Not propertySet.HasProperty(pt, session.mdb) Then
                SetConfirmations(toi, GetErrorInfo(ErrorCodeEnum.NoDTAPropertyFound))
                Continue For
            End If

            BookTicketOrderItem(requestId, sellerId, toi, propertySet, nbRequestSent, allFailedWithSocketError)
        Next

        ' Example: three items failing with codes that `IsSocketErrorCode` accepts leave
        ' `nbRequestSent` at 3 with the flag still True, so the method throws. If every ticket
        ' item was booked without identification, nothing was sent and no exception is raised.
        If nbRequestSent > 0 And allFailedWithSocketError Then
            Throw New Exception("Handshake server is not reachable")
        End If
    End Sub

    ''' <summary>
    ''' Books each ticket item of one order item and updates the shared counters through `ByRef`.
    ''' Items flagged for booking without identification are confirmed immediately and do not count
    ''' as sent.
    ''' </summary>
    Private Sub BookTicketOrderItem(ByVal requestId As String, ByVal sellerId As String, ByVal ticketOrderItem As GDTAPersist.TicketOrderItem, ByVal propertySet As WPropertySet, ByRef nbRequestSent As Integer, ByRef allFailedWithSocketError As Boolean)
        For Each tip As GDTAPersist.TicketItem In ticketOrderItem.TicketItems
            If tip.IsBookingWithoutIdentification Then
                SetConfirmation(tip, GetErrorInfo(ErrorCodeEnum.NoError))
                Continue For
            End If
            Try
                Dim validView As GDTASaleAPI.ValidationView = BookTicketItem(sellerId, ticketOrderItem, tip, propertySet)
                ' Incremented only after `BookTicketItem` returns. An exception (for example from
                ' converting the identification) therefore never counts as a sent request,
                ' although it still clears the socket flag.
                nbRequestSent += 1
                With validView
                    TraceToBookerFlow(requestId, tip.Id, validView)
                    TraceFromBookerFlow(requestId, tip.Id, validView)
                    If .Value Then
                        ' A successful booking stores the server's validation id with the
                        ' confirmation.
                        SetConfirmation(tip, GetErrorInfo(ErrorCodeEnum.NoError), .ValidationId)
                        allFailedWithSocketError = False
                    Else
                        SetConfirmation(tip, New GWSDTACommon.ErrorInformation(.ErrorCode, .ErrorMessage))
                        allFailedWithSocketError = allFailedWithSocketError AndAlso IsSocketErrorCode(.ErrorCode)
                    End If
                End With
            Catch ex As Exception
                ' Any exception becomes a per-item processing error so the remaining ticket items
                ' are still booked.
                SetConfirmation(tip, New GWSDTACommon.ErrorInformation(ErrorCodeEnum.MiscellaneousProcessingError, ex.Message))
                allFailedWithSocketError = False
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Builds the order item view for one ticket item and books it. The validity start falls back
    ''' to now when the order item has none. Each call draws a fresh serial number from the partner
    ''' counter, even if the booking later fails.
    ''' </summary>
    Private Function BookTicketItem(ByVal sellerId As String, ByVal ticketOrderItem As GDTAPersist.TicketOrderItem, ByVal ticketItem As GDTAPersist.TicketItem, ByVal propertyset As WPropertySet) As GDTASaleAPI.ValidationView
        Dim handshakeComView As GDTASaleAPI.ACHandShake.AccessControlCommunicationView = GDataProxy.GetComView(session.partner.CompanyCode.Value)
        Dim saleManager As New GDTASaleAPI.ACHandShake.SaleManager
        Dim opview As New GDTASaleAPI.OrderItemView
        With opview
            .DatacarrierId = GetDatacarrierIdView(ticketItem.Identification)
            If ticketOrderItem.ValidFromSpecified Then
                .ValidityStartDate = ticketOrderItem.ValidFrom
            Else
                .ValidityStartDate = Now
            End If
            .DepositTicket = ticketOrderItem.IsDepotTicket
            .G7B2BCustomerId = GetB2BCode(sellerId)
            .G7PermissionId.CompanyCode = session.partner.CashDeskCompanyCode.Value
            .G7PermissionId.CashDeskCode = session.partner.CashDeskCode.Value
            .G7PermissionId.SerialNumber = GetNewSerialNumber()
            .G7PermissionId.Upid = ticketItem.PermissionSerialNumber
            .Photo = ticketItem.Photo

            ' Order-item string attributes are added before ticket-item ones, and a key already
            ' present is skipped. If both define the same key, the order item's value is the one
            ' sent. Non-string attributes are ignored.
            For Each attr As AbstractAttribute In ticketOrderItem.Attributes
                If TypeOf attr Is StringAttribute And Not .Attributes.ExistItem(attr.Key) Then .Attributes.Add(New GDTASaleAPI.StringPropertyView(attr.Key, CType(attr, StringAttribute).Value), attr.Key)
            Next

            For Each attr As AbstractAttribute In ticketItem.Attributes
                If TypeOf attr Is StringAttribute And Not .Attributes.ExistItem(attr.Key) Then .Attributes.Add(New GDTASaleAPI.StringPropertyView(attr.Key, CType(attr, StringAttribute).Value), attr.Key)
            Next

            For Each publishedProperty As GPublishedProperty In propertyset.properties
                .DTAProperties.Add(New GDTASaleAPI.StringPropertyView(publishedProperty.PKey.Value, publishedProperty.PValue.Value), publishedProperty.PKey.Value)
            Next
        End With
        Return saleManager.BookOrderItem(handshakeComView, opview)
    End Function

    ''' <summary>
    ''' Converts a persisted identification into the server's data carrier id. Chip descriptors keep
    ''' their chip type, serial number and Luhn number with no symbology. Barcodes get a serial
    ''' rebuilt from the barcode text plus a computed Luhn check, and only Code128 and QR
    ''' symbologies are mapped. Any other symbology, any other identification type, or `Nothing`
    ''' reaches the final throw.
    ''' </summary>
    Private Function GetDatacarrierIdView(ByVal Identification As GDta.GDTAPersist.AbstractIdentification) As GDTASaleAPI.DataCarrierIdView
        If TypeOf Identification Is DataCarrierDescriptor Then
            Dim dataCarrierDescriptor As DataCarrierDescriptor = CType(Identification, DataCarrierDescriptor)
            Return New GDTASaleAPI.DataCarrierIdView(CType(CInt(dataCarrierDescriptor.ChipId), GDevice.GDeclaration.EChipType), dataCarrierDescriptor.SerialNumber, dataCarrierDescriptor.LuhnNumber.ToString(), GDTASaleAPI.SymbologyEnum.None)

        ElseIf TypeOf Identification Is BarcodeIdentification Then
            Dim bim As BarcodeIdentification = CType(Identification, BarcodeIdentification)
            ' The serial and its Luhn value are computed before the symbology is checked, so a
            ' barcode with an unmapped symbology still runs through both before throwing.
            Dim serial As String = GetBarcodeSerialNumber(bim.Identificator)
            Dim luhn As String = GGBasic.LuhnCheck("12", serial).ToString()
            Select Case bim.Symbology
                Case BarcodeSymbologyEnum.Code128
                    Return New GDTASaleAPI.DataCarrierIdView(GDevice.GDeclaration.EChipType.Barcode, serial, luhn, GDTASaleAPI.SymbologyEnum.Code128Symbology)
                Case BarcodeSymbologyEnum.QRCode
                    Return New GDTASaleAPI.DataCarrierIdView(GDevice.GDeclaration.EChipType.Barcode, serial, luhn, GDTASaleAPI.SymbologyEnum.QRCodeSymbology)
            End Select
        End If


        Throw New Exception(GetErrorInfo(ErrorCodeEnum.NoDatacarrierIdentification).ErrorMessage)
    End Function

    ''' <summary>
    ''' Parses the barcode text and joins the cash desk id padded to three digits with the ticket id
    ''' padded to seven. For example, cash desk 5 and ticket 1234 give "005" &amp; "0001234" =
    ''' "0050001234". Values wider than the pattern are not truncated.
    ''' </summary>
    Private Function GetBarcodeSerialNumber(ByVal identificator As String) As String
        Dim hs2 As bm_HS2 = bm_HS2.FromBarcodeString(identificator)
        Return hs2.CashDeskID.ToString("000") & hs2.TicketID.ToString("0000000")
    End Function

    ''' <summary>
    ''' Only these three codes count as socket errors. Every other code from the server clears the
    ''' "all failed with socket error" flag in `BookTicketOrderItem`.
    ''' </summary>
    Private Shared Function IsSocketErrorCode(ByVal errorNumber As Integer) As Boolean
        Select Case errorNumber
            Case 10060, 10061, 11001
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Draws the next value from the partner's counter that the constructor prepared. The counter
    ''' returns -1 when it has no value for the key, and that is turned into an exception naming the
    ''' key, so no booking is sent with -1.
    ''' </summary>
    Private Function GetNewSerialNumber() As Integer
        Dim k As String = GSynchronizer.GetSerialNumberCounterKey(session.partner)
        Dim id As Integer = GSynchronizer.GetNewCounterValue(k, session.mdb)
        If id = -1 Then Throw New Exception("Counter value not found (" & k & ")")
        Return id
    End Function

    ''' <summary>
    ''' Looks up the B2B partner record by company code, partner code and seller id, and returns its
    ''' contract customer code. It returns an empty string when the seller has no record, so the
    ''' booking is still sent.
    ''' </summary>
    Private Function GetB2BCode(ByVal sellerId As String) As String
        Dim b2bp As New GPartnerB2B
        If b2bp.Find(session.partner.CompanyCode, session.partner.Code, New GBasic.GBString(sellerId), session.mdb) Then
            Return b2bp.ContractCustomer_Code.Value
        Else
            Return String.Empty
        End If
    End Function

#End Region

#Region "CancelTicketOrderItem"

    ''' <summary>
    ''' Cancels every ticket item of an order item on the handshake server and returns only the
    ''' failures. A null order item yields a single error without ids. A missing published ticket or
    ''' missing properties yields one error per ticket item. An uncontrolled ticket returns an empty
    ''' array without contacting the server.
    ''' </summary>
    Protected Overrides Function CancelTicketOrderItem_Implementation(ByVal requestId As String, ByVal ticketOrderItem As GDta.GDTAPersist.TicketOrderItem) As GWSDTACommon.CancelationError()
        Dim handshakeComView As GDTASaleAPI.ACHandShake.AccessControlCommunicationView = GDataProxy.GetComView(session.partner.CompanyCode.Value)
        Dim pt As New GPublishedTicket
        Dim propertySet As New WPropertySet
        Dim saleManager As New GDTASaleAPI.ACHandShake.SaleManager
        Dim validView As GDTASaleAPI.ValidationView = Nothing
        Dim errlst As New List(Of GWSDTACommon.CancelationError)

        If ticketOrderItem Is Nothing Then
            Return {New GWSDTACommon.CancelationError(Nothing, Nothing, GetErrorInfo(ErrorCodeEnum.NoPersistentOrderItem))}
        End If

        If Not GetPublishedTicket(ticketOrderItem, pt) Then
            Return GetRejectedCancelation(ticketOrderItem, GetErrorInfo(ErrorCodeEnum.CouldNotFindPublishedTicket))
        End If

        If pt.IsControlled.Value Then
            If Not propertySet.HasProperty(pt, session.mdb) Then
                Return GetRejectedCancelation(ticketOrderItem, GetErrorInfo(ErrorCodeEnum.NoDTAPropertyFound))
            End If

            For Each tip As GDTAPersist.TicketItem In ticketOrderItem.TicketItems
                Dim opview As New GDTASaleAPI.OrderItemView
                With opview
                    .DatacarrierId = GetDatacarrierIdView(tip.Identification)
                    For Each publishedProperty As GPublishedProperty In propertySet.properties
                        .DTAProperties.Add(New GDTASaleAPI.StringPropertyView(publishedProperty.PKey.Value, publishedProperty.PValue.Value), publishedProperty.PKey.Value)
                    Next
                    ' The order item's `ValidFrom` is used directly here, with no fallback to now
                    ' as in `BookTicketItem`.
                    .ValidityStartDate = ticketOrderItem.ValidFrom
                    .G7PermissionId.CompanyCode = session.partner.CashDeskCompanyCode.Value
                    .G7PermissionId.CashDeskCode = session.partner.CashDeskCode.Value
                    ' The reservation number is stored as text and converted with `CInt`, which
                    ' raises an exception for text that is not numeric.
                    .G7PermissionId.SerialNumber = CInt(tip.ACReservationNumber)
                    .G7PermissionId.Upid = tip.PermissionSerialNumber
                End With

                validView = saleManager.CancelOrderItem(handshakeComView, opview)
                TraceToBookerFlow(requestId, tip.Id, validView)
                TraceFromBookerFlow(requestId, tip.Id, validView)
                If Not validView.Value Then
                    errlst.Add(New GWSDTACommon.CancelationError(tip.Id, tip.ACReservationNumber, validView.ErrorCode, validView.ErrorMessage))
                End If
            Next
        End If

        Return errlst.ToArray()

    End Function

    ''' <summary>
    ''' Repeats the same error for each ticket item, with that item's id and reservation number, so
    ''' the caller gets one rejection per item. An order item with no ticket items yields an empty
    ''' array.
    ''' </summary>
    Private Function GetRejectedCancelation(ByVal ticketOrderItem As GDTAPersist.TicketOrderItem, ByVal errInfo As GWSDTACommon.ErrorInformation) As GWSDTACommon.CancelationError()
        Dim l As New List(Of GWSDTACommon.CancelationError)

        For Each tip As GDTAPersist.TicketItem In ticketOrderItem.TicketItems
            l.Add(New GWSDTACommon.CancelationError(tip.Id, tip.ACReservationNumber, errInfo))
        Next

        Return l.ToArray()
    End Function

#End Region

End Class
