' Stand-in for GDevice, the maker's device library: the chip types of data carriers.
Namespace GDevice
    Public Class GDeclaration
        Public Enum EChipType
            Barcode = 12
        End Enum
    End Class
End Namespace
