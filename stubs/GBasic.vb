' Stand-in for GBasic, the maker's basic types and database layer: typed values, an in-memory
' database (GMDB, no SQL) and the Luhn check digit.
Imports GDta
Imports GDta.GDTAPersist

Namespace GBasic

    Public Class GBString
        Public Value As String

        Public Sub New(value As String)
            Me.Value = value
        End Sub
    End Class

    Public Class GBDate
        Public Value As Date

        Public Sub New(value As Date)
            Me.Value = value
        End Sub
    End Class

    Public Class GBBoolean
        Public Value As Boolean

        Public Sub New(value As Boolean)
            Me.Value = value
        End Sub
    End Class

    Public Class GBInteger
        Public Value As Integer

        Public Sub New(value As Integer)
            Me.Value = value
        End Sub
    End Class

    ''' <summary>
    ''' In-memory database: one list per kind of record.
    ''' </summary>
    Public Class GMDB
        Public ReadOnly Counters As New Dictionary(Of String, Integer)
        Public ReadOnly PublishedTickets As New List(Of GPublishedTicket)
        Public ReadOnly PartnersB2B As New List(Of GPartnerB2B)
        Public ReadOnly Orders As New List(Of Order)
    End Class

    Public Class GGBasic
        ''' <summary>
        ''' The Luhn check digit computed over prefix and number.
        ''' </summary>
        Public Shared Function LuhnCheck(prefix As String, number As String) As Integer
            Dim digits As String = prefix & number
            Dim sum As Integer = 0
            For i As Integer = 0 To digits.Length - 1
                Dim d As Integer = AscW(digits(digits.Length - 1 - i)) - AscW("0"c)
                If i Mod 2 = 0 Then d *= 2
                If d > 9 Then d -= 9
                sum += d
            Next
            Return (10 - sum Mod 10) Mod 10
        End Function
    End Class

End Namespace
