' Stores per-AD-channel wavelet settings (used flag, level mode, level count) plus three global
' options (apply-to target, threshold type and threshold rescaling) as one section of a recipe,
' layered on clsRecipeBase. WriteTo emits a "=Wavelet=" block after the base data, and ReadFrom
' consumes the same block in the same order after first resetting everything through OnNew.
' Channel data is laid out as 6 lines of 64 values each, so file line k, field i maps to channel
' k*64+i. The properties gate every access on the base's mbValid and flag changes through
' mbModified.
Option Strict On
Imports System.Text
Imports Foundation

<Serializable()> _
Partial Public Class clsWavelet
    Inherits clsRecipeBase
    Implements ICloneable

    Public Enum enuLevelWay
        Auto
    End Enum

    Public Enum enuThType
        Hard
        Both
    End Enum

    Public Enum enuThRescaling
        mln
    End Enum

    <Serializable()> Private Structure typWavelet
        Dim bUsed As Boolean
        Dim enmLevelWay As enuLevelWay
        Dim nNoOfLevels As Short
    End Structure

    ''' <summary>
    ''' One record per AD channel, indexed by channel number; ReadFrom and WriteTo walk entries 0 to
    ''' 383, so the array must hold at least 384 entries.
    ''' </summary>
    Private mudtWavelet(Environment.clsEnvVars.cnADChsMax - 1) As typWavelet
    Private menmApplyTo As clsPtnMatching.enuApplyTo
    Private menmThType As enuThType
    Private menmThRescaling As enuThRescaling

#Region "constructors & destructor"
    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        Call OnNew()
    End Sub

    Protected Overrides Sub OnNew()
        On Error GoTo LocalError

        ' Resets every channel, so a partial or skipped read never leaves values from an earlier
        ' recipe.
        For i As Integer = 0 To UBound(mudtWavelet) Step 1
            With mudtWavelet(i)
                .bUsed = False
                .enmLevelWay = enuLevelWay.Auto
                .nNoOfLevels = 1
            End With
        Next i

        menmApplyTo = clsPtnMatching.enuApplyTo.DiffWave
        menmThType = enuThType.Hard
        menmThRescaling = enuThRescaling.mln
        Exit Sub

LocalError:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

#End Region
#Region "file i/o"
    Friend Overrides Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo LocalError
        Dim nLine, nCh As Integer

        ReadFrom = MyBase.ReadFrom(tfp, nVersion)
        ' Runs after the base read so that files older than version 1017, which carry no wavelet
        ' section, still end up with defaults.
        Call OnNew()

        If (nVersion < 1017) Then
            Exit Function
        End If

        ' Discards the "=Wavelet=" header line that WriteTo writes.
        Call tfp.ReadLine()

        ' nCh keeps counting across all six lines rather than restarting per line, giving channels
        ' 0 to 383 in order.
        nCh = 0
        For nLine = 0 To 5
            Dim vart() As String
            Dim i As Integer

            vart = Split(tfp.ReadLine, ",")

            'Used
            For i = 0 To 63
                mudtWavelet(nCh).bUsed = CBool(vart(i + 1))
                nCh = nCh + 1
            Next i
        Next nLine

        ' Each of the three blocks restarts at channel 0, so the block order must match WriteTo
        ' exactly.
        nCh = 0
        For nLine = 0 To 5
            Dim vart() As String
            Dim i As Integer
            'LevelWay
            vart = Split(tfp.ReadLine, ",")
            For i = 0 To 63
                mudtWavelet(nCh).enmLevelWay = CType(vart(i + 1), enuLevelWay)
                nCh = nCh + 1
            Next i
        Next nLine

        nCh = 0
        For nLine = 0 To 5
            Dim vart() As String
            Dim i As Integer

            'NoOfLevels
            vart = Split(tfp.ReadLine, ",")
            For i = 0 To 63
                ' The rows are labelled "NoOfTimes" on write, but only position matters here, so
                ' the label mismatch with the field name is harmless.
                mudtWavelet(nCh).nNoOfLevels = CShort(vart(i + 1))
                nCh = nCh + 1
            Next i
        Next nLine

        ' The last three lines are "name,value" pairs; only the value at index 1 is used, so the
        ' lines must arrive in the order ApplyTo, ThType, ThRescaling.
        Dim var() As String
        var = Split(tfp.ReadLine, ",")
        'ApplyTo
        menmApplyTo = CType(var(1), clsPtnMatching.enuApplyTo)
        var = Split(tfp.ReadLine, ",")
        menmThType = CType(var(1), enuThType)
        var = Split(tfp.ReadLine, ",")
        menmThRescaling = CType(var(1), enuThRescaling)
        Exit Function

