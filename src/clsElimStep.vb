' Holds one recipe section of three settings (an on/off flag, a single-precision threshold and an
' integer range) in one private structure, and adds them to the text stream that the base recipe
' class reads and writes. Construction and MakeNewRecipe reset the values to False, 0.1 and 10000.
' ReadFrom and WriteTo let the base class handle its part of the stream first. They then handle a
' heading line plus one comma line for these values, so the read must follow the same order as the
' write.
Imports Foundation.clsUtility

<Serializable> _
Public Class clsElimStep
    Inherits clsRecipeBase
    Implements ICloneable

    Private Structure typDB
        Friend bUsed As Boolean
        Friend fThresh As Single
        Friend nRange As Integer
    End Structure
    ''' <summary>
    ''' The structure holds only value fields, so the memberwise copy in Clone gives each copy its
    ''' own settings.
    ''' </summary>
    Private mudtDB As typDB

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        OnNew()
    End Sub

    '状態
    Public Property Used() As Boolean
        Get
            Dim bData As Boolean = False
            ' While the object is not valid, Exit Property returns the Boolean default, False, and
            ' the setter below ignores writes.
            If mbValid = False Then Exit Property
            bData = mudtDB.bUsed
            Return bData
        End Get
        Set(value As Boolean)
            If mbValid = False Then Exit Property
            mudtDB.bUsed = value
            mbModified = True
        End Set
    End Property

    'データ
    Public Property Thresh() As Single
        Get
            ' 0.1 matches the default set in OnNew and is what callers get while the object is not
            ' valid.
            Dim fData As Single = 0.1F
            If mbValid = False Then Return fData
            fData = mudtDB.fThresh
            Return fData
        End Get
        Set(value As Single)
            mudtDB.fThresh = value
            mbModified = True
        End Set
    End Property
    Public Property Range() As Integer
        Get
            ' 10000 likewise mirrors the OnNew default for the invalid case.
            Dim nData As Integer = 10000
            If mbValid = False Then Return nData
            nData = mudtDB.nRange
            Return nData
        End Get
        Set(value As Integer)
            mudtDB.nRange = value
            mbModified = True
        End Set
    End Property

    Protected Overrides Sub OnNew()
        On Error GoTo HandleErr

        mudtDB.bUsed = False
        mudtDB.fThresh = 0.1F
        mudtDB.nRange = 10000

        Exit Sub

HandleErr:
        Const csFUNC_NAME As String = ".OnNew"
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & csFUNC_NAME & _
                                     "[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    Public Overrides Sub MakeNewRecipe(ByRef strWorkName As String, ByVal nCells As Short, ByVal nRows As Short, ByVal nSensors As Short, _
                                       ByVal nLines As Integer, ByVal nCrossLines As Integer, ByVal dPitch As Double, ByVal dCrossPitch As Double)
        On Error GoTo HandleErr

        ' The settings are reset before the base class builds the rest of the new recipe.
        mudtDB.bUsed = False
        mudtDB.fThresh = 0.1F
        mudtDB.nRange = 10000

        MyBase.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, _
                             nLines, nCrossLines, dPitch, dCrossPitch)


        Exit Sub

HandleErr:
        Const csFUNC_NAME As String = ".MakeNewRecipe"
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & csFUNC_NAME & _
                                     "[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)

    End Sub

    Friend Overrides Function ReadFrom(ByRef tfp As IO.StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo HandleErr

        Dim bRet As Boolean = True
        Dim sLines As String()

        ' The base section comes first in the stream, so it must be consumed before this section's
        ' lines. Its result is passed back, and reading continues even when it is False.
        bRet = MyBase.ReadFrom(tfp, nVersion)

        ' Streams below version 1004 hold no ElimStep section, so nothing more is read and the
        ' current values are kept as they are rather than reset.
        If nVersion < 1004 Then Return bRet


        '見出し↓
        tfp.ReadLine()

        sLines = Split(tfp.ReadLine, ",")

        ' WriteTo stores the flag with CInt, so True arrives as -1 and False as 0, and CBool turns
        ' both back. A line such as "-1,0.25,5000" gives True, 0.25 and 5000. A short line or a
        ' value that cannot be parsed jumps to HandleErr.
        mudtDB.bUsed = CBool(sLines(0))
        mudtDB.fThresh = CSng(sLines(1))
        mudtDB.nRange = CInt(sLines(2))

        Return bRet

HandleErr:
        ' Any runtime error in the base read or the parsing ends here: it is reported through
        ' MyMsgBox with the function name and error number, and False is returned.
        ReadFrom = False
        Const csFUNC_NAME As String = ".ReadFrom"
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & csFUNC_NAME & _
                                     "[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        On Error GoTo HandleErr
        Dim sb As New Text.StringBuilder()
        Dim bRet As Boolean

        bRet = MyBase.WriteTo(sw)

        ' This heading line is what ReadFrom skips without checking its text.
        sw.WriteLine("=ElimStep=")

        ' The values are written in the order ReadFrom expects: the flag as -1 or 0, then the
        ' threshold, then the range.
        sw.WriteLine("{0},{1},{2}", CInt(mudtDB.bUsed), mudtDB.fThresh, _
                     mudtDB.nRange)

        Return bRet

HandleErr:
        WriteTo = False
        Const csFUNC_NAME As String = ".WriteTo"
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & csFUNC_NAME & _
                                     "[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    'コピー
    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        Return Clone()
    End Function

    Public Shadows Function Clone() As clsElimStep
        Dim obj As clsElimStep = CType(Me.MemberwiseClone, clsElimStep)
        Return obj
    End Function
End Class
