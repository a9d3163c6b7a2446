' Holds per-AD-channel recipe settings (use flag, power count, gain, noise-level control flag and
' noise level) in one array of structures, and appends them to the recipe text that the base class
' reads and writes. Indexed properties read and change single entries. While mbValid is False they
' return the Clear defaults and ignore writes, and each accepted write sets mbModified. WriteTo
' emits a header line followed by five blocks of six lines of 64 values each, and ReadFrom
' consumes the same layout in the same order after the base data.
Imports Foundation

<Serializable()> Partial Public Class clsPower
    Inherits clsRecipeBase
    Implements ICloneable

#Region "Member"

    ''' <summary>
    ''' チャンネル毎の状態
    ''' </summary>
    Private Structure typPower
        Dim bUsed As Boolean
        Dim nPower As Integer
        Dim dGain As Double
        Dim bNoiseLevelCtrl As Boolean
        Dim fNoiseLevel As Single
    End Structure

    ''' <summary>
    ''' One entry per AD channel, indexed by the nADCh argument of the properties. The accessors do
    ''' no range check, so an index outside 0 to cnADChsMax - 1 raises an out-of-range error.
    ''' </summary>
    Private mudtPower(Environment.clsEnvVars.cnADChsMax - 1) As typPower

    ''' <summary>
    ''' 使用状態（スロットＮｏ.）の取得および設定を行う
    ''' </summary>
    Default Public Property Used(ByVal nADCh As Integer) As Boolean
        Get
            ' The values returned while mbValid is False match those that Clear writes: False, 1,
            ' 100.0, False and 0.1.
            Used = False
            If mbValid = False Then Exit Property
            Used = mudtPower(nADCh).bUsed
        End Get
        Set(ByVal Value As Boolean)
            ' Writes are dropped silently while mbValid is False, and mbModified is raised only
            ' when the value is actually stored.
            If mbValid = False Then Exit Property
            mudtPower(nADCh).bUsed = Value
            mbModified = True
        End Set
    End Property

    ''' <summary>
    ''' 照射数の取得および設定を行う
    ''' </summary>
    Public Property Power(ByVal nADCh As Integer) As Integer
        Get
            Power = 1
            If mbValid = False Then Exit Property
            Power = mudtPower(nADCh).nPower
        End Get
        Set(ByVal Value As Integer)
            If mbValid = False Then Exit Property
            mudtPower(nADCh).nPower = Value
            mbModified = True
        End Set
    End Property

    ''' <summary>
    ''' ゲインの取得および設定を行う
    ''' </summary>
    Public Property Gain(ByVal nADCh As Integer) As Double
        Get
            Gain = 100.0#
            If mbValid = False Then Exit Property
            Gain = mudtPower(nADCh).dGain
        End Get
        Set(ByVal Value As Double)
            If mbValid = False Then Exit Property
            mudtPower(nADCh).dGain = Value
            mbModified = True
        End Set
    End Property

    ''' <summary>
    ''' 増幅器のノイズレベル制御の取得および設定を行う
    ''' </summary>
    Public Property NoiseLevelCtrl(ByVal nADCh As Integer) As Boolean
        Get
            NoiseLevelCtrl = False
            If mbValid = False Then Exit Property
            NoiseLevelCtrl = mudtPower(nADCh).bNoiseLevelCtrl
        End Get
        Set(ByVal Value As Boolean)
            If mbValid = False Then Exit Property
            mudtPower(nADCh).bNoiseLevelCtrl = Value
            mbModified = True
        End Set
    End Property

    ''' <summary>
    ''' 増幅器のノイズレベルの下限[mV]の取得および設定を行う
    ''' </summary>
    Public Property NoiseLevel(ByVal nADCh As Integer) As Single
        Get
            NoiseLevel = 0.1
            If mbValid = False Then Exit Property
            NoiseLevel = mudtPower(nADCh).fNoiseLevel
        End Get
        Set(ByVal Value As Single)
            If mbValid = False Then Exit Property
            mudtPower(nADCh).fNoiseLevel = Value
            mbModified = True
        End Set
    End Property

#End Region

