' Stand-in for GDTASaleAPI, the maker's client of the access-control system: the views it sends
' and receives, and a SaleManager that sends each request to the stand-in access system started
' for the company (AccessSystem.vb). With none started it answers like a refused connection.
Imports GBasic

Namespace GDTASaleAPI

    Public Class ValidationView
        Public Value As Boolean
        Public ValidationId As String
        Public ErrorCode As Integer
        Public ErrorMessage As String
        Public TraceSend As String
        Public TraceReceive As String
    End Class

    Public Enum SymbologyEnum
        None
        Code128Symbology
        QRCodeSymbology
    End Enum

    Public Class DataCarrierIdView
        Public ChipType As GDevice.GDeclaration.EChipType
        Public SerialNumber As String
        Public Luhn As String
        Public Symbology As SymbologyEnum

        Public Sub New(chipType As GDevice.GDeclaration.EChipType, serialNumber As String, luhn As String, symbology As SymbologyEnum)
            Me.ChipType = chipType
            Me.SerialNumber = serialNumber
            Me.Luhn = luhn
            Me.Symbology = symbology
        End Sub

        Public Overrides Function ToString() As String
            Return ChipType.ToString() & " " & SerialNumber & "-" & Luhn
        End Function
    End Class

    Public Class StringPropertyView
        Public Key As String
        Public Value As String

        Public Sub New(key As String, value As String)
            Me.Key = key
            Me.Value = value
        End Sub
    End Class

    Public Class StringPropertyViewCollection
        Inherits Dictionary(Of String, StringPropertyView)

        Public Overloads Sub Add(item As StringPropertyView, key As String)
            MyBase.Add(key, item)
        End Sub

        Public Function ExistItem(key As String) As Boolean
            Return ContainsKey(key)
        End Function
    End Class

    Public Class G7PermissionId
        Public CompanyCode As String
        Public CashDeskCode As Integer
        Public SerialNumber As Integer
        Public Upid As String
    End Class

    Public Class OrderItemView
        Public DatacarrierId As DataCarrierIdView
        Public ValidityStartDate As Date
        Public DepositTicket As Boolean
        Public G7B2BCustomerId As String
        Public Photo As Byte()
        Public G7PermissionId As New G7PermissionId
        Public DTAProperties As New StringPropertyViewCollection
        Public Attributes As New StringPropertyViewCollection
    End Class

    Public Class LocationStatusView
        Public Status As Boolean
    End Class

    Public Class TransactionView
        Public TransactionId As Integer
        Public TransactionDate As Date
    End Class

    Public Class PermissionView
        Public UPId As String
        Public PermissionUsed As Boolean
        Public ValidFrom As Date
        Public ValidTo As Date
        Public PurchasedDays As Integer
        Public RemainingDays As Integer
        Public PurchasedPoints As Integer
        Public RemainingPoints As Integer
        Public PurchasedTime As Integer
        Public RemainingTime As Integer
        Public colTransactions As New List(Of TransactionView)
    End Class

End Namespace

