' Holds the digital filter settings for a recipe as a grid of three filter stages for every AD
' channel. Each stage stores a filter kind, a length, period values, a window, an MCIC power and a
' point count. The constructor sizes the grid and OnNew fills it with Clear's defaults;
' MakeNewRecipe and ReadFrom also start from Clear. The indexed properties read and write the grid
' directly, and FilterLength and NoOfPower adjust values as they are stored. ReadFrom and WriteTo
' exchange one text line per channel and stage after the base class's data, and Clone returns a
' copy of the grid.
Imports Foundation.clsUtility

<Serializable()> _
Public Class clsDgtlFilter
    Inherits clsRecipeBase
    Implements ICloneable
    ''' <summary>
    ''' enum定義
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum enuFilter
        ''' <summary>
        ''' Median is -1 and NotUsed is 0, so the remaining kinds run from 1 (Average) to 8 (SPF);
        ''' WriteTo stores these numbers, not the names.
        ''' </summary>
        Median = -(1)
        NotUsed = 0
        Average
        Comb
        MCIC
        LPF
        HPF
        BPF
        BEF
        SPF
    End Enum

    Public Enum enuWindow    '' 0:Hamming，1:Hanning，2:Ｌanczos
        Hamming
        Hanning
        Lanczos
    End Enum


    ''' <summary>
    ''' 定数
    ''' </summary>
    ''' <remarks></remarks>
    Private Const cNewDefaultFilterLen As Integer = 11
    ''' <summary>
    ''' FilterLengthの最大値．
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const cMaxFilterLen As Integer = 1025
    ''' <summary>
    ''' Compared against Value Mod 2 in the FilterLength setter.
    ''' </summary>
    Private Const IsEven = 0

    ''' <summary>
    ''' 構造体
    ''' </summary>
    ''' <remarks></remarks>
    Private Structure typFilterParam
        Friend nFilterNo As Short
        Friend enmFilter As enuFilter
        Friend lFilterLen As Integer
        Friend lCutOffT As Integer
        Friend lLowerPassT As Integer
        Friend lUpperPassT As Integer
        Friend enmWindow As enuWindow
        Friend lNoOfMCIC As Integer
        Friend lNoOfPoint As Integer
    End Structure

    ''' <summary>
    ''' Est-Ashrafi の公式．MCIC（Multiple Cascaded Integrator-Comb Filter）の
    ''' 最適設計のための計算値．
    ''' </summary>
    ''' <remarks>eq. 14</remarks>
    Public Enum enuEA
        Ms = 1
        dFc
        dFa
    End Enum

    Public Enum enuMCIC
        Ms = 1
        Delta
        dFpb
        dFsb
        Td
        dCT
    End Enum

    Public Structure typiFilterParam
        Public enmFilter As enuFilter
        Public lFilterLen As Integer
        Public lCutOffT As Integer
        Public lLowerPassT As Integer
        Public lUpperPassT As Integer
        Public enmWindow As enuWindow
        Public lNoOfMCIC As Integer
        Public lNoOfPoint As Integer
    End Structure

    ''' <summary>
    ''' 変数
    ''' </summary>
    ''' <remarks></remarks>
    Private mudtFilterParam(,) As typFilterParam

    ''' <summary>
    ''' 下記 プロパティ 処理
    ''' </summary>
    ''' <value>フィルター種類の配列</value>
    ''' <returns>対象の配列値</returns>
    ''' <remarks></remarks>
    Default Property FilterType(ByVal nADCh As Integer, ByVal lIdx As Integer) As enuFilter
        Get
            ' The accessors in this class read and write the grid directly, with no mbValid check
            ' and no change to mbModified. nADCh runs from 0 to cnADChsMax - 1 and lIdx from 0 to
            ' 2.
            FilterType = mudtFilterParam(nADCh, lIdx).enmFilter
        End Get
        Set(ByVal Value As enuFilter)
            mudtFilterParam(nADCh, lIdx).enmFilter = Value
        End Set
    End Property

    ''' <summary>
    ''' ローパスフィルター仕様の設定
    ''' </summary>
    ''' <value>FilterLengthを変更．Sync. Pointを変更するため，Recipeを変更したメッセージを追加して上位へ渡す．</value>
    ''' <returns></returns>
    ''' <remarks>
    ''' Value(FilterLegth)が，鏡像とゼロ点をとる目的で偶数の場合は，奇数化する．
    ''' 理由：奇数長のフィルタリングでは，原点を中心に鏡像をとれば，正確に偶数のシグナルを作成できる．<br/>
    ''' 　　　　[1][2][3][2]　ならば先頭へ　[2][3][2][1][2][3][2]　と複写できる．</br>
    ''' 　　　　偶数長さのフィルター長では[1][2][3][3][2][1]，[2][1][1][2]で，
    ''' 　　　　複写により，[3][2][1][1][2][3][3][2][1][1]．[1]が二つあり，原点が曖昧である．
    ''' </remarks>
    Property FilterLength(ByVal nADCh As Integer, ByVal lIdx As Integer) As Integer
        Get
            FilterLength = mudtFilterParam(nADCh, lIdx).lFilterLen
        End Get
        Set(ByVal Value As Integer)
            ' Even lengths are raised by one, so 10 becomes 11 and 11 stays. For negative values
            ' Mod gives 0 or -1, so -4 becomes -3 and -3 stays; no upper limit is applied here.
            If Value Mod 2 = IsEven Then Value = Value + 1

            mudtFilterParam(nADCh, lIdx).lFilterLen = Value

        End Set
    End Property

    Property CutOffT(ByVal nADCh As Integer, ByVal lIdx As Integer) As Integer
        'MedianフィルタのＦn値を設定しているCutOffT or  Ashrafi Fc　parameter.( CutOffT + lowerpassT + upperpassT ) / 3
        Get
            CutOffT = mudtFilterParam(nADCh, lIdx).lCutOffT
        End Get
        Set(ByVal Value As Integer)

            mudtFilterParam(nADCh, lIdx).lCutOffT = Value

        End Set
    End Property

    Property LowerPassT(ByVal nADCh As Integer, ByVal lIdx As Integer) As Integer
        Get
            LowerPassT = mudtFilterParam(nADCh, lIdx).lLowerPassT
        End Get
        Set(ByVal Value As Integer)

            mudtFilterParam(nADCh, lIdx).lLowerPassT = Value

        End Set
    End Property

    Property UpperPassT(ByVal nADCh As Integer, ByVal lIdx As Integer) As Integer
        Get
            UpperPassT = mudtFilterParam(nADCh, lIdx).lUpperPassT
        End Get
        Set(ByVal Value As Integer)

            mudtFilterParam(nADCh, lIdx).lUpperPassT = Value

        End Set
    End Property

    Property Window(ByVal nADCh As Integer, ByVal lIdx As Integer) As enuWindow
        Get
            Window = mudtFilterParam(nADCh, lIdx).enmWindow
        End Get
        Set(ByVal Value As enuWindow)

            mudtFilterParam(nADCh, lIdx).enmWindow = Value

        End Set
    End Property

    Property NoOfPower(ByVal nADCh As Integer, ByVal lIdx As Integer) As Integer
        Get
            NoOfPower = mudtFilterParam(nADCh, lIdx).lNoOfMCIC
        End Get
        Set(ByVal Value As Integer)
            ' Any odd value is raised to the next even number and the result is then capped at 6:
            ' 3 gives 4, 5 gives 6, 7 gives 8 and then 6, and -1 gives 0.
            If Value Mod 2 Then Value = Value + 1
            If Value > 6 Then Value = 6

            mudtFilterParam(nADCh, lIdx).lNoOfMCIC = Value

        End Set
    End Property

    Property NoOfPoint(ByVal nADCh As Integer, ByVal lIdx As Integer) As Integer
        Get
            NoOfPoint = mudtFilterParam(nADCh, lIdx).lNoOfPoint
        End Get
        Set(ByVal Value As Integer)

            mudtFilterParam(nADCh, lIdx).lNoOfPoint = Value

        End Set
    End Property


    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        ' ADCh毎にフィルター3段
        ReDim mudtFilterParam(Environment.clsEnvVars.cnADChsMax - 1, 2)
        ' OnNew must follow the ReDim so that every stage gets Clear's defaults rather than
        ' all-zero fields.
        Call OnNew()
    End Sub

    ''' <summary>
    ''' Recipe初期値設定
    ''' </summary>
    ''' <remarks>クラス作成時，新規作成時に行うこと．</remarks>
    Protected Overrides Sub OnNew()
        On Error GoTo ErrorHandler

        Call Clear()

        Exit Sub