#Region "Method"

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        ' Resets every channel to the Clear defaults once the base constructor has finished.
        Call OnNew()
    End Sub

    '/************************************************************************/
    '/*新規作成モジュール                                                    */
    '/************************************************************************/
    Protected Overrides Sub OnNew()
        On Error GoTo error_proc
        Call Clear()
        Exit Sub
' Errors are reported through clsUtility.MyMsgBox with the type name, method name and error
' number, not rethrown, so the caller continues without an exception.
error_proc:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".OnNew[" & CStr(Err.Number) & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    '/************************************************************************/
    '/*レシピ名称の設定 該当メソッドがoverrideされた場合に実行                     */
    '/************************************************************************/
    Public Overrides Sub MakeNewRecipe(ByRef strWorkName As String, ByVal nCells As Short, ByVal nRows As Short, ByVal nSensors As Short, _
           ByVal nLines As Integer, ByVal nCrossLines As Integer, ByVal dPitch As Double, ByVal dCrossPitch As Double)
        On Error GoTo error_proc
        ' Channel settings are reset before the base builds the new recipe, so a recipe made from
        ' scratch starts with every channel at the defaults.
        Call Clear()
        MyBase.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        Exit Sub
error_proc:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".MakeNewRecipe[" & CStr(Err.Number) & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>
    ''' データの読込
    ''' </summary>
    ''' <param name="tfp">StringReader</param>
    ''' <param name="nVersion">データのバージョン</param>
    ''' <returns>True=OK, False=NG</returns>
    Friend Overrides Function ReadFrom(ByRef tfp As IO.StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo error_proc
        Dim c As Integer, i As Integer, k As Integer
        ' The base read result becomes the return value, and the blocks below only change it to
        ' False on error. This section must follow the base data in the stream, in the same order
        ' WriteTo uses.
        ReadFrom = MyBase.ReadFrom(tfp, nVersion)

        'Ver1.0.0.1 âSì°Åzëùâ¡
        Dim strItem() As String
        ' Skips the header line that WriteTo writes; its content is not checked.
        tfp.ReadLine()  '=PowerMethod=

        'Used
        k = 0
        For c = 0 To 5
            ' Field 0 is the row label (such as Used0), which is why values are taken from i + 1.
            ' A line with fewer than 65 fields raises an index error.
            strItem = Split(tfp.ReadLine, ",")
            For i = 0 To 63
                ' CBool accepts the -1 and 0 that WriteTo stores for True and False.
                mudtPower(k).bUsed = CBool(strItem(i + 1))
                k = k + 1
            Next
        Next

        'Power
        k = 0
        ' The remaining blocks use the same six-line, 64-value layout and restart k at 0, so each
        ' block covers the same channels.
        For c = 0 To 5
            strItem = Split(tfp.ReadLine, ",")
            For i = 0 To 63
                mudtPower(k).nPower = CInt(strItem(i + 1))
                k = k + 1
            Next
        Next

        'Gain
        k = 0
        For c = 0 To 5
            strItem = Split(tfp.ReadLine, ",")
            For i = 0 To 63
                mudtPower(k).dGain = CDbl(strItem(i + 1))
                k = k + 1
            Next
        Next

        'NoiseLevelCtrl
        k = 0
        For c = 0 To 5
            strItem = Split(tfp.ReadLine, ",")
            For i = 0 To 63
                mudtPower(k).bNoiseLevelCtrl = CBool(strItem(i + 1))
                k = k + 1
            Next
        Next

        'NoiseLevel
        k = 0
        For c = 0 To 5
            strItem = Split(tfp.ReadLine, ",")
            For i = 0 To 63
                mudtPower(k).fNoiseLevel = CSng(strItem(i + 1))
                k = k + 1
            Next
        Next
        Exit Function
error_proc:
        ' Values already parsed stay in mudtPower, so a failed read can leave some channels
        ' overwritten and others not.
        ReadFrom = False
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ReadFrom[" & CStr(Err.Number) & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    ''' <summary>
    ''' データの書込
    ''' </summary>
    ''' <param name="sw">StreamWriter</param>
    ''' <returns>True=OK, False=NG</returns>
    Friend Overrides Function WriteTo(ByRef sw As IO.StreamWriter) As Boolean
        On Error GoTo error_proc

        Dim c As Integer, i As Integer, k As Integer
        Dim sb As New Text.StringBuilder()
        ' Base data is written first so that ReadFrom can consume it before this section.
        WriteTo = MyBase.WriteTo(sw)

        'Ver1.0.0.1 âSì°Åzëùâ¡
        sw.WriteLine("=PowerMethod=")

        'Used
        k = 0
        For c = 0 To 5
            sb.Clear()
            ' Each line starts with a label made of the block name and line index, such as Used3,
            ' which ReadFrom skips by position.
            sb.Append(String.Format("Used{0},", c))
            For i = 0 To 63
                ' CInt turns True into -1 and False into 0, so boolean blocks are stored as
                ' numbers.
                sb.Append(CInt(mudtPower(k).bUsed))
                sb.Append(",")
                k = k + 1
            Next
            ' Drops the trailing comma left after the 64th value, giving 65 fields per line.
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString())
        Next

        'Power
        k = 0
        For c = 0 To 5
            sb.Clear()
            sb.Append(String.Format("Power{0},", c))
            For i = 0 To 63
                sb.Append(mudtPower(k).nPower)
                sb.Append(",")
                k = k + 1
            Next
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString())
        Next

        'Gain
        k = 0
        For c = 0 To 5
            sb.Clear()
            sb.Append(String.Format("Gain{0},", c))
            For i = 0 To 63
                sb.Append(mudtPower(k).dGain)
                sb.Append(",")
                k = k + 1
            Next
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString())
        Next

        'NoiseLevelCtrl
        k = 0
        For c = 0 To 5
            sb.Clear()
            ' The label here is NoiseCtrl rather than the property name. ReadFrom only relies on
            ' the line's position, not its label.
            sb.Append(String.Format("NoiseCtrl{0},", c))
            For i = 0 To 63
                sb.Append(CInt(mudtPower(k).bNoiseLevelCtrl))
                sb.Append(",")
                k = k + 1
            Next
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString())
        Next

        'NoiseLevel
        k = 0
        For c = 0 To 5
            sb.Clear()
            sb.Append(String.Format("NoiseLevel{0},", c))
            For i = 0 To 63
                sb.Append(mudtPower(k).fNoiseLevel)
                sb.Append(",")
                k = k + 1
            Next
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString())
        Next
        Exit Function
