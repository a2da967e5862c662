' Stand-in for the access-control system, a server that commands gates: not rebuilt, kept in
' memory. One is started per company; it keeps the permissions it booked and the blocked carriers.
' RecordEntry and Online let the host play a gate entry and an offline location.
Imports GBasic

Namespace GDTASaleAPI

    Public Class AccessSystem
        Private Shared ReadOnly started As New Dictionary(Of String, AccessSystem)
        Public Online As Boolean = True
        Public ReadOnly Permissions As New List(Of BookedPermission)
        Public ReadOnly BlockedCarriers As New List(Of String)
        Private lastTransactionId As Integer

        Public Shared Function Start(companyCode As String) As AccessSystem
            SyncLock started
                started(companyCode) = New AccessSystem
                Return started(companyCode)
            End SyncLock
        End Function

        Friend Shared Function Find(companyCode As String) As AccessSystem
            SyncLock started
                Return If(started.ContainsKey(companyCode), started(companyCode), Nothing)
            End SyncLock
        End Function

        ''' <summary>
        ''' A gate entry on the permission with that Upid.
        ''' </summary>
        Public Sub RecordEntry(upid As String)
            lastTransactionId += 1
            Permissions.Find(Function(p) p.Item.G7PermissionId.Upid = upid).Entries.Add(New TransactionView With {.TransactionId = lastTransactionId, .TransactionDate = Now})
        End Sub

        Friend Function Book(item As OrderItemView) As ValidationView
            If BlockedCarriers.Contains(item.DatacarrierId.ToString()) Then Return Refuse(3, "Data carrier blocked")
            Permissions.Add(New BookedPermission With {.Item = item})
            Return New ValidationView With {.Value = True, .ValidationId = item.G7PermissionId.SerialNumber.ToString()}
        End Function

        ''' <summary>
        ''' Refuses an unknown or used permission; removes it only when remove is set.
        ''' </summary>
        Friend Function Cancel(item As OrderItemView, remove As Boolean) As ValidationView
            Dim p As BookedPermission = Permissions.Find(Function(x) x.Item.G7PermissionId.SerialNumber = item.G7PermissionId.SerialNumber)
            If p Is Nothing Then Return Refuse(1, "Unknown permission")
            If p.Entries.Count > 0 Then Return Refuse(2, "Permission used")
            If remove Then Permissions.Remove(p)
            Return New ValidationView With {.Value = True}
        End Function

        Friend Function BlockPermission(carrier As DataCarrierIdView, upid As String, startDate As Date, endDate As Date) As ValidationView
            Dim p As BookedPermission = FindPermission(carrier, upid)
            If p Is Nothing Then Return Refuse(1, "Unknown permission")
            p.BlockedFrom = startDate
            p.BlockedTo = endDate
            Return New ValidationView With {.Value = True}
        End Function

        Friend Function BlockCarrier(carrier As DataCarrierIdView, block As Boolean) As ValidationView
            If BlockedCarriers.Contains(carrier.ToString()) = block Then Return Refuse(If(block, 3, 4), If(block, "Data carrier already blocked", "Data carrier not blocked"))
            If block Then BlockedCarriers.Add(carrier.ToString()) Else BlockedCarriers.Remove(carrier.ToString())
            Return New ValidationView With {.Value = True}
        End Function

        ''' <summary>
        ''' The carrier's permissions valid at some time between the dates (Nothing: open), onlyValid
        ''' leaving out blocked and expired ones.
        ''' </summary>
        Friend Function GetPermissions(carrier As DataCarrierIdView, fromDate As GBDate, toDate As GBDate, onlyValid As Boolean, ByRef found As List(Of PermissionView)) As ValidationView
            found = Permissions.Where(Function(p) p.Item.DatacarrierId.ToString() = carrier.ToString() AndAlso (fromDate Is Nothing OrElse p.ValidTo >= fromDate.Value) AndAlso (toDate Is Nothing OrElse p.ValidFrom <= toDate.Value) AndAlso Not (onlyValid AndAlso (p.IsBlocked OrElse p.ValidTo < Now))).Select(Function(p) p.ToView()).ToList()
            Return New ValidationView With {.Value = True}
        End Function

        Friend Function GetPermission(carrier As DataCarrierIdView, upid As String, ByRef found As PermissionView) As ValidationView
            found = FindPermission(carrier, upid)?.ToView()
            Return New ValidationView With {.Value = True}
        End Function

        Private Function FindPermission(carrier As DataCarrierIdView, upid As String) As BookedPermission
            Return Permissions.Find(Function(p) p.Item.G7PermissionId.Upid = upid AndAlso p.Item.DatacarrierId.ToString() = carrier.ToString())
        End Function

        Private Shared Function Refuse(code As Integer, message As String) As ValidationView
            Return New ValidationView With {.ErrorCode = code, .ErrorMessage = message}
        End Function
    End Class

    ''' <summary>
    ''' A booked permission: the request it was booked with, its block period and its gate entries.
    ''' </summary>
    Public Class BookedPermission
        Public Item As OrderItemView
        Public BlockedFrom As Date
        Public BlockedTo As Date
        Public ReadOnly Entries As New List(Of TransactionView)

        Public ReadOnly Property ValidFrom As Date
            Get
                Return Item.ValidityStartDate
            End Get
        End Property

        ''' <summary>
        ''' The purchased days after the start; a year when no days were purchased.
        ''' </summary>
        Public ReadOnly Property ValidTo As Date
            Get
                Dim days As Integer = Purchased("PurchasedDays")
                Return If(days > 0, ValidFrom.AddDays(days), ValidFrom.AddYears(1))
            End Get
        End Property

        Public ReadOnly Property IsBlocked As Boolean
            Get
                Return BlockedFrom <= Now AndAlso Now < BlockedTo
            End Get
        End Property

        Private Function Purchased(key As String) As Integer
            Return If(Item.DTAProperties.ExistItem(key), CInt(Item.DTAProperties(key).Value), 0)
        End Function

        Friend Function ToView() As PermissionView
            Dim view As New PermissionView With {.UPId = Item.G7PermissionId.Upid, .ValidFrom = ValidFrom, .ValidTo = ValidTo, .PermissionUsed = Entries.Count > 0,
                .PurchasedDays = Purchased("PurchasedDays"), .PurchasedPoints = Purchased("PurchasedPoints"), .PurchasedTime = Purchased("PurchasedTime")}
            view.RemainingDays = Math.Max(0, view.PurchasedDays - Entries.Count)
            view.RemainingPoints = Math.Max(0, view.PurchasedPoints - Entries.Count)
            view.RemainingTime = Math.Max(0, view.PurchasedTime - Entries.Count)
            view.colTransactions.AddRange(Entries)
            Return view
        End Function
    End Class

End Namespace
