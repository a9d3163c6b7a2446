' Holds per-channel threshold settings for a recipe section: a use flag, a Base choice, and
' two-element gain, upper-limit and lower-limit arrays. The constructor's OnNew only allocates
' those arrays. MakeNewRecipe fills defaults before calling the base, and ReadFrom fills them from
' saved text. WriteTo emits a "=CalcThresh=" section of eight six-row blocks in a fixed order, and
' ReadFrom reads them back in that order, skipping the Base block for data older than version
' 1002. Clone copies every nested array, so a clone shares no per-channel state with its source.
Option Explicit On
Option Strict On

Imports System.IO
Imports Foundation.clsUtility

<Serializable()> _
Public Class clsCalcTh
    Inherits clsRecipeBase
    Implements ICloneable

    ''' <summary>
    ''' WriteTo stores these numbers and ReadFrom converts them back with CType, so renumbering a
    ''' member changes how saved text is read.
    ''' </summary>
    Public Enum enuBase As Short
        Minority = 0
        Majority = 1
    End Enum

    ''' <summary>
    ''' Each array holds two entries: index 0 is written under the "-DwnWd" labels and index 1 under
    ''' the "-UpWd" labels.
    ''' </summary>
    Private Structure typCalcThresh
        Public bUsed As Boolean
        Public enmBase As enuBase
        Public nGain() As Short
        Public nUpperLimit() As Integer
        Public nLowerLimit() As Integer
        Friend Sub Initialize()
            ReDim nGain(1)
            ReDim nLowerLimit(1)
            ReDim nUpperLimit(1)
        End Sub
    End Structure

    ''' <summary>
    ''' Uses the same bound as clsApprox, so nADCh means the same channel range in both classes.
    ''' </summary>
    Private Const cnMaxSgmnts_Align As Integer = clsApprox.cnMaxSgmnts_Align

    ''' <summary>
    ''' Marked NonSerialized, so runtime serialization of this class leaves the field Nothing in the
    ''' deserialized object. The recipe text written by WriteTo is how these values are persisted.
    ''' </summary>
    <NonSerialized()> Private mudtCalcTh(cnMaxSgmnts_Align - 1) As typCalcThresh

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        OnNew()
    End Sub

    ''' <summary>
    ''' This is the default property, so obj(n) reaches channel n. While mbValid is False, reads
    ''' return the fallback and writes are ignored without setting mbModified. An index beyond the
    ''' array raises an error to the caller.
    ''' </summary>
    Default Public Property Used(ByVal nADCh As Integer) As Boolean
        Get
            Used = False
            If mbValid = False Then Exit Property

            Used = mudtCalcTh(nADCh).bUsed

        End Get
        Set(ByVal Value As Boolean)
            If mbValid = False Then Exit Property

            mudtCalcTh(nADCh).bUsed = Value
            mbModified = True

        End Set
    End Property

    Public Property Base(ByVal nADCh As Integer) As enuBase
        Get
            Base = enuBase.Majority
            If mbValid = False Then Exit Property

            Base = mudtCalcTh(nADCh).enmBase

        End Get
        Set(ByVal Value As enuBase)
            If mbValid = False Then Exit Property

            mudtCalcTh(nADCh).enmBase = Value
            mbModified = True

        End Set
    End Property

    ''' <summary>
    ''' Exposed as Integer but stored as Short. A value outside -32768..32767, such as 40000, makes
    ''' CShort raise OverflowException, which this setter does not catch. nIdx must be 0 or 1.
    ''' </summary>
    Public Property Gain(ByVal nADCh As Integer, ByVal nIdx As Integer) As Integer
        Get
            Gain = 50
            If mbValid = False Then Exit Property

            Gain = mudtCalcTh(nADCh).nGain(nIdx)
        End Get
        Set(ByVal Value As Integer)
            If mbValid = False Then Exit Property

            mudtCalcTh(nADCh).nGain(nIdx) = CShort(Value)
            mbModified = True

        End Set
    End Property

    ''' <summary>
    ''' nIdx selects the -DwnWd (0) or -UpWd (1) entry. Any other value raises
    ''' IndexOutOfRangeException.
    ''' </summary>
    Public Property UpperLimit(ByVal nADCh As Integer, ByVal nIdx As Integer) As Integer
        Get
            UpperLimit = 1000
            If mbValid = False Then Exit Property

            UpperLimit = mudtCalcTh(nADCh).nUpperLimit(nIdx)

        End Get
        Set(ByVal Value As Integer)
            If mbValid = False Then Exit Property

            mudtCalcTh(nADCh).nUpperLimit(nIdx) = Value
            mbModified = True

        End Set
    End Property

    Public Property LowerLimit(ByVal nADCh As Integer, ByVal nIdx As Integer) As Integer
        Get
            LowerLimit = 300
            If mbValid = False Then Exit Property

            LowerLimit = mudtCalcTh(nADCh).nLowerLimit(nIdx)

        End Get
        Set(ByVal Value As Integer)
            If mbValid = False Then Exit Property

            mudtCalcTh(nADCh).nLowerLimit(nIdx) = Value
            mbModified = True

        End Set
    End Property

    ''' <summary>
    ''' Only allocates the arrays. Until MakeNewRecipe or ReadFrom runs, every flag is False, every
    ''' gain and limit is 0 and every Base is Minority (0), even though the getters' fallbacks are
    ''' Majority, 50, 1000 and 300.
    ''' </summary>
    Protected Overrides Sub OnNew()
        On Error GoTo ErrorHandle
        Dim nADC As Integer

        For nADC = 0 To UBound(mudtCalcTh)
            With mudtCalcTh(nADC)
                ReDim .nGain(1)
                ReDim .nUpperLimit(1)
                ReDim .nLowerLimit(1)
            End With
        Next
        Exit Sub

ErrorHandle:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString() & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>
    ''' Writes into the arrays that OnNew allocated, so it depends on the constructor having run.
    ''' The defaults match the getters' fallbacks and are set before the base call.
    ''' </summary>
    Public Overrides Sub MakeNewRecipe( _
                                        ByRef strWorkName As String, _
                                        ByVal nCells As Short, _
                                        ByVal nRows As Short, _
                                        ByVal nSensors As Short, _
                                        ByVal nLines As Integer, _
                                        ByVal nCrossLines As Integer, _
                                        ByVal dPitch As Double, _
                                        ByVal dCrossPitch As Double _
                                    )
        On Error GoTo ErrorHandle
        Dim nADC As Integer
        Dim nIdx As Integer

        For nADC = 0 To UBound(mudtCalcTh)
            With mudtCalcTh(nADC)
                .bUsed = False
                .enmBase = enuBase.Majority
                For nIdx = 0 To 1
                    .nGain(nIdx) = 50
                    .nUpperLimit(nIdx) = 1000
                    .nLowerLimit(nIdx) = 300
                Next
            End With
        Next

        Call MyBase.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        Exit Sub