error_proc:
        WriteTo = False
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".WriteTo[" & CStr(Err.Number) & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    ''' <summary>
    ''' 初期状態に戻す
    ''' </summary>
    Public Sub Clear()
        On Error GoTo error_proc
        ' UBound covers the whole array, whereas ReadFrom and WriteTo handle a fixed 384 entries.
        For i As Integer = 0 To UBound(mudtPower)
            With mudtPower(i)
                .bUsed = False
                .nPower = 1
                .dGain = 100.0#
                .bNoiseLevelCtrl = False
                .fNoiseLevel = 0.1
            End With
        Next
        Exit Sub
error_proc:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".Clear[" & CStr(Err.Number) & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

#End Region

#Region "ICloneable"

    ''' <summary>
    ''' オブジェクトの複製
    ''' </summary>
    ''' <returns>複製されたオブジェクト</returns>
    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        ' Routes the interface call to the typed Clone, so both give the same copy of the channel
        ' array.
        Return Clone()
    End Function

    ''' <summary>
    ''' オブジェクトの複製
    ''' </summary>
    ''' <returns>複製されたオブジェクト</returns>
    Public Shadows Function Clone() As clsPower
        ' MemberwiseClone copies only the array reference, so the next line replaces it with a
        ' copy. Because typPower holds only value-type fields, Array.Clone gives the copy its own
        ' channel data. Shadows hides the base Clone, so a call through a clsRecipeBase reference
        ' reaches the base version instead.
        Clone = DirectCast(Me.MemberwiseClone(), clsPower)
        Clone.mudtPower = DirectCast(mudtPower.Clone(), typPower()) '配列のコピー
    End Function

#End Region

End Class
