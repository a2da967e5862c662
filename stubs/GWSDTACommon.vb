' Stand-in for GWSDTACommon, the web service's contract types: call items, results and errors.
Namespace GWSDTACommon

    Public Class ErrorInformation
        Public ErrorCode As Integer
        Public ErrorMessage As String

        Public Sub New(code As Integer, message As String)
            ErrorCode = code
            ErrorMessage = message
        End Sub
    End Class

    Public Enum BarcodeSymbologyEnum
        Code128
        QRCode
    End Enum

    ''' <summary>
    ''' A card (chip id, serial, Luhn) or, when Barcode is set, a barcode (text, symbology).
    ''' </summary>
    Public Class Identification
        Public ChipId As Integer
        Public SerialNumber As String
        Public LuhnNumber As Integer
        Public Barcode As String
        Public Symbology As BarcodeSymbologyEnum
    End Class

    Public Enum BlockingReasonEnum
        Lost
        Stolen
    End Enum

    Public Class BlockPermissionCallItem
        Public PermissionSerialNumber As String
        Public ValidityStartDate As Date
        Public ValidityStartDateSpecified As Boolean
        Public ValidityEndDate As Date
        Public ValidityEndDateSpecified As Boolean
        Public BlockingReason As BlockingReasonEnum
        Public BlockingReasonSpecified As Boolean
    End Class

    Public Class BlockIdentificationCallItem
        Public Identification As Identification
        Public BlockingReason As BlockingReasonEnum
        Public BlockingReasonSpecified As Boolean
    End Class

    Public Class PermissionError
        Public PermissionSerialNumber As String
        Public ErrorInformation As ErrorInformation

        Public Sub New(permissionSerialNumber As String, errorInformation As ErrorInformation)
            Me.PermissionSerialNumber = permissionSerialNumber
            Me.ErrorInformation = errorInformation
        End Sub

        Public Sub New(permissionSerialNumber As String, code As Integer, message As String)
            Me.New(permissionSerialNumber, New ErrorInformation(code, message))
        End Sub
    End Class

    Public Class IdentificationError
        Public Identification As Identification
        Public ErrorInformation As ErrorInformation

        Public Sub New(identification As Identification, code As Integer, message As String)
            Me.Identification = identification
            ErrorInformation = New ErrorInformation(code, message)
        End Sub
    End Class

    Public Class CancelationError
        Public TicketItemId As String
        Public ReservationNumber As String
        Public ErrorInformation As ErrorInformation

        Public Sub New(ticketItemId As String, reservationNumber As String, errorInformation As ErrorInformation)
            Me.TicketItemId = ticketItemId
            Me.ReservationNumber = reservationNumber
            Me.ErrorInformation = errorInformation
        End Sub

        Public Sub New(ticketItemId As String, reservationNumber As String, code As Integer, message As String)
            Me.New(ticketItemId, reservationNumber, New ErrorInformation(code, message))
        End Sub
    End Class

    Public Enum PermissionStatusEnum
        NotUsed
        Used
    End Enum

    Public Class ConsumptionItem
        Public TicketItemId As String
        Public ReservationId As String
        Public Status As PermissionStatusEnum

        Public Sub New(ticketItemId As String, reservationId As String, status As PermissionStatusEnum)
            Me.TicketItemId = ticketItemId
            Me.ReservationId = reservationId
            Me.Status = status
        End Sub
    End Class

    Public Class AccessLocationItem
        Public AccessLoccationId As String
        Public SystemOnlineFlag As Boolean
    End Class

    Public Enum ValueUnitEnum
        Days
        Points
        Trips
    End Enum

    Public Class Value
        Public Amount As Integer
        Public Unit As ValueUnitEnum

        Public Sub New(amount As Integer, unit As ValueUnitEnum)
            Me.Amount = amount
            Me.Unit = unit
        End Sub
    End Class

    Public Class ValueInfo
        Public Total As Value
        Public Used As Value
        Public Remaining As Value

        Public Sub New(total As Value, used As Value, remaining As Value)
            Me.Total = total
            Me.Used = used
            Me.Remaining = remaining
        End Sub
    End Class

    Public Enum UsageEnum
        Sold
        EnteredLocation
    End Enum

    Public Enum LanguageCodeEnum
        eng
    End Enum

    Public Class LocalizedText
        Public LanguageCode As LanguageCodeEnum
        Public Text As String
    End Class

    Public Class HistoryEntry
        Public Id As String
        Public Usage As UsageEnum
        Public UsageTime As Date
    End Class

    Public Class SalesHistoryEntry
        Inherits HistoryEntry

        Public Sub New(id As String, usage As UsageEnum, usageTime As Date)
            Me.Id = id
            Me.Usage = usage
            Me.UsageTime = usageTime
        End Sub
    End Class

    Public Class AccessHistoryEntry
        Inherits HistoryEntry
        Public EnteredLocationName As LocalizedText()
    End Class

    Public Class Permission
        Public SerialNumber As String
        Public ValidityCategoryId As Integer
        Public IsUsed As Boolean
        Public ValidFrom As Date
        Public ValidTo As Date
        Public ExpiryDate As Date
        Public HistoryList As HistoryEntry()
        Public ValueInfoList As ValueInfo()
    End Class

End Namespace
