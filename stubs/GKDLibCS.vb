' Stand-in for GKDLibCS, the maker's coding library: reads the cash desk and ticket ids from a
' barcode. This stand-in's own layout is two decimal numbers, "desk-ticket" ("5-1234").
Namespace GKDLibCS.Coding.Handshake
    Public Class bm_HS2
        Public CashDeskID As Integer
        Public TicketID As Integer

        ''' <summary>
        ''' Throws for text it can't read.
        ''' </summary>
        Public Shared Function FromBarcodeString(text As String) As bm_HS2
            Dim parts As String() = text.Split("-"c)
            If parts.Length <> 2 Then Throw New FormatException("Unreadable barcode: " & text)
            Return New bm_HS2 With {.CashDeskID = Integer.Parse(parts(0)), .TicketID = Integer.Parse(parts(1))}
        End Function
    End Class
End Namespace