ErrorHandler:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title)
    End Sub

    ''' <summary>
    ''' 新規Recipe作成
    ''' </summary>
    ''' <param name="strWorkName"></param>
    ''' <param name="nCells"></param>
    ''' <param name="nRows"></param>
    ''' <param name="nSensors"></param>
    ''' <param name="nLines"></param>
    ''' <param name="nCrossLines"></param>
    ''' <param name="dPitch"></param>
    ''' <param name="dCrossPitch"></param>
    ''' <remarks></remarks>
    Public Overrides Sub MakeNewRecipe(ByRef strWorkName As String, _
                                       ByVal nCells As Short, _
                                       ByVal nRows As Short, _
                                       ByVal nSensors As Short, _
                                       ByVal nLines As Integer, _
                                       ByVal nCrossLines As Integer, _
                                       ByVal dPitch As Double, _
                                       ByVal dCrossPitch As Double)
        On Error GoTo ErrorHandler

        ' The stages are reset before the base class builds its own part of the new recipe.
        Call Clear()

        Call MyBase.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)

        Exit Sub

ErrorHandler:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".MakeNewRecipe[" & Err.Number & "]" & Err.Description, My.Application.Info.Title)
    End Sub

    ''' <summary>
    ''' マシンのバージョンに応じてデータを作成する．
    ''' </summary>
    ''' <param name="tfp">入力ストリーム</param>
    ''' <param name="nVersion">データのバージョン</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Overrides Function ReadFrom(ByRef tfp As System.IO.StringReader, _
                                        ByVal nVersion As Integer) As Boolean
        On Error GoTo ErrorHandler

        Dim lADCh As Integer
        Dim lIdx As Integer

        ' The base section is read first, which leaves the reader at this class's header line.
        ReadFrom = MyBase.ReadFrom(tfp, nVersion)

        ' Because the grid is cleared first, if a line fails to parse, the stages not yet reached
        ' hold defaults instead of the previous recipe's values.
        Call Clear()

        ' Skips the =Filter= header written by WriteTo.
        Call tfp.ReadLine()
        ' Reads one line per stage in channel-major order (channel 0 stages 0 to 2, then channel
        ' 1), so the line count follows the grid size, 3 × cnADChsMax. Item 0 is the
        ' Filter{ch}-{stage} label and is not checked.
        For lADCh = 0 To UBound(mudtFilterParam, 1)
            For lIdx = 0 To UBound(mudtFilterParam, 2)
                Dim strItem() As String = Split(tfp.ReadLine, ",")
                With mudtFilterParam(lADCh, lIdx)
                    ' Fields are stored as read, bypassing the FilterLength and NoOfPower
                    ' adjustments; the enum fields convert from the numeric text that WriteTo
                    ' writes.
                    .enmFilter = strItem(1)
                    .lFilterLen = strItem(2)
                    .lCutOffT = strItem(3)
                    .lLowerPassT = strItem(4)
                    .lUpperPassT = strItem(5)
                    .enmWindow = strItem(6)
                    .lNoOfMCIC = strItem(7)
                    .lNoOfPoint = strItem(8)
                End With
            Next
        Next

        Exit Function

' Any parse or index error stops reading, returns False and is reported.
ErrorHandler:
        ReadFrom = False
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description, My.Application.Info.Title)
    End Function

    ''' <summary>
    ''' Recipeファイルへの書き込み
    ''' </summary>
    ''' <param name="sw">出力ストリーム</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        On Error GoTo ErrorHandler

        Dim lADCh As Integer
        Dim lIdx As Integer

        ' The base data is written first, matching the order in which ReadFrom consumes it.
        WriteTo = MyBase.WriteTo(sw)

        sw.WriteLine("=Filter=")

        For lADCh = 0 To UBound(mudtFilterParam, 1)
            For lIdx = 0 To UBound(mudtFilterParam, 2)
                With mudtFilterParam(lADCh, lIdx)
                    ' Enums are written with CInt so the file holds numbers that ReadFrom converts
                    ' back; for example, channel 1 stage 2 with defaults gives
                    ' Filter1-2,0,11,100,1000,100,0,2,2.
                    sw.WriteLine(String.Format("Filter{0}-{1},{2},{3},{4},{5},{6},{7},{8},{9}", lADCh, lIdx, CInt(.enmFilter), .lFilterLen, .lCutOffT, .lLowerPassT, .lUpperPassT, CInt(.enmWindow), .lNoOfMCIC, .lNoOfPoint))
                End With
            Next
        Next

        Exit Function

ErrorHandler:
        WriteTo = False
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title)
    End Function

    Public Sub Clear()
        On Error GoTo ErrorHandler

        Dim lADCh As Integer
        Dim lIdx As Integer

        For lADCh = 0 To UBound(mudtFilterParam, 1)
            For lIdx = 0 To UBound(mudtFilterParam, 2)
                With mudtFilterParam(lADCh, lIdx)
                    ' Defaults are assigned to the fields directly, not through the properties; 11
                    ' is already odd and 2 already even, so they already meet the rules that
                    ' FilterLength and NoOfPower enforce.
                    .enmFilter = enuFilter.NotUsed
                    .lFilterLen = cNewDefaultFilterLen
                    .lCutOffT = 100
                    .lLowerPassT = 1000
                    .lUpperPassT = 100
                    .enmWindow = enuWindow.Hamming
                    .lNoOfMCIC = 2
                    .lNoOfPoint = 2
                End With
            Next
        Next

        Exit Sub

ErrorHandler:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".Clear[" & Err.Number & "]" & Err.Description, "Error", MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>
    ''' ICloneable entry point that delegates to the typed Clone.
    ''' </summary>
    Private Function _Clone() As Object Implements System.ICloneable.Clone
        _Clone = Clone()
    End Function

    Public Overloads Function Clone() As clsDgtlFilter
        Clone = Me.MemberwiseClone
        With Clone
            ' typFilterParam holds only value-type fields, so cloning the array copies every stage
            ' and the clone shares no filter settings with this instance; fields inherited from
            ' the base class stay as MemberwiseClone copied them.
            .mudtFilterParam = mudtFilterParam.Clone
        End With

    End Function

End Class
