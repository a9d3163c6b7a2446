' Holds, for each AD channel, a used flag and two normalize voltages (a 1st and a 2nd) on top of
' the base recipe. The constructor sizes the channel table and OnNew fills defaults, and
' MakeNewRecipe later resets those values in place. ReadFrom and WriteTo exchange the same three
' blocks of six 64-value lines after the base class's own section. Clone deep-copies the table so
' copies can be edited independently.
Imports Foundation.clsUtility

<Serializable()> _
Public Class clsNormalize : Inherits clsRecipeBase : Implements ICloneable
    ''' <summary>
    ''' Per-channel record; fVolt is indexed by position in cTemperatureName, so index 0 is the 1st
    ''' voltage and 1 the 2nd.
    ''' </summary>
    Private Structure typNormalize
        Friend bUsed As Boolean
        Friend fVolt() As Single
        ''' <summary>
        ''' Must run before fVolt is touched, since a new structure's fVolt array is Nothing until
        ''' this ReDim sizes it to two elements.
        ''' </summary>
        Friend Sub Initialize()
            ReDim Me.fVolt(cTemperatureName.Length - 1)
        End Sub
    End Structure
    Dim mudtNormalize() As typNormalize
    Private Const cStdVlt As Single = 1.0F
    Private Const cStdVlt2nd As Single = 1.0F
    Private Shared cTemperatureName() As String = {"1st", "2nd"}

    ''' <summary>
    ''' While the recipe is not valid, the getter returns False and the setter does nothing, so
    ''' mbModified is left unchanged.
    ''' </summary>
    Default Public Property Used(ByVal nADCh As Integer) As Boolean
        Get
            Dim bRet As Boolean = False
            If Not mbValid Then Return bRet
            Return mudtNormalize(nADCh).bUsed
        End Get
        Set(ByVal Value As Boolean)
            If Not mbValid Then Exit Property
            mudtNormalize(nADCh).bUsed = Value : mbModified = True
        End Set
    End Property
    Public Property StdVoltage(ByVal nADCh As Integer, ByVal nThIdx As Integer) As Single
        Get
            ' An invalid recipe reports the standard 1.0 default instead of reading the table.
            Dim sglRet As Single = cStdVlt
            If Not mbValid Then Return sglRet
            Return mudtNormalize(nADCh).fVolt(nThIdx)
        End Get
        Set(ByVal Value As Single)
            If Not mbValid Then Exit Property
            mudtNormalize(nADCh).fVolt(nThIdx) = Value : mbModified = True
        End Set
    End Property

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        ' Gives one entry per AD channel, indices 0 to cnADChsMax - 1.
        ReDim mudtNormalize(Environment.clsEnvVars.cnADChsMax - 1)
        OnNew()
    End Sub

    Protected Overrides Sub OnNew()
        On Error GoTo ErrorHandle
        Dim nChIdx As Integer
        For nChIdx = 0 To UBound(mudtNormalize)
            With mudtNormalize(nChIdx)
                ' Allocates fVolt, which MakeNewRecipe, ReadFrom, WriteTo and Clone all depend on.
                .Initialize()
                .bUsed = False
                .fVolt(0) = cStdVlt
                .fVolt(1) = cStdVlt2nd
            End With
        Next
        Exit Sub

ErrorHandle:
        ' Errors are reported in a message box showing the type name, error number and
        ' description, and are not rethrown.
        MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub
    Public Overrides Sub MakeNewRecipe(ByRef strWorkName As String, ByVal nCells As Short, ByVal nRows As Short, _
        ByVal nSensors As Short, ByVal nLines As Integer, ByVal nCrossLines As Integer, ByVal dPitch As Double, ByVal dCrossPitch As Double)
        On Error GoTo ErrorHandle
        Dim nChIdx As Integer
        ' Resets values only and does not reallocate fVolt, so it relies on OnNew having already
        ' run from the constructor.
        For nChIdx = 0 To UBound(mudtNormalize)
            With mudtNormalize(nChIdx)
                .bUsed = False
                .fVolt(0) = cStdVlt
                .fVolt(1) = cStdVlt2nd
            End With
        Next

        MyBase.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        Exit Sub

