''' <summary>
''' Does the web service's part: sets up a partner's data and calls all ten operations of the
''' service in turn, printing what each returns.
''' </summary>
Module Program
    Sub Main()
        ' The default constructor starts the access system, which the later steps read through
        ' host.AccessSystem without a Nothing check.
        Dim host As New Host()
        Dim service As GWSDTAServiceHS2.GService = host.Service

        ' Called before any booking, with a request id of its own like every call below.
        Dim locations As AccessLocationItem() = service.CheckOnlineStatus("R1")
        ' Each location prints as its id followed by online=True or online=False.
        Console.WriteLine("CheckOnlineStatus: " & String.Join(", ", locations.Select(Function(l) l.AccessLoccationId & " online=" & l.SystemOnlineFlag)))

        ' The loop below reads each ticket item's Confirmation and ACReservationNumber, so it
        ' depends on Book having set them.
        host.Book()
        For Each tip As TicketItem In host.Item.TicketItems
            Console.WriteLine("BookTicketOrderItems: " & tip.Id & " " & tip.Confirmation.ErrorMessage & ", reservation number " & tip.ACReservationNumber)
        Next

        ' Queries by host.Card, the carrier only T1 was given. T2, which is on a barcode, is not
        ' reached this way.
        For Each p As Permission In service.GetPermissions("R3", host.Card, Nothing, False, Nothing, False, True)
            Console.WriteLine("GetPermissions: " & Describe(p))
        Next
        ' Asks for PSN-2 by its permission serial number alone. Describe prints "none" if the
        ' result is Nothing.
        Console.WriteLine("GetPermission: " & Describe(service.GetPermission("R4", "PSN-2")))

        ' The entry is recorded before the consumption check, so that check sees one entry on
        ' PSN-1 and none on PSN-2.
        host.AccessSystem.RecordEntry("PSN-1")
        Console.WriteLine("Gate entry recorded for PSN-1")
        ' Identifier(0) and Identifier(1) are taken after booking, so they carry the reservation
        ' numbers that Book left on T1 and T2.
        For Each c As ConsumptionItem In service.CheckIdentifiersConsumptionStatus("R5", New List(Of ConsumptionIdentifier) From {host.Identifier(0), host.Identifier(1)})
            Console.WriteLine("CheckIdentifiersConsumptionStatus: " & c.TicketItemId & " " & c.Status.ToString())
        Next

        ' The end date is 30 days from today, and the Specified flag is set alongside it.
        Dim block As New BlockPermissionCallItem With {.PermissionSerialNumber = "PSN-2", .ValidityEndDate = Today.AddDays(30), .ValidityEndDateSpecified = True}
        Console.WriteLine("BlockPermissions: " & Errors(service.BlockPermissions("R6", {block}).Select(Function(e) e.PermissionSerialNumber & " " & e.ErrorInformation.ErrorMessage)))
        ' Permissions(1) is the access system's second entry. This assumes PSN-2 was booked
        ' second, after PSN-1, and an index of 1 throws if fewer than two permissions are held.
        Console.WriteLine("  PSN-2 blocked until " & host.AccessSystem.Permissions(1).BlockedTo.ToString("d"))
        ' PSN-9 was never booked, so one line in the output is expected to concern it.
        Console.WriteLine("UnblockPermissions: " & Errors(service.UnblockPermissions("R7", {"PSN-2", "PSN-9"}).Select(Function(e) e.PermissionSerialNumber & " " & e.ErrorInformation.ErrorMessage)))
        Console.WriteLine("BlockIdentifications: " & Errors(service.BlockIdentifications("R8", {New BlockIdentificationCallItem With {.Identification = host.Card}}).Select(Function(e) e.ErrorInformation.ErrorMessage)))
        Console.WriteLine("  blocked carriers: " & String.Join(", ", host.AccessSystem.BlockedCarriers))
        Console.WriteLine("UnblockIdentifications: " & Errors(service.UnblockIdentifications("R9", {host.Card}).Select(Function(e) e.ErrorInformation.ErrorMessage)))
        ' Cancels the whole order item after PSN-1 has had a gate entry.
        Console.WriteLine("CancelTicketOrderItem: " & Errors(service.CancelTicketOrderItem("R10", host.Item).Select(Function(e) e.TicketItemId & " " & e.ErrorInformation.ErrorMessage)))
        ' Lists the Upid of each permission still held, so the effect of cancelling can be seen.
        Console.WriteLine("  permissions left in the access system: " & String.Join(", ", host.AccessSystem.Permissions.Select(Function(p) p.Item.G7PermissionId.Upid)))
    End Sub

    Private Function Describe(p As Permission) As String
        If p Is Nothing Then Return "none"
        ' Only the first value entry is described. An empty ValueInfoList throws here.
        Dim value As ValueInfo = p.ValueInfoList(0)
        ' Dates use the short date format of the current culture ("d").
        Return p.SerialNumber & " valid " & p.ValidFrom.ToString("d") & " to " & p.ValidTo.ToString("d") & ", used=" & p.IsUsed & ", " &
            value.Remaining.Amount & " of " & value.Total.Amount & " " & value.Total.Unit.ToString() & " left, " & p.HistoryList.Length & " history entries"
    End Function

    Private Function Errors(messages As IEnumerable(Of String)) As String
        ' The query passed in is run twice, once by Any and again by Join. No messages gives "no
        ' errors", and two messages a and b give "a; b".
        Return If(messages.Any(), String.Join("; ", messages), "no errors")
    End Function
End Module
