' The maker's Environment library: the machine's settings, which the library's caller creates and
' hands in.
Namespace Global.Environment

    Public Class clsEnvVars
        Public Const cnADChsMax As Integer = 384

        ' Measuring instruments that examine one cell [1..4].
        Public Enum enuADChsPerCell
            OneInstrument = 1
        End Enum

        ' AD channels this machine has.
        Public Property NoOfADChs() As Integer = cnADChsMax
        Public Property MPX() As Double
    End Class

End Namespace
