' Tracks three status flags shared by recipe subclasses and sets them at each lifecycle step.
' OnNew clears all three, MakeNewRecipe raises all three, and ReadFrom and WriteTo both leave the
' recipe valid, unmodified and not new, then return True.
Option Explicit On
Option Strict On

Imports Foundation

<Serializable()> Public MustInherit Class clsRecipeBase
    Inherits clsMyClassBase

    Protected mbValid As Boolean
    Protected mbModified As Boolean
    Protected mbNewKensaData As Boolean

    ' Keeps the paths only: each part's own constructor sizes its arrays, then calls OnNew.
    Protected Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
    End Sub

    Public Property Valid() As Boolean
        Get
            Return mbValid
        End Get
        Set(ByVal value As Boolean)
            mbValid = value
        End Set
    End Property
    Public Property Modified() As Boolean
        Get
            Return mbModified
        End Get
        Set(ByVal value As Boolean)
            mbModified = value
        End Set
    End Property
    Public Property NewKensaData() As Boolean
        Get
            Return mbNewKensaData
        End Get
        Set(ByVal value As Boolean)
            mbNewKensaData = value
        End Set
    End Property
    ''' <summary>
    ''' All arguments are ignored here, and strWorkName is passed ByRef but never changed.
    ''' </summary>
    Public Overridable Sub MakeNewRecipe(ByRef strWorkName As String, ByVal nCells As Short, ByVal nRows As Short, ByVal nSensors As Short, ByVal nLines As Integer, ByVal nCrossLines As Integer, ByVal dPitch As Double, ByVal dCrossPitch As Double)
        mbNewKensaData = True
        mbModified = True
        mbValid = True
    End Sub

    ' ファイルより
    '   読み込む
    Friend Overridable Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As Boolean
        ' Nothing is read from tfp, yet a loaded recipe counts as matching its file.
        mbNewKensaData = False
        mbModified = False
        mbValid = True
        Return True
    End Function

    ' ファイルに
    '   書き込む
    Friend Overridable Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        ' The flags end the same as after ReadFrom, and sw is never written to.
        mbNewKensaData = False
        mbModified = False
        mbValid = True
        Return True
    End Function
    ''' <summary>
    ''' Unlike MakeNewRecipe, Valid stays False until the recipe is made, read or written.
    ''' </summary>
    Protected Overrides Sub OnNew()
        mbNewKensaData = False
        mbModified = False
        mbValid = False
    End Sub
End Class