ErrorHandle:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString() & ".MakeNewRecipe[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>
    ''' Reads a header line, then 6 Used rows, 6 Base rows when nVersion is 1002 or more, and 6 rows
    ''' for each of Gain, UpperLimit and LowerLimit at index 0 and 1. That is 42 or 48 rows. Returns
    ''' the base result, or False on error, with earlier assignments kept.
    ''' </summary>
    Friend Overrides Function ReadFrom(ByRef tfp As StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo ErrorHandle
        Dim nSect As Integer
        Dim nADC As Integer
        Dim nADCh As Integer
        Dim buf1() As String

        ReadFrom = MyBase.ReadFrom(tfp, nVersion)
        tfp.ReadLine() ' Section Header
        nADCh = 0
        For nADC = 0 To 5
            buf1 = Split(tfp.ReadLine, ",")
            For nSect = 0 To 63
                ' Field 0 is the row label. WriteTo stores True as -1, which CBool reads back as
                ' True.
                mudtCalcTh(nADCh).bUsed = CBool(buf1(nSect + 1))
                nADCh = nADCh + 1
            Next
        Next
        ' Older data has no Base rows. For version 1001, the Gain rows follow the Used rows
        ' directly, and every channel gets Majority.
        If 1002 <= nVersion Then
            nADCh = 0
            For nADC = 0 To 5
                buf1 = Split(tfp.ReadLine, ",")
                For nSect = 0 To 63
                    mudtCalcTh(nADCh).enmBase = CType(CInt(buf1(nSect + 1)), enuBase)
                    nADCh = nADCh + 1
                Next
            Next
        Else
            ' Covers the whole array, not just the 384 entries that the row loops reach.
            For nADC = 0 To UBound(mudtCalcTh)
                mudtCalcTh(nADC).enmBase = enuBase.Majority
            Next
        End If
        nADCh = 0
        For nADC = 0 To 5
            buf1 = Split(tfp.ReadLine, ",")
            For nSect = 0 To 63
                ' Each block restarts nADCh at 0. Row r, column c maps to channel r * 64 + c, so
                ' row 1, column 0 is channel 64.
                mudtCalcTh(nADCh).nGain(0) = CShort(buf1(nSect + 1))
                nADCh = nADCh + 1
            Next
        Next

        nADCh = 0
        For nADC = 0 To 5
            buf1 = Split(tfp.ReadLine, ",")
            For nSect = 0 To 63
                mudtCalcTh(nADCh).nGain(1) = CShort(buf1(nSect + 1))
                nADCh = nADCh + 1
            Next
        Next

        nADCh = 0
        For nADC = 0 To 5
            buf1 = Split(tfp.ReadLine, ",")
            For nSect = 0 To 63
                mudtCalcTh(nADCh).nUpperLimit(0) = CInt(buf1(nSect + 1))
                nADCh = nADCh + 1
            Next
        Next

        nADCh = 0
        For nADC = 0 To 5
            buf1 = Split(tfp.ReadLine, ",")
            For nSect = 0 To 63
                mudtCalcTh(nADCh).nUpperLimit(1) = CInt(buf1(nSect + 1))
                nADCh = nADCh + 1
            Next
        Next

        nADCh = 0
        For nADC = 0 To 5
            buf1 = Split(tfp.ReadLine, ",")
            For nSect = 0 To 63
                mudtCalcTh(nADCh).nLowerLimit(0) = CInt(buf1(nSect + 1))
                nADCh = nADCh + 1
            Next
        Next

        nADCh = 0
        For nADC = 0 To 5
            buf1 = Split(tfp.ReadLine, ",")
            For nSect = 0 To 63
                mudtCalcTh(nADCh).nLowerLimit(1) = CInt(buf1(nSect + 1))
                nADCh = nADCh + 1
            Next
        Next
        Exit Function

ErrorHandle:
        ReadFrom = False
        MyMsgBox(LogPathAtNew, Me.GetType.ToString() & ".ReadFrom[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    ''' <summary>
    ''' Always writes the Base block, so the output matches the version 1002 and later layout that
    ''' ReadFrom expects. Returns the base result, or False on error.
    ''' </summary>
    Friend Overrides Function WriteTo(ByRef sw As StreamWriter) As Boolean
        On Error GoTo ErrorHandle
        Dim nSect As Integer
        Dim nADC As Integer
        Dim nADCh As Integer
        Dim sb As New System.Text.StringBuilder

        WriteTo = MyBase.WriteTo(sw)
        sw.WriteLine("=CalcThresh=")
        nADCh = 0
        For nADC = 0 To 5
            sb.Clear()
            sb.Append(String.Format("Used{0},", nADC))

            For nSect = 0 To 63
                ' CInt(True) is -1 in Visual Basic, so a used channel is written as -1.
                sb.Append(CInt(mudtCalcTh(nADCh).bUsed))
                sb.Append(",")
                nADCh = nADCh + 1
            Next
            ' Removes the trailing comma, leaving the label plus 64 values per row.
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString())
        Next

        nADCh = 0
        For nADC = 0 To 5
            sb.Clear()
            sb.Append(String.Format("Base{0},", nADC))

            For nSect = 0 To 63
                sb.Append(CInt(mudtCalcTh(nADCh).enmBase))
                sb.Append(",")
                nADCh = nADCh + 1
            Next
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString())
        Next

        nADCh = 0
        For nADC = 0 To 5
            sb.Clear()
            ' Index 0 of each array goes under the -DwnWd label and index 1 under -UpWd. ReadFrom
            ' relies on this block order.
            sb.Append(String.Format("Gain{0}-DwnWd,", nADC))

            For nSect = 0 To 63
                sb.Append(mudtCalcTh(nADCh).nGain(0))
                sb.Append(",")
                nADCh = nADCh + 1
            Next
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString())
        Next

        nADCh = 0
        For nADC = 0 To 5
            sb.Clear()
            sb.Append(String.Format("Gain{0}-UpWd,", nADC))

            For nSect = 0 To 63
                sb.Append(mudtCalcTh(nADCh).nGain(1))
                sb.Append(",")
                nADCh = nADCh + 1
            Next
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString())
        Next

        nADCh = 0
        For nADC = 0 To 5
            sb.Clear()
            sb.Append(String.Format("UpperLimit{0}-DwnWd,", nADC))

            For nSect = 0 To 63
                sb.Append(mudtCalcTh(nADCh).nUpperLimit(0))
                sb.Append(",")
                nADCh = nADCh + 1
            Next
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString())
        Next

        nADCh = 0
        For nADC = 0 To 5
            sb.Clear()
            sb.Append(String.Format("UpperLimit{0}-UpWd,", nADC))

            For nSect = 0 To 63
                sb.Append(mudtCalcTh(nADCh).nUpperLimit(1))
                sb.Append(",")
                nADCh = nADCh + 1
            Next
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString())
        Next

        nADCh = 0
        For nADC = 0 To 5
            sb.Clear()
            sb.Append(String.Format("LowerLimit{0}-DwnWd,", nADC))

            For nSect = 0 To 63
                sb.Append(mudtCalcTh(nADCh).nLowerLimit(0))
                sb.Append(",")
                nADCh = nADCh + 1
            Next
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString())
        Next
        nADCh = 0
        For nADC = 0 To 5
            sb.Clear()
            sb.Append(String.Format("LowerLimit{0}-UpWd,", nADC))

            For nSect = 0 To 63
                sb.Append(mudtCalcTh(nADCh).nLowerLimit(1))
                sb.Append(",")
                nADCh = nADCh + 1
            Next
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString())
        Next
        Exit Function


ErrorHandle:
        WriteTo = False
        MyMsgBox(LogPathAtNew, Me.GetType.ToString() & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function

    ''' <summary>
    ''' The array clone copies each structure, but the structures still point at the source's gain
    ''' and limit arrays. The loop replaces those with copies so that edits to the clone leave the
    ''' original unchanged.
    ''' </summary>
    Public Overloads Function Clone() As clsCalcTh
        Dim Work As clsCalcTh

        Work = DirectCast(Me.MemberwiseClone(), clsCalcTh)
        Work.mudtCalcTh = DirectCast(mudtCalcTh.Clone(), clsCalcTh.typCalcThresh())
        For nADC As Integer = 0 To UBound(mudtCalcTh)
            With Work.mudtCalcTh(nADC)
                .nGain = DirectCast(mudtCalcTh(nADC).nGain.Clone(), Short())
                .nLowerLimit = DirectCast(mudtCalcTh(nADC).nLowerLimit.Clone(), Integer())
                .nUpperLimit = DirectCast(mudtCalcTh(nADC).nUpperLimit.Clone(), Integer())
            End With
        Next
        Return Work
    End Function

End Class