LocalError:
        ' Any parse or read error (too few fields, a non-numeric value, end of stream) lands here,
        ' overriding the base result with False after the message box.
        ReadFrom = False
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        On Error GoTo LocalError
        Dim i, j As Integer
        Dim nCh As Integer
        Dim sb As New StringBuilder

        ' The base section is written first because ReadFrom reads it back first.
        WriteTo = MyBase.WriteTo(sw)

        sw.WriteLine("=Wavelet=")

        nCh = 0
        For i = 0 To 5
            sb.Clear()
            sb.Append(String.Format("Used{0},", i))
            For j = 0 To 63
                ' CInt of a Boolean yields -1 for True and 0 for False, which CBool in ReadFrom
                ' accepts.
                sb.Append(CInt(mudtWavelet(nCh).bUsed))
                sb.Append(",")
                nCh = nCh + 1
            Next j
            ' Drops the trailing comma left by the last of the 64 values.
            sb.Remove(sb.Length() - 1, 1)
            sw.WriteLine(sb.ToString())
        Next i

        nCh = 0
        For i = 0 To 5
            sb.Clear()
            sb.Append(String.Format("LevelWay{0},", i))
            For j = 0 To 63
                sb.Append(CInt(mudtWavelet(nCh).enmLevelWay))
                sb.Append(",")
                nCh = nCh + 1
            Next j
            sb.Remove(sb.Length() - 1, 1)
            sw.WriteLine(sb.ToString())
        Next i

        nCh = 0
        For i = 0 To 5
            sb.Clear()
            sb.Append(String.Format("NoOfTimes{0},", i))
            For j = 0 To 63
                sb.Append(mudtWavelet(nCh).nNoOfLevels)
                sb.Append(",")
                nCh = nCh + 1
            Next j
            sb.Remove(sb.Length() - 1, 1)
            sw.WriteLine(sb.ToString())
        Next i

        ' Enums are stored as their integer values, matching the CType conversions in ReadFrom.
        sw.WriteLine("ApplyTo,{0}", CInt(menmApplyTo))

        sw.WriteLine("ThType,{0}", CInt(menmThType))

        sw.WriteLine("ThRescaling,{0}", CInt(menmThRescaling))

        Exit Function

LocalError:
        WriteTo = False
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

#End Region
#Region "public properties"
    ''' <summary>
    ''' Default indexer, so an instance indexed by AD channel reads or writes the used flag
    ''' directly; the channel number is not range-checked.
    ''' </summary>
    Default Public Property Used(ByVal nADCh As Integer) As Boolean
        Get
            Used = False
            ' While the base reports the object as not valid, getters return fixed fallbacks and
            ' setters do nothing, leaving mbModified untouched.
            If (mbValid = False) Then Exit Property
            Used = mudtWavelet(nADCh).bUsed
        End Get
        Set(ByVal Value As Boolean)
            If (mbValid = False) Then Exit Property
            mudtWavelet(nADCh).bUsed = Value
            ' Marks the recipe as changed; every setter here does the same.
            mbModified = True
        End Set
    End Property

    Public Property LevelWay(ByVal nADCh As Integer) As enuLevelWay
        Get
            LevelWay = enuLevelWay.Auto
            If (mbValid = False) Then Exit Property
            Return mudtWavelet(nADCh).enmLevelWay
        End Get
        Set(ByVal value As enuLevelWay)
            If (mbValid = False) Then Exit Property
            mudtWavelet(nADCh).enmLevelWay = value
            mbModified = True
        End Set
    End Property

    Public Property NoOfLevels(ByVal nADCh As Integer) As Int16
        Get
            NoOfLevels = 1
            If (mbValid = False) Then Exit Property
            Return mudtWavelet(nADCh).nNoOfLevels
        End Get
        Set(ByVal Value As Int16)
            If (mbValid = False) Then Exit Property
            mudtWavelet(nADCh).nNoOfLevels = Value
            mbModified = True
        End Set
    End Property

    Public Property ApplyTo() As clsPtnMatching.enuApplyTo
        Get
            ApplyTo = clsPtnMatching.enuApplyTo.MvAvWave
            If (mbValid = False) Then Exit Property
            Return menmApplyTo
        End Get
        Set(ByVal Value As clsPtnMatching.enuApplyTo)
            If (mbValid = False) Then Exit Property
            menmApplyTo = Value
            mbModified = True
        End Set
    End Property

    Public Property ThType() As enuThType
        Get
            ThType = enuThType.Hard
            If (mbValid = False) Then Exit Property
            Return menmThType
        End Get
        Set(ByVal Value As enuThType)
            If (mbValid = False) Then Exit Property
            menmThType = Value
            mbModified = True
        End Set
    End Property

    Public Property ThRescaling() As enuThRescaling
        Get
            ThRescaling = enuThRescaling.mln
            If (mbValid = False) Then Exit Property
            Return menmThRescaling
        End Get
        Set(ByVal value As enuThRescaling)
            If (mbValid = False) Then Exit Property
            menmThRescaling = value
            mbModified = True
        End Set
    End Property

#End Region
#Region "public methods"
    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Me.Clone()
    End Function

    Public Overloads Function Clone() As clsWavelet
        Dim cln As clsWavelet
        ' MemberwiseClone would leave both objects sharing one channel array, so the array is
        ' cloned next; since typWavelet is a structure, the cloned elements are independent
        ' copies.
        cln = CType(Me.MemberwiseClone, clsWavelet)
        cln.mudtWavelet = CType(mudtWavelet.Clone, typWavelet())
        Return cln
    End Function
#End Region
End Class
