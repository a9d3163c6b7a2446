' This project's own Environment code, under the maker's namespace name: the machine's settings,
' which the library's caller creates and hands in, written with only the members the recipe
' classes call.
Namespace Global.Environment

    Public Class clsEnvVars
        Public Const cnADChsMax As Integer = 384

        ' Measuring instruments that examine one cell [1..4].
        Public Enum enuADChsPerCell
            OneInstrument = 1
        End Enum

        Private mnNoOfADChs As Integer = cnADChsMax
        Private mdMPX As Double

        ' AD channels this machine has.
        Public Property NoOfADChs() As Integer
            Get
                Return mnNoOfADChs
            End Get
            Set(ByVal value As Integer)
                mnNoOfADChs = value
            End Set
        End Property

        Public Property MPX() As Double
            Get
                Return mdMPX
            End Get
            Set(ByVal value As Double)
                mdMPX = value
            End Set
        End Property
    End Class

End Namespace