Namespace GDTASaleAPI.ACHandShake

    Public Class AccessControlCommunicationView
        Public CompanyCode As String
    End Class

    Public Class GDataProxy
        Public Shared Function GetComView(companyCode As String) As AccessControlCommunicationView
            Return New AccessControlCommunicationView With {.CompanyCode = companyCode}
        End Function
    End Class

    Public Class SaleManager

        Public Function BookOrderItem(comView As AccessControlCommunicationView, item As OrderItemView) As ValidationView
            Return Send(comView, "BookOrderItem", item.DatacarrierId, item.G7PermissionId.SerialNumber, Function(s) s.Book(item))
        End Function

        Public Function CancelOrderItem(comView As AccessControlCommunicationView, item As OrderItemView) As ValidationView
            Return Send(comView, "CancelOrderItem", item.DatacarrierId, item.G7PermissionId.SerialNumber, Function(s) s.Cancel(item, True))
        End Function

        Public Function ValidateCancelOrderItem(comView As AccessControlCommunicationView, item As OrderItemView) As ValidationView
            Return Send(comView, "ValidateCancelOrderItem", item.DatacarrierId, item.G7PermissionId.SerialNumber, Function(s) s.Cancel(item, False))
        End Function

        Public Function BlockPermission(comView As AccessControlCommunicationView, carrier As DataCarrierIdView, permissionSerialNumber As String, startDate As Date, endDate As Date, message As String) As ValidationView
            Return Send(comView, "BlockPermission", carrier, permissionSerialNumber, Function(s) s.BlockPermission(carrier, permissionSerialNumber, startDate, endDate))
        End Function

        Public Function UnblockPermission(comView As AccessControlCommunicationView, carrier As DataCarrierIdView, permissionSerialNumber As String) As ValidationView
            Return Send(comView, "UnblockPermission", carrier, permissionSerialNumber, Function(s) s.BlockPermission(carrier, permissionSerialNumber, Date.MinValue, Date.MinValue))
        End Function

        Public Function BlockDataCarrier(comView As AccessControlCommunicationView, carrier As DataCarrierIdView, startDate As Date, endDate As Date, message As String) As ValidationView
            Return Send(comView, "BlockDataCarrier", carrier, Nothing, Function(s) s.BlockCarrier(carrier, True))
        End Function

        Public Function UnblockDataCarrier(comView As AccessControlCommunicationView, carrier As DataCarrierIdView) As ValidationView
            Return Send(comView, "UnblockDataCarrier", carrier, Nothing, Function(s) s.BlockCarrier(carrier, False))
        End Function

        Public Function GetPermissions(comView As AccessControlCommunicationView, carrier As DataCarrierIdView, fromDate As GBDate, toDate As GBDate, onlyValid As Boolean, ByRef permissions As List(Of PermissionView)) As ValidationView
            Dim found As List(Of PermissionView) = Nothing
            Dim answer As ValidationView = Send(comView, "GetPermissions", carrier, Nothing, Function(s) s.GetPermissions(carrier, fromDate, toDate, onlyValid, found))
            permissions = found
            Return answer
        End Function

        Public Function GetPermission(comView As AccessControlCommunicationView, carrier As DataCarrierIdView, permissionSerialNumber As String, ByRef permission As PermissionView) As ValidationView
            Dim found As PermissionView = Nothing
            Dim answer As ValidationView = Send(comView, "GetPermission", carrier, permissionSerialNumber, Function(s) s.GetPermission(carrier, permissionSerialNumber, found))
            permission = found
            Return answer
        End Function

        ''' <summary>
        ''' Nothing when the access system can't be reached.
        ''' </summary>
        Public Function CheckOnlineDTALocations(comView As AccessControlCommunicationView) As List(Of LocationStatusView)
            Dim system As AccessSystem = AccessSystem.Find(comView.CompanyCode)
            If system Is Nothing Then Return Nothing
            Return New List(Of LocationStatusView) From {New LocationStatusView With {.Status = system.Online}}
        End Function

        Private Function Send(comView As AccessControlCommunicationView, operation As String, carrier As DataCarrierIdView, id As Object, request As Func(Of AccessSystem, ValidationView)) As ValidationView
            Dim system As AccessSystem = AccessSystem.Find(comView.CompanyCode)
            Dim answer As ValidationView = If(system Is Nothing, New ValidationView With {.ErrorCode = 10061, .ErrorMessage = "Connection refused"}, request(system))
            answer.TraceSend = New XElement(operation, New XAttribute("carrier", "" & carrier?.ToString()), New XAttribute("id", "" & id)).ToString()
            answer.TraceReceive = New XElement(operation & "Answer", New XAttribute("value", answer.Value), New XAttribute("id", "" & answer.ValidationId), New XAttribute("error", answer.ErrorCode), New XAttribute("message", "" & answer.ErrorMessage)).ToString()
            Return answer
        End Function

    End Class

End Namespace
