' Stores per-A/D-channel settings for a recipe on top of clsRecipeBase: a used flag, a deviation
' span, an auto/manual parameter way and a magnification. Every accessor checks mbValid; when it
' is False, getters return the same defaults Clear assigns and setters do nothing, while accepted
' sets raise mbModified. Clear resets all channels on construction, before the base builds a new
' recipe, and after the base reads its part of a file. ReadFrom and WriteTo exchange the values as
' labelled comma-separated blocks after the base section, and Clone gives each copy its own
' channel array.
Imports Foundation
Imports System.Text

<Serializable()> _
Public Class clsMvDev
    Inherits clsRecipeBase
    Implements ICloneable

    Public Enum enuParamWay
        Auto
        Manual
    End Enum

    Private Structure typMvDev
        Dim bUsed As Boolean
        Dim fDevSpan As Single
        Dim enmParamWay As enuParamWay
        Dim fMagnif As Single
    End Structure

    ''' <summary>
    ''' Indexed by channel number; an index outside 0 to cnADChsMax-1 throws from the accessors.
    ''' ReadFrom and WriteTo touch indices 0 to 383, so the array must hold at least 384 entries.
    ''' </summary>
    Private mudtMvDev(Environment.clsEnvVars.cnADChsMax - 1) As typMvDev

    ''' <summary>
    ''' Default property, so obj(ch) reads or writes the used flag directly.
    ''' </summary>
    Default Public Property Used(ByVal nADCh As Int32) As Boolean
        Get
            Used = False
            If mbValid = False Then Exit Property
            Used = mudtMvDev(nADCh).bUsed
        End Get
        Set(ByVal Value As Boolean)
            If mbValid = False Then Exit Property
            mudtMvDev(nADCh).bUsed = Value
            mbModified = True
        End Set
    End Property

    Public ReadOnly Property NoOfDev(ByVal nADCh As Int32, ByVal nSP As Int32) As Int32
        Get
            NoOfDev = 1
            If mbValid = False Then Exit Property
            ' Span divided by nSP, with halves rounded up in magnitude; for example, span 5 and
            ' nSP 2 give 2.5, which becomes 3.
            NoOfDev = CInt(Math.Round(mudtMvDev(nADCh).fDevSpan / nSP, MidpointRounding.AwayFromZero))
        End Get
    End Property

    Public Property DevSpan(ByVal nADCh As Int32) As Single
        Get
            ' The fallback defaults 1.0 here, Auto and 2 below match the values Clear assigns.
            DevSpan = 1.0
            If mbValid = False Then Exit Property
            DevSpan = mudtMvDev(nADCh).fDevSpan
        End Get
        Set(ByVal Value As Single)
            If mbValid = False Then Exit Property
            mudtMvDev(nADCh).fDevSpan = Value
            mbModified = True
        End Set
    End Property

    Public Property ParamWay(ByVal nADCh As Int32) As enuParamWay
        Get
            ParamWay = enuParamWay.Auto
            If mbValid = False Then Exit Property
            ParamWay = mudtMvDev(nADCh).enmParamWay
        End Get
        Set(ByVal Value As enuParamWay)
            If mbValid = False Then Exit Property
            mudtMvDev(nADCh).enmParamWay = Value
            mbModified = True
        End Set
    End Property

    Public Property Magnif(ByVal nADCh As Int32) As Single
        Get
            Magnif = 2
            If mbValid = False Then Exit Property
            Magnif = mudtMvDev(nADCh).fMagnif
        End Get
        Set(ByVal Value As Single)
            If mbValid = False Then Exit Property
            mudtMvDev(nADCh).fMagnif = Value
            mbModified = True
        End Set
    End Property

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        OnNew()
    End Sub

    Protected Overrides Sub OnNew()
        On Error GoTo ErrHndl
        Clear()
        Exit Sub
ErrHndl:
        ' Errors are reported through a message box that uses the log path and are not rethrown.
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    Private Sub Clear()
        Dim i As Int32
        For i = 0 To UBound(mudtMvDev)
            With mudtMvDev(i)
                .bUsed = False
                .fDevSpan = 1
                .enmParamWay = enuParamWay.Auto
                .fMagnif = 2
            End With
        Next
    End Sub

    Public Overrides Sub MakeNewRecipe(ByRef strWorkName As String, _
         ByVal nCells As Int16, ByVal nRows As Int16, ByVal nSensors As Int16, _
         ByVal nLines As Int32, ByVal nCrossLines As Int32, _
         ByVal dPitch As Double, ByVal dCrossPitch As Double)
        On Error GoTo ErrHndl
        ' Clearing first means a new recipe never inherits channel settings from the previous one.
        Clear()
        MyBase.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        Exit Sub
ErrHndl:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".MakeNewRecipe[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    Friend Overrides Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Int32) As Boolean
        On Error GoTo ErrHndl
        Dim strV() As String
        Dim i, j, k As Int32
        ReadFrom = True
        ' The base section precedes this class's section in the stream, so it must be consumed
        ' first; its result replaces the True set just above.
        ReadFrom = MyBase.ReadFrom(tfp, nVersion)
        ' Clearing after the base read means files older than version 1006 load with all channels
        ' at their defaults.
        Clear()
        If nVersion < 1006 Then Exit Function
        tfp.ReadLine()  '=MvDev=
        '--- Used ---
        k = 0
        For i = 0 To 5
            strV = Split(tfp.ReadLine(), ",")
            For j = 0 To 63
                ' Field 0 holds the row label such as Used0, so values start at index 1. WriteTo
                ' stores True as -1, and the string-to-Boolean conversion treats any nonzero
                ' number as True.
                mudtMvDev(k).bUsed = strV(j + 1)
                k += 1
            Next
        Next
        '--- Deviation Span ---
        k = 0
        For i = 0 To 5
            strV = Split(tfp.ReadLine(), ",")
            For j = 0 To 63
                ' Each block is six lines of 64 values, filled in channel order through the
                ' running index k.
                mudtMvDev(k).fDevSpan = strV(j + 1)
                k += 1
            Next
        Next
        ' Versions from 1006 up to 1022 carry only the Used and span blocks.
        If 1023 <= nVersion Then
            '--- Parameter Acquisition Method ---
            k = 0
            For i = 0 To 5
                strV = Split(tfp.ReadLine(), ",")
                For j = 0 To 63
                    ' The stored integer is converted back to the enum; 0 and 1 correspond to Auto
                    ' and Manual.
                    mudtMvDev(k).enmParamWay = CInt(strV(j + 1))
                    k += 1
                Next
            Next
            '--- Magnification ---
            k = 0
            For i = 0 To 5
                strV = Split(tfp.ReadLine(), ",")
                For j = 0 To 63
                    mudtMvDev(k).fMagnif = strV(j + 1)
                    k += 1
                Next
            Next
        End If

        Exit Function
ErrHndl:
        ' Channels read before the failure keep their new values, and the rest stay cleared.
        ReadFrom = False
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        On Error GoTo ErrHndl
        Dim i, j, k As Int32
        Dim sb As New StringBuilder()
        ' The base result becomes the return value, but this class's blocks are written even if
        ' the base reports False.
        WriteTo = MyBase.WriteTo(sw)
        ' All four blocks are always written, but ReadFrom reads the last two only when nVersion
        ' is at least 1023.
        sw.WriteLine("=MvDev=")
        '--- Used ---
        k = 0
        For i = 0 To 5
            sb.Clear()
            sb.Append(String.Format("Used{0},", i))
            For j = 0 To 63
                ' CInt(True) is -1, so the used flags are written as -1 or 0.
                sb.Append(CInt(mudtMvDev(k).bUsed))
                sb.Append(",")
                k += 1
            Next
            ' Drops the trailing comma so each line has exactly a label plus 64 fields.
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString)
        Next
        '--- Deviation Span ---
        k = 0
        For i = 0 To 5
            sb.Clear()
            sb.Append(String.Format("MvDev{0},", i))
            For j = 0 To 63
                sb.Append(mudtMvDev(k).fDevSpan)
                sb.Append(",")
                k += 1
            Next
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString)
        Next
        '--- Parameter Acquisition Method ---
        k = 0
        For i = 0 To 5
            sb.Clear()
            sb.Append(String.Format("ParamWay{0},", i))
            For j = 0 To 63
                sb.Append(CInt(mudtMvDev(k).enmParamWay))
                sb.Append(",")
                k += 1
            Next
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString)
        Next
        '--- Magnification ---
        k = 0
        For i = 0 To 5
            sb.Clear()
            sb.Append(String.Format("Magnif{0},", i))
            For j = 0 To 63
                sb.Append(mudtMvDev(k).fMagnif)
                sb.Append(",")
                k += 1
            Next
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString)
        Next

        Exit Function
ErrHndl:
        WriteTo = False
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    ''' <summary>
    ''' Routes the untyped interface call to the typed Clone.
    ''' </summary>
    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function

    Public Function Clone() As clsMvDev
        Dim mvd As clsMvDev = CType(Me.MemberwiseClone, clsMvDev)
        ' MemberwiseClone leaves both objects sharing one array; cloning it copies the structures,
        ' so later edits to either object stay separate.
        mvd.mudtMvDev = CType(mudtMvDev.Clone, typMvDev())
        Return mvd
    End Function

End Class