ErrorHandle:
        MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".MakeNewRecipe[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Friend Overrides Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo ErrorHandle
        Dim nChIdx As Integer, nTh As Integer
        Dim nCh As Integer

        ' The base section comes first in the stream, so it must be read before the normalize
        ' header.
        ReadFrom = MyBase.ReadFrom(tfp, nVersion)
        tfp.ReadLine() '"=Normalize="
        Dim aryData() As String

        nChIdx = 0
        For nTh = 0 To 5
            aryData = Split(tfp.ReadLine(), ",")
            For nCh = 0 To 63
                ' Field 0 is the line label, hence nCh + 1. Used values are written as integers,
                ' and a nonzero text such as "-1" converts to True while "0" converts to False.
                mudtNormalize(nChIdx).bUsed = CType(aryData(nCh + 1), Boolean)
                nChIdx += 1
            Next nCh
        Next nTh
        nChIdx = 0
        For nTh = 0 To 5
            aryData = Split(tfp.ReadLine(), ",")
            For nCh = 0 To 63
                mudtNormalize(nChIdx).fVolt(0) = CType(aryData(nCh + 1), Single)
                nChIdx += 1
            Next nCh
        Next nTh

        nChIdx = 0
        For nTh = 0 To 5
            aryData = Split(tfp.ReadLine(), ",")
            For nCh = 0 To 63
                mudtNormalize(nChIdx).fVolt(1) = CType(aryData(nCh + 1), Single)
                nChIdx += 1
            Next nCh
        Next nTh
        ' On success the result is whatever the base ReadFrom returned.
        Exit Function

ErrorHandle:
        ' A short line, bad number or missing line lands here and makes the whole read return
        ' False.
        ReadFrom = False
        MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
        Exit Function
    End Function
    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        On Error GoTo ErrorHandle
        Dim nChIdx As Integer, nTh As Integer
        Dim nCh As Integer, strbld As New System.Text.StringBuilder
        WriteTo = MyBase.WriteTo(sw)

        sw.WriteLine("=Normalize=")

        nChIdx = 0
        For nTh = 0 To 5
            strbld.Clear() : strbld.Append(String.Format("Used{0},", nTh))
            For nCh = 0 To 63
                ' A True flag is written as -1 and a False flag as 0, which ReadFrom turns back
                ' into Booleans.
                strbld.Append(CType(mudtNormalize(nChIdx).bUsed, Integer))
                strbld.Append(",")
                nChIdx += 1
            Next nCh
            ' Drops the trailing comma left after the 64th value.
            strbld.Remove(strbld.Length - 1, 1)
            sw.WriteLine(strbld.ToString())
        Next nTh
        nChIdx = 0
        For nTh = 0 To 5
            strbld.Clear() : strbld.Append(String.Format("NrmVlt{0},", nTh))
            For nCh = 0 To 63
                strbld.Append(mudtNormalize(nChIdx).fVolt(0))
                strbld.Append(",")
                nChIdx += 1
            Next nCh
            strbld.Remove(strbld.Length - 1, 1)
            sw.WriteLine(strbld.ToString())
        Next nTh

        ' The 2nd-voltage block is written last, matching the order in which ReadFrom expects the
        ' three blocks.
        nChIdx = 0
        For nTh = 0 To 5
            strbld.Clear() : strbld.Append(String.Format("2ndNrmVlt{0},", nTh))
            For nCh = 0 To 63
                strbld.Append(mudtNormalize(nChIdx).fVolt(1))
                strbld.Append(",")
                nChIdx += 1
            Next nCh
            strbld.Remove(strbld.Length - 1, 1)
            sw.WriteLine(strbld.ToString())
        Next nTh
        Exit Function

ErrorHandle:
        WriteTo = False
        MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
        Exit Function
    End Function
    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

#Region " ICloneable Members "
    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function
    Public Overloads Function Clone() As clsNormalize
        ' MemberwiseClone is shallow. Cloning the array copies the structures, but each copied
        ' fVolt still points at the original's voltage array.
        Dim objNew As clsNormalize = CType(Me.MemberwiseClone(), clsNormalize)
        objNew.mudtNormalize = CType(mudtNormalize.Clone(), typNormalize())
        ' Without this loop, editing StdVoltage on the copy would also change the original.
        For i As Integer = 0 To UBound(mudtNormalize)
            objNew.mudtNormalize(i).fVolt = CType(mudtNormalize(i).fVolt.Clone(), Single())
        Next
        Return objNew
    End Function
#End Region
End Class
