Option Strict On
Option Explicit On
Imports System.Text
Imports Foundation

<Serializable()> _
Partial Public Class clsAIT
    Inherits clsRecipeBase
    Implements ICloneable

#Region "構造体"
    ''' <summary>
    ''' Holds the four AIT settings as one value, so assigning or memberwise-copying the field
    ''' copies all of them together.
    ''' </summary>
    Private Structure typEntity
        Friend Sub Initialize()
            Me.bEnable = False
            Me.nLineIntvl = cnLineIntvl
            Me.nLineMargin = cnLineMargin
            Me.nRateMargin = cnRateMargin
        End Sub
        Friend bEnable As Boolean
        Friend nLineIntvl As Integer
        Friend nLineMargin As Integer
        Friend nRateMargin As Integer
    End Structure
    ''' <summary>
    ''' These defaults are shared by Clear and by the getters, which return them while mbValid is
    ''' False: interval 25, line margin 10 percent of the interval, rate margin 5 percent of the
    ''' rate.
    ''' </summary>
    Private Const cnLineIntvl As Integer = 25
    Private Const cnLineMargin As Integer = 10
    Private Const cnRateMargin As Integer = 5
    Private mudtEntity As typEntity
#End Region

    ''' <summary>
    ''' The base constructor runs first, then OnNew puts the settings to their defaults, so a new
    ''' instance starts disabled with 25, 10 and 5.
    ''' </summary>
    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        OnNew()
    End Sub

#Region "プロパティ"
    '使用しないモードでは、すべてのプロパティから不正な入力値は発生しない→常に正常値を返す
    Public Property Used() As Boolean
        Get
            ' Starts from False so an invalid recipe reports the feature as off; the setter on an
            ' invalid recipe drops the value and leaves mbModified untouched.
            Used = False
            If mbValid = False Then Exit Property
            Used = mudtEntity.bEnable
        End Get
        Set(ByVal Value As Boolean)
            If mbValid = False Then Exit Property
            mudtEntity.bEnable = Value
            mbModified = True
        End Set
    End Property
    Public Property LineIntvl() As Integer
        Get
            LineIntvl = cnLineIntvl
            If mbValid = False Then Exit Property
            LineIntvl = mudtEntity.nLineIntvl
        End Get
        Set(ByVal Value As Integer)
            If mbValid = False Then Exit Property
            ' The value is stored as given; each set on a valid recipe marks it modified, even
            ' when the value is unchanged.
            mudtEntity.nLineIntvl = Value
            mbModified = True
        End Set
    End Property
    Public Property LineMargin() As Integer
        Get
            LineMargin = cnLineMargin
            If mbValid = False Then Exit Property
            LineMargin = mudtEntity.nLineMargin
        End Get
        Set(ByVal Value As Integer)
            If mbValid = False Then Exit Property
            mudtEntity.nLineMargin = Value
            mbModified = True
        End Set
    End Property
    Public ReadOnly Property LineMarginLine() As Integer
        Get
            ' Margin as a line count: interval times margin percent, rounded away from zero.
            ' Interval 25 with margin 10 gives 2.5, which becomes 3. Reads the fields directly, so
            ' mbValid does not apply.
            LineMarginLine = CInt(Math.Round(CSng(mudtEntity.nLineIntvl) * CSng(mudtEntity.nLineMargin) / 100.0, MidpointRounding.AwayFromZero))
        End Get
    End Property
    Public Property RateMargin() As Integer
        Get
            RateMargin = cnRateMargin
            If mbValid = False Then Exit Property
            RateMargin = mudtEntity.nRateMargin
        End Get
        Set(ByVal Value As Integer)
            If mbValid = False Then Exit Property
            mudtEntity.nRateMargin = Value
            mbModified = True
        End Set
    End Property
    ''' <summary>
    ''' This is the class's default member, so obj(fRate) calls it; like LineMarginLine it reads the
    ''' field directly and ignores mbValid. A zero rate gives zero allowed deviation.
    ''' </summary>
    Default Public ReadOnly Property RateMarginVlt(ByVal fRate As Single) As Single
        Get
            ' Allowed deviation is the stated percent of the rate's magnitude: fRate -2.0 with
            ' margin 5 gives 0.1.
            Return CSng(Math.Abs(fRate) * mudtEntity.nRateMargin / 100.0)
        End Get
    End Property
#End Region

#Region "メソッド"
    ''' <summary>
    ''' Any runtime error jumps to ErrHandler, which reports it in a message box with the log path
    ''' instead of raising it to the caller.
    ''' </summary>
    Protected Overrides Sub OnNew()
        On Error GoTo ErrHandler
        Clear()

        ' Leaves before the handler label so a successful reset shows no message.
        Exit Sub
ErrHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub
    '-ポイントメモリを増やした時の新規情報設定(OnNew()と同じでよい)
    Private Sub Clear()
        ' Restores the same defaults as the constants; called by OnNew, MakeNewRecipe and ReadFrom
        ' for files older than version 1025.
        mudtEntity.bEnable = False
        mudtEntity.nLineIntvl = cnLineIntvl
        mudtEntity.nLineMargin = cnLineMargin
        mudtEntity.nRateMargin = cnRateMargin
    End Sub
    Public Overloads Overrides Sub MakeNewRecipe(ByRef strWorkName As String, ByVal nCells As Short, ByVal nRows As Short, ByVal nSensors As Short, ByVal nLines As Integer, ByVal nCrossLines As Integer, ByVal dPitch As Double, ByVal dCrossPitch As Double)
        On Error GoTo ErrHandler
        ' Settings are reset before the base builds the new recipe, so a new recipe does not
        ' inherit the previous AIT values.
        Clear()
        MyBase.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)

        Exit Sub
ErrHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".MakeNewRecipe[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub
    Friend Overrides Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo ErrHandler
        Dim strBuffs() As String
        ' The section is read even when the base part returned False; the result then stays False.
        ReadFrom = MyBase.ReadFrom(tfp, nVersion)

        ' Files older than version 1025 have no AIT line, so defaults are used instead of reading.
        If 1025 <= nVersion Then
            'AIT定義データ
            tfp.ReadLine()
            ' With fewer than four fields the index fails and the handler returns False; fields
            ' parsed before the failure keep their new values, the rest keep the old ones.
            strBuffs = Split(tfp.ReadLine, ",")
            ' The flag is written through CInt, giving -1 or 0, so it is parsed as an integer
            ' before CBool.
            mudtEntity.bEnable = CBool(CInt(strBuffs(0)))
            mudtEntity.nLineIntvl = CInt(strBuffs(1))
            mudtEntity.nLineMargin = CInt(strBuffs(2))
            mudtEntity.nRateMargin = CInt(strBuffs(3))
        Else
            'AITユースケース
            Clear()
        End If
        Exit Function
ErrHandler:
        ' Any parse error, such as a non-numeric field, lands here and the method reports failure.
        ReadFrom = False
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function
    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        On Error GoTo ErrHandler
        Dim sb As New StringBuilder

        ' The base section comes first and the AIT section after it, matching the order in which
        ' ReadFrom consumes them.
        WriteTo = MyBase.WriteTo(sw)

        'AITメモリメモ
        sw.WriteLine("""=Merge4AIT=""")
        sb.Clear()
        ' Field order must match ReadFrom: enable, interval, line margin, rate margin.
        sb.Append(String.Format("{0},{1},{2},{3}", CInt(mudtEntity.bEnable), mudtEntity.nLineIntvl, mudtEntity.nLineMargin, mudtEntity.nRateMargin))
        ' With defaults the line reads 0,25,10,5; with the feature enabled it reads -1,25,10,5.
        sw.WriteLine(sb.ToString)
        Exit Function
ErrHandler:
        WriteTo = False
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function
    ''' <summary>
    ''' Routes the interface call to the typed Clone so both return the same kind of copy.
    ''' </summary>
    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function
    ''' <summary>
    ''' Fields inherited from the base are copied the same shallow way, so any reference-type
    ''' members there are shared with the original.
    ''' </summary>
    Public Function Clone() As clsAIT
        Dim cln As clsAIT
        ' The shallow copy carries all of mudtEntity's settings.
        cln = DirectCast(Me.MemberwiseClone, clsAIT)
        Return cln

    End Function
#End Region

End Class
