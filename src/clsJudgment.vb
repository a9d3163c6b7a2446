' Holds the judgment part of an inspection recipe: a merge-line count, a judgment mode, a
' 384-entry table of per-AD-channel use flags and width limits, and 32 stage objects that are each
' built, reset, loaded, saved and cloned in turn. OnNew builds the defaults and every stage.
' MakeNewRecipe clears the table, enables the first nSensors channels and passes the same
' arguments to each stage, then to the base class. ReadFrom and WriteTo share one text layout: the
' base block, this class's header, MergeLines, JdgMode and six channel lines, then the stage
' blocks in a fixed order that both methods must keep identical. Initialize, Work and FirstLine
' keep the pattern-info stage and the first-line stage pointing at the same clsWork.
Option Strict On

Imports Foundation

''' <summary>
''' The channel table and the stage objects are the state that Clone copies and WriteTo saves;
''' mbValid and mbModified, used by the properties, are not declared in this class.
''' </summary>
<Serializable()> _
Public Class clsJudgment
    Inherits clsRecipeBase
    Implements ICloneable

    '=========================================================================
    ' 定数定義
    '=========================================================================

    ' 欠点なし条件を規定する輪郭線数
    Private Const NO_DEFECT_ENOUGH_LINES As Short = 1

    ' 厳密な画素数（Short型で扱える範囲）
    Private Const LIMITED_NUM_OF_WIDTH As Short = 100


    '=========================================================================
    ' 列挙体定義
    '=========================================================================

    '2020.11.27 START -------------------------------------------------------------------------
    '判定モード定義
    Public Enum enuJdgMode
        ''' <summary>
        ''' ReadFrom turns the stored number straight back into this type with CType, so the values
        ''' 0 and 1 must keep their meaning or existing recipe files would load a different mode.
        ''' </summary>
        ORNG = 0            '従来判定モード
        ''' <summary>
        ''' The JdgMode getter reports this value when the object is not valid, while OnNew and
        ''' MakeNewRecipe store ORNG as the default.
        ''' </summary>
        LATEST = 1          '全面見直し後
    End Enum
    '2020.11.27 END ---------------------------------------------------------------------------

    '=========================================================================
    ' 構造体定義
    '=========================================================================

    ' Named const
    Private Const NUM_OF_ADCH As Short = 384
    ''' <summary>
    ''' The channel table is written as this many text lines, so 384 \ 6 gives 64 channels per line;
    ''' NUM_OF_ADCH must stay a multiple of it or the channels past the last full line would be
    ''' neither written nor read.
    ''' </summary>
    Private Const NUM_OF_STRUCT As Short = 6
    ''' <summary>
    ''' Sizes the success array in ReadFrom and WriteTo and must equal the number of stage calls
    ''' there, currently 32: one call more indexes past the array and lands in the error handler,
    ''' one fewer leaves a False entry so the method returns False.
    ''' </summary>
    Private Const NUM_OF_CLASSES As Short = 32

    ' Common structure dealt by this class;
    <Serializable()> Public Structure typDB
        ''' <summary>
        ''' Written as CInt(bUsed), which is -1 for True and 0 for False, and read back with CBool,
        ''' so -1 loads as True again.
        ''' </summary>
        Dim bUsed As Boolean                    ' このセンサは使用するのがTRUE/FALSEか
        ''' <summary>
        ''' Defaults to LIMITED_NUM_OF_WIDTH (100) in OnNewSub and MakeNewRecipe; ReadFrom loads it
        ''' with CShort, so a stored value outside the Short range sends the read to its error
        ''' handler.
        ''' </summary>
        Dim nWidthLimitation As Short           ' 欠点の幅制限（判定幅未満は欠点とせず）
    End Structure

    '=========================================================================
    ' 変数定義
    '=========================================================================

    Private mnMergeLines As Short
    '２０１３．０９．１２　１－２ＣＯＭ　ＡＩ貼り対応
    Private menmJdgMode As enuJdgMode                                  '判定モード

    ' public var
    Public mudtJdgDB(NUM_OF_ADCH - 1) As typDB

    ' public set of classes
    ' プログラム内でアクセスする必要がある判定クラスを追加するときは
    ' ここに追加してください。
    ' DataManagerからは自動的に読み書きされます。

    ''' 以下の順序で検査システムが行われる。
    ''' この順序で以下に定義する

    Private mobjMedian As clsMedian
    Private mobjHEF As clsHEF
    Private mobjMvAvg As clsMvAvg
    Private mobjFilter As clsDgtlFilter
    Private mobjNormalize As clsNormalize 'clsMinMaxと整合を取って直近へ配置
    Private mobjMinMax As clsMinMax
    Private mobjDfrnc As clsDfrnc
    Private mobjPower As clsPower
    Private mobjMvDev As clsMvDev
    ''' <summary>
    ''' Shares the clsWork held by mobjptnInfo; FirstLine, Work and Initialize each set both so they
    ''' stay in step.
    ''' </summary>
    Private mobj1stLine As cls1stLine
    Private mobjAdjst1st As clsAdjst1st
    Private mobjSmartPtn As clsSmartPtn
    Private mobjCalcTh As clsCalcTh
    Private mobjDualAnd As clsDualAnd
    ''' <summary>
    ''' Declared here but read and written after mobjCmmnDfcts; it also owns the clsWork that the
    ''' Work property exposes.
    ''' </summary>
    Private mobjptnInfo As clsPatternInfo
    Private mobjCanNotJdg As clsCanNotJdg
    Private mobjNGPos As clsNGPos
    Private mobjCmmnDfcts As clsCmmnDfct
    Private mobjElimStep As clsElimStep
    Private mobjElimRedundant As clsElimRedundant
    Private mobjElimSameTime As clsElimSameTime
    Private mobjPtnMatch As clsPtnMatching
    Private mobjWavelet As clsWavelet
    Private mobjAdjstLineLoc As clsAdjstLineLoc
    Private mobjApprox As clsApprox
    Private mobjELFDfrnc As clsELFDfrnc
    Private mobjLooseCntct As clsLooseCntct
    Private mobjFalseRmvByLH As clsFalseRmvByLH
    Private mobjSpikeFalseRmv As clsSpikeFalseRmv
    Private mobjFalseRmvCRA As clsFalseRmvCRA
    Private mobjSum As clsSum
    ''' <summary>
    ''' Last stage in every per-stage sequence here: construction, new recipe, read, write and
    ''' clone.
    ''' </summary>
    Private mobjAIT As clsAIT

#Region "Property functions"


    '=========================================================================
    ' 機能:画像省スキャン後輪郭線生成のとき何ラインマージするか
    ' 戻値:画像省スキャン後輪郭線生成のとき何ラインマージするか
    '
    ' 備考:
    '=========================================================================
    Public Property MergeLines() As Short
        Get
            ' Returns 1 while the object is not valid, otherwise the stored count; the setter
            ' ignores writes in that state and otherwise marks the recipe modified.
            MergeLines = 1
            If mbValid = False Then Exit Property
            MergeLines = mnMergeLines
        End Get
        Set(ByVal Value As Short)
            If mbValid = False Then Exit Property
            mnMergeLines = Value
            mbModified = True
        End Set
    End Property

    '２０１３．０９．１２　１－２ＣＯＭ　ＡＩ貼り対応
    '=========================================================================
    ' 機能:判定モード
    ' 戻値:判定モード
    '
    ' 備考:
    '=========================================================================
    Public Property JdgMode() As enuJdgMode
        Get
            ' Reports LATEST while the object is not valid, which is not the ORNG value that OnNew
            ' and MakeNewRecipe store.
            JdgMode = enuJdgMode.LATEST
            If mbValid = False Then Exit Property
            JdgMode = menmJdgMode
        End Get
        Set(ByVal Value As enuJdgMode)
            If mbValid = False Then Exit Property
            menmJdgMode = Value
            mbModified = True
        End Set
    End Property

    '=========================================================================
    ' 機能:欠点の判定をAD chで行うかどうか
    ' 戻値:TRUE/FALSE
    '
    ' 備考:
    '=========================================================================
    Default Public Property JudgeUsed(ByVal nADCh As Integer) As Boolean
        Get
            ' As the default property, objJudgment(n) reads this flag; n is not checked, so a
            ' valid object raises an out-of-range error for n outside 0 to 383, while an invalid
            ' object returns False for any n.
            JudgeUsed = False
            If mbValid = False Then Exit Property
            JudgeUsed = mudtJdgDB(nADCh).bUsed
        End Get
        Set(ByVal Value As Boolean)
            If mbValid = False Then Exit Property
            mudtJdgDB(nADCh).bUsed = Value
            mbModified = True
        End Set
    End Property

    '=========================================================================
    ' 機能:欠点の幅制限
    ' 戻値:欠点の幅制限（判定幅未満は判定せず）
    '
    ' 備考:
    '=========================================================================
    Public Property WidthLimitation(ByVal nADCh As Integer) As Short
        Get
            ' Returns 100 while the object is not valid; otherwise the channel's stored limit,
            ' with the same 0 to 383 index range as JudgeUsed.
            WidthLimitation = LIMITED_NUM_OF_WIDTH
            If mbValid = False Then Exit Property
            WidthLimitation = mudtJdgDB(nADCh).nWidthLimitation
        End Get
        Set(ByVal Value As Short)
            If mbValid = False Then Exit Property
            mudtJdgDB(nADCh).nWidthLimitation = Value
            mbModified = True
        End Set
    End Property

    ''' <summary>
    ''' Like the other read-only stage properties, this returns the held instance itself, so a
    ''' caller edits this recipe's own stage; nothing in this class sets mbModified for such edits.
    ''' </summary>
    Public ReadOnly Property Median() As clsMedian
        Get
            Median = mobjMedian
        End Get
    End Property

    Public ReadOnly Property HEF() As clsHEF
        Get
            HEF = mobjHEF
        End Get
    End Property

    Public ReadOnly Property MvAvg() As clsMvAvg
        Get
            MvAvg = mobjMvAvg
        End Get
    End Property

    Public ReadOnly Property Filter() As clsDgtlFilter
        Get
            Filter = mobjFilter
        End Get
    End Property

    Public ReadOnly Property Normalize() As clsNormalize
        Get
            Normalize = mobjNormalize
        End Get
    End Property

    Public ReadOnly Property MinMax() As clsMinMax
        Get
            MinMax = mobjMinMax
        End Get
    End Property

    Public ReadOnly Property Dfrnc() As clsDfrnc
        Get
            Dfrnc = mobjDfrnc
        End Get
    End Property

    Public ReadOnly Property Power() As clsPower
        Get
            Power = mobjPower
        End Get
    End Property

    Public ReadOnly Property MvDev() As clsMvDev
        Get
            MvDev = mobjMvDev
        End Get
    End Property

    Public Property FirstLine() As cls1stLine            '#003
        Get
            FirstLine = mobj1stLine                              '#003
        End Get
        Set(ByVal Value As cls1stLine)
            mobj1stLine = Value
            ' Rebinds the new first-line stage to the clsWork already held by the pattern-info
            ' stage so both keep one work object; mobjptnInfo must exist here, as it does after
            ' OnNew.
            mobj1stLine.Work = mobjptnInfo.Work
        End Set
    End Property

    Public Property Adjst1st() As clsAdjst1st
        Get
            Adjst1st = mobjAdjst1st
        End Get
        Set(ByVal Value As clsAdjst1st)
            ' Swaps the stage object without rebinding or marking the recipe modified.
            mobjAdjst1st = Value
        End Set
    End Property

    Public ReadOnly Property SmartPtn() As clsSmartPtn
        Get
            SmartPtn = mobjSmartPtn
        End Get
    End Property

    Public ReadOnly Property CalcTh() As clsCalcTh
        Get
            CalcTh = mobjCalcTh
        End Get
    End Property

    Public ReadOnly Property DualAnd() As clsDualAnd
        Get
            DualAnd = mobjDualAnd
        End Get
    End Property

    Public ReadOnly Property ptnInfo() As clsPatternInfo
        Get
            ptnInfo = mobjptnInfo
        End Get
    End Property

    Public ReadOnly Property CanNotJdg() As clsCanNotJdg
        Get
            CanNotJdg = mobjCanNotJdg
        End Get
    End Property

    Public ReadOnly Property NGPos() As clsNGPos
        Get
            NGPos = mobjNGPos
        End Get
    End Property

    Public ReadOnly Property CmmnDfcts() As clsCmmnDfct
        Get
            CmmnDfcts = mobjCmmnDfcts
        End Get
    End Property

    Public ReadOnly Property ElimStep() As clsElimStep
        Get
            ElimStep = mobjElimStep
        End Get
    End Property

    Public ReadOnly Property ElimRedundant() As clsElimRedundant
        Get
            ElimRedundant = mobjElimRedundant
        End Get
    End Property

    Public Property ElimSameTime() As clsElimSameTime           ' #016 Delete [R4.10]((全部同じアドレスにある）フラグを立てて、輪郭線を消す)
        Get
            ElimSameTime = mobjElimSameTime
        End Get
        Set(ByVal Value As clsElimSameTime)
            ' Swaps the stage object without rebinding or marking the recipe modified.
            mobjElimSameTime = Value
        End Set
    End Property

    Public ReadOnly Property PtnMatching() As clsPtnMatching
        Get
            PtnMatching = mobjPtnMatch
        End Get
    End Property

    Public Property Work() As clsWork
        Get
            ' The work object is reached through the pattern-info stage; this class keeps no field
            ' of its own for it.
            Work = mobjptnInfo.Work
        End Get
        Set(ByVal Value As clsWork)
            ' Both stages get the same reference so they keep working on one clsWork.
            mobjptnInfo.Work = Value
            mobj1stLine.Work = Value
        End Set
    End Property


    Public Property Wavelet() As clsWavelet
        Get
            Wavelet = mobjWavelet
        End Get
        Set(ByVal Value As clsWavelet)
            ' Swaps the stage object without rebinding or marking the recipe modified.
            mobjWavelet = Value
        End Set
    End Property

    Public ReadOnly Property AdjstLineLoc() As clsAdjstLineLoc 'clsApproxより直近へ移動
        Get
            AdjstLineLoc = mobjAdjstLineLoc
        End Get
    End Property

    Public ReadOnly Property Approx() As clsApprox
        Get
            Approx = mobjApprox
        End Get
    End Property

    Public ReadOnly Property ELFDfrnc() As clsELFDfrnc
        Get
            ELFDfrnc = mobjELFDfrnc
        End Get
    End Property

    Public ReadOnly Property LooseCntct() As clsLooseCntct
        Get
            LooseCntct = mobjLooseCntct
        End Get
    End Property

    Public ReadOnly Property FalseRmvByLH() As clsFalseRmvByLH
        Get
            FalseRmvByLH = mobjFalseRmvByLH
        End Get
    End Property

    Public ReadOnly Property SpikeFalseRmv() As clsSpikeFalseRmv
        Get
            SpikeFalseRmv = mobjSpikeFalseRmv
        End Get
    End Property

    Public ReadOnly Property FalseRmvCRA() As clsFalseRmvCRA
        Get
            FalseRmvCRA = mobjFalseRmvCRA
        End Get
    End Property

    Public ReadOnly Property Sum() As clsSum
        Get
            Sum = mobjSum
        End Get
    End Property

    Public ReadOnly Property AIT() As clsAIT                  '#004 20150527
        Get
            AIT = mobjAIT
        End Get
    End Property

#End Region

    '=========================================================================
    ' 機能:コンストラクタ
    '
    ' 備考:
    '	mudtJdgDBは宣言で確保済み。全ての判定クラスをOnNewで生成する
    '=========================================================================
    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        ' The base constructor receives both paths first; OnNew then builds every stage with
        ' AppPath and LogPathAtNew.
        MyBase.New(strAppPath, strLogPath)
        OnNew()
    End Sub

    '=========================================================================
    ' 機能:新たに起動されたときの初期化
    '
    ' 備考:
    '	クラスの新規生成、および レシピ選択時にコールされる
    '=========================================================================
    Protected Overrides Sub OnNew()
        ' Replaces every stage with a fresh instance, so all earlier stage settings are dropped;
        ' the new pattern-info and first-line stages are not bound to a clsWork here, which
        ' Initialize or the Work property does afterwards.
        Const sFn As String = "OnNew"

        ' A failure jumps to the handler, leaving the stages built before it new and the rest as
        ' they were.
        On Error GoTo ErrorHandler

        ' The merge count defaults to 1 and the mode to ORNG, then the channel table is reset.
        mnMergeLines = NO_DEFECT_ENOUGH_LINES
        menmJdgMode = enuJdgMode.ORNG

        Call OnNewSub()

        ' Every stage gets the same application and log paths; this order follows the
        ' declarations, not the recipe file order.
        mobjMedian = New clsMedian(AppPath, LogPathAtNew)
        mobjHEF = New clsHEF(AppPath, LogPathAtNew)
        mobjMvAvg = New clsMvAvg(AppPath, LogPathAtNew)
        mobjFilter = New clsDgtlFilter(AppPath, LogPathAtNew)
        mobjNormalize = New clsNormalize(AppPath, LogPathAtNew)
        mobjMinMax = New clsMinMax(AppPath, LogPathAtNew)
        mobjDfrnc = New clsDfrnc(AppPath, LogPathAtNew)
        mobjPower = New clsPower(AppPath, LogPathAtNew)
        mobjMvDev = New clsMvDev(AppPath, LogPathAtNew)
        mobj1stLine = New cls1stLine(AppPath, LogPathAtNew) '#003
        mobjAdjst1st = New clsAdjst1st(AppPath, LogPathAtNew) '#003
        mobjSmartPtn = New clsSmartPtn(AppPath, LogPathAtNew)
        mobjCalcTh = New clsCalcTh(AppPath, LogPathAtNew)
        mobjDualAnd = New clsDualAnd(AppPath, LogPathAtNew)
        mobjptnInfo = New clsPatternInfo(AppPath, LogPathAtNew)
        mobjCanNotJdg = New clsCanNotJdg(AppPath, LogPathAtNew)
        mobjNGPos = New clsNGPos(AppPath, LogPathAtNew)
        mobjCmmnDfcts = New clsCmmnDfct(AppPath, LogPathAtNew)
        mobjElimStep = New clsElimStep(AppPath, LogPathAtNew)
        mobjElimRedundant = New clsElimRedundant(AppPath, LogPathAtNew)
        mobjElimSameTime = New clsElimSameTime(AppPath, LogPathAtNew)
        mobjPtnMatch = New clsPtnMatching(AppPath, LogPathAtNew)
        mobjWavelet = New clsWavelet(AppPath, LogPathAtNew)
        mobjAdjstLineLoc = New clsAdjstLineLoc(AppPath, LogPathAtNew)
        mobjApprox = New clsApprox(AppPath, LogPathAtNew)
        mobjELFDfrnc = New clsELFDfrnc(AppPath, LogPathAtNew)
        mobjLooseCntct = New clsLooseCntct(AppPath, LogPathAtNew)
        mobjFalseRmvByLH = New clsFalseRmvByLH(AppPath, LogPathAtNew)
        mobjSpikeFalseRmv = New clsSpikeFalseRmv(AppPath, LogPathAtNew)
        mobjFalseRmvCRA = New clsFalseRmvCRA(AppPath, LogPathAtNew)
        mobjSum = New clsSum(AppPath, LogPathAtNew)
        mobjAIT = New clsAIT(AppPath, LogPathAtNew)                  '#004 20150527

        Exit Sub

ErrorHandler:
        ' The error is shown in a message box and not raised again, so the constructor still
        ' completes when a stage fails to build.
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & "." & sFn & "[" & Err.Number & "]" & Err.Description, My.Application.Info.Title)
    End Sub

    '=========================================================================
    ' 機能:OnNewの共通処理部分
    '
    ' 備考:
    '=========================================================================
    Private Sub OnNewSub()
        Dim nADCh As Integer


        ' Resets all 384 entries to unused with the default width whatever they held;
        ' MakeNewRecipe relies on this to clear channels at or beyond nSensors.
        For nADCh = 0 To UBound(mudtJdgDB)
            With mudtJdgDB(nADCh)
                .bUsed = False
                .nWidthLimitation = LIMITED_NUM_OF_WIDTH
            End With
        Next nADCh

    End Sub

    ''' <summary>
    ''' Binds the pattern-info stage to the work object through its own Initialize, then gives the
    ''' first-line stage the same reference; needed after OnNew, which creates both stages unbound.
    ''' </summary>
    Public Sub Initialize(ByRef objWork As clsWork)
        mobjptnInfo.Initialize(objWork)
        mobj1stLine.Work = objWork
    End Sub

    '=========================================================================
    ' 機能:クラスのレシピデータを初期化する。
    '
    ' 入力:
    '
    ' 戻値:
    '
    ' 備考:
    '
    '=========================================================================
    Public Overrides Sub MakeNewRecipe(ByRef strWorkName As String, _
                                        ByVal nCells As Short, _
                                        ByVal nRows As Short, _
                                        ByVal nSensors As Short, _
                                        ByVal nLines As Integer, _
                                        ByVal nCrossLines As Integer, _
                                        ByVal dPitch As Double, _
                                        ByVal dCrossPitch As Double)
        ' Resets this section for a new work shape: the table is cleared, channels 0 to nSensors-1
        ' are enabled with width 100, each stage gets the same arguments and the base class runs
        ' last. For example, nSensors = 128 enables channels 0 to 127 and leaves 128 to 383
        ' unused.
        Const sFn As String = "MakeNewRecipe"

        Dim nADCh As Integer

        On Error GoTo ErrorHandler

        ' The table is cleared first so channels past nSensors end up unused instead of keeping
        ' earlier flags.
        Call OnNewSub()

        mnMergeLines = NO_DEFECT_ENOUGH_LINES
        menmJdgMode = enuJdgMode.ORNG


        ' nSensors above 384 runs past the table after channels 0 to 383 are set and lands in the
        ' error handler, skipping the stages and the base call; zero or a negative count enables
        ' no channel.
        For nADCh = 0 To (nSensors - 1)
            With mudtJdgDB(nADCh)
                .bUsed = True
                .nWidthLimitation = LIMITED_NUM_OF_WIDTH
            End With
        Next
        ' Stages are reset in declaration order; an error in one skips the remaining stages and
        ' the base call.
        mobjMedian.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjHEF.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjMvAvg.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjFilter.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjNormalize.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjMinMax.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjDfrnc.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjPower.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjMvDev.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobj1stLine.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)        '#003
        mobjAdjst1st.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)        '#003
        mobjSmartPtn.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjCalcTh.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjDualAnd.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjptnInfo.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjCanNotJdg.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjNGPos.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjCmmnDfcts.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjElimStep.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjElimRedundant.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjElimSameTime.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjPtnMatch.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjWavelet.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjAdjstLineLoc.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjApprox.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjELFDfrnc.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjLooseCntct.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjFalseRmvByLH.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjSpikeFalseRmv.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjFalseRmvCRA.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjSum.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjAIT.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)                  '#004 20150527

        ' The base class is reset only after every stage has been.
        Call MyBase.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)


Exit Sub

ErrorHandler:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & "." & sFn & "[" & Err.Number & "]" & Err.Description, My.Application.Info.Title)

    End Sub

    '=========================================================================
    ' 機能:レシピを読み込む
    '
    ' 入力:
    '       tfp : Input file handle
    '       nVersion : Version number of the system
    '
    ' 戻値:
    '	成功ならTRUE
    '
    ' 備考:
    '	Recipe Subsystem for version 1.0.0より有効.
    '	レシピの読み込み完了後にコールされる
    '	読み込み(ファイル-->メモリ）が終わったらコールされる
    '=========================================================================
    Friend Overrides Function ReadFrom(ByRef tfp As System.IO.StringReader, _
                                        ByVal nVersion As Integer) As Boolean
        ' Parses the layout WriteTo produces: the base block, the header line, MergeLines,
        ' JdgMode, six lines of 64 channel pairs, then one block per stage in WriteTo's order.
        Const sFn As String = "ReadFrom"

        Dim nADCh As Integer
        Dim nLine As Integer
        Dim nCol As Integer

        Dim Pos As Integer
        Dim BoolArr(clsJudgment.NUM_OF_CLASSES - 1) As Boolean

        On Error GoTo ErrorHandler

        ' Only the stage results collected below decide the return value; the base reader's result
        ' is not part of it.
        MyBase.ReadFrom(tfp, nVersion)

        ' Skips the header line that WriteTo writes; its text is not compared.
        tfp.ReadLine()

        Dim work1() As String

        ' Takes field 1 of the "MergeLines,n" line; the name in field 0 is not checked, so these
        ' lines must arrive in exactly this order.
        work1 = Split(tfp.ReadLine, ",")
        mnMergeLines = CShort(work1(1))

        '２０１３．０９．１２　１－２ＣＯＭ　ＡＩ貼り対応
        work1 = Split(tfp.ReadLine, ",")
        menmJdgMode = CType(CInt(work1(1)), enuJdgMode)                        'enuJdgMode を示す数値 (0 or 1)

        nADCh = 0
        ' Each line holds a Sen.UsedN label in field 0, then channel nCol in fields nCol*2+1 and
        ' nCol*2+2, with nADCh counting on across lines. For example, on the second line (nLine
        ' 1), nCol 3 is channel 67 and reads fields 7 and 8.
        For nLine = 0 To clsJudgment.NUM_OF_STRUCT - 1
            work1 = Split(tfp.ReadLine, ",")
            For nCol = 0 To clsJudgment.NUM_OF_ADCH \ clsJudgment.NUM_OF_STRUCT - 1
                ' A line with fewer than 129 fields raises an index error, which goes to the error
                ' handler with the channels before it already overwritten.
                With mudtJdgDB(nADCh)
                    .bUsed = CBool(work1(nCol * 2 + 1))
                    .nWidthLimitation = CShort(work1(nCol * 2 + 2))
                End With
                nADCh = nADCh + 1
            Next
        Next nLine

        Pos = 0
        ' Stages must be read in exactly WriteTo's order because each one takes its own lines from
        ' the shared reader; a stage that takes too few or too many lines shifts every later
        ' stage.
        BoolArr(Pos) = mobjMedian.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjHEF.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjMvAvg.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjFilter.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjNormalize.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjMinMax.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjDfrnc.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjPower.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjMvDev.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobj1stLine.ReadFrom(tfp, nVersion)                      '#003
        Pos = Pos + 1
        BoolArr(Pos) = mobjAdjst1st.ReadFrom(tfp, nVersion)                      '#003
        Pos = Pos + 1
        BoolArr(Pos) = mobjSmartPtn.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjCalcTh.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjDualAnd.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjCanNotJdg.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjNGPos.ReadFrom(tfp, nVersion)
        Pos = Pos + 1

        ' Runs after both NGPos and MvAvg have been read, so it sees the loaded MvAvg settings;
        ' moving it above either read would change what it works from.
        mobjNGPos.CopyOldVal(nVersion, mobjMvAvg)

        BoolArr(Pos) = mobjCmmnDfcts.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        ' The pattern-info stage is read here, after CmmnDfcts, not at its declaration position;
        ' WriteTo writes it at the same place.
        BoolArr(Pos) = mobjptnInfo.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjElimStep.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjElimRedundant.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjElimSameTime.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjPtnMatch.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjWavelet.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjAdjstLineLoc.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjApprox.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjELFDfrnc.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjLooseCntct.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjFalseRmvByLH.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjSpikeFalseRmv.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjFalseRmvCRA.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjSum.ReadFrom(tfp, nVersion)
        Pos = Pos + 1
        BoolArr(Pos) = mobjAIT.ReadFrom(tfp, nVersion)                      '#004 20150527
        Pos = Pos + 1

        ' A single False from any stage makes the whole read False, but only after every stage has
        ' been read.
        For nLine = 0 To UBound(BoolArr)
            If BoolArr(nLine) = False Then Return False
        Next

        Return True

ErrorHandler:
        ' An exception leaves the object partly loaded: the fields and stages read before it keep
        ' their new values.
        ReadFrom = False
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & "." & sFn & "[" & Err.Number & "]" & Err.Description, My.Application.Info.Title)
    End Function

    '=========================================================================
    ' 機能:レシピを書き込む
    '
    ' 入力:
    '       sw : Output file handle
    '
    ' 戻値:
    '	成功ならTRUE
    '
    ' 備考:
    '	Recipe Subsystem for version 1.0.0より有効.
    '	パラメータの保存時にコールされる
    '	保存（ファイル）時には全部のキーを保存している。
    '	読み込み時にチェックができればいいのだが、今回は容量優先
    '=========================================================================
    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        ' Writes the base block first, then this section and the stages in the order ReadFrom
        ' expects.
        Const sFn As String = "WriteTo"

        Dim BoolArr() As Boolean
        Dim nLine As Integer
        Dim nCol As Integer
        Dim Pos As Integer
        Dim sb As New System.Text.StringBuilder

        On Error GoTo ErrorHandler

        ReDim BoolArr(clsJudgment.NUM_OF_CLASSES - 1)

        MyBase.WriteTo(sw)

        ' ReadFrom skips this line without comparing its text.
        sw.WriteLine("*Judgment****************************************")
        sw.WriteLine("MergeLines,{0}", mnMergeLines)
        '２０１３．０９．１２　１－２ＣＯＭ　ＡＩ貼り対応
        sw.WriteLine("JdgMode,{0}", CInt(menmJdgMode))

        Dim nADCh As Integer
        nADCh = 0

        For nLine = 0 To (clsJudgment.NUM_OF_STRUCT - 1)
            sb.Clear()
            sb.Append(String.Format("Sen.Used{0},", nLine))
            For nCol = 0 To (clsJudgment.NUM_OF_ADCH \ clsJudgment.NUM_OF_STRUCT - 1)
                With mudtJdgDB(nADCh)
                    sb.Append(CInt(.bUsed))
                    sb.Append(",")
                    sb.Append(.nWidthLimitation)
                    sb.Append(",")
                End With
                nADCh = nADCh + 1
            Next
            sb.Remove(sb.Length - 1, 1) 'remove last character - it's a comma.
            sw.WriteLine(sb.ToString)
        Next nLine

        '       転送対象クラスが１つ増える時は NUM_OF_CLASSES を変更してください。

        Pos = 0
        ' This call order is the file format; any change must be made the same way in ReadFrom.
        BoolArr(Pos) = mobjMedian.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjHEF.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjMvAvg.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjFilter.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjNormalize.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjMinMax.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjDfrnc.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjPower.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjMvDev.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobj1stLine.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjAdjst1st.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjSmartPtn.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjCalcTh.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjDualAnd.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjCanNotJdg.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjNGPos.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjCmmnDfcts.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjptnInfo.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjElimStep.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjElimRedundant.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjElimSameTime.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjPtnMatch.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjWavelet.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjAdjstLineLoc.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjApprox.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjELFDfrnc.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjLooseCntct.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjFalseRmvByLH.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjSpikeFalseRmv.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjFalseRmvCRA.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjSum.WriteTo(sw)
        Pos = Pos + 1
        BoolArr(Pos) = mobjAIT.WriteTo(sw)                          '#004 20150527
        Pos = Pos + 1

        ' Every stage is written even after one fails; the result is False if any stage returned
        ' False.
        For nLine = 0 To UBound(BoolArr)
            If BoolArr(nLine) = False Then Return False
        Next

        Return True

ErrorHandler:
        ' An exception leaves the stream holding a partly written section.
        WriteTo = False
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & "." & sFn & "[" & Err.Number & "]" & Err.Description, My.Application.Info.Title)

    End Function

    '=========================================================================
    ' 機能:クラスを廃棄する
    '
    ' 備考:
    '=========================================================================
    Protected Overrides Sub OnDispose()
        ' The base class is disposed first; only the pattern-info and first-line stages are
        ' disposed here, the others are not.
        Call MyBase.OnDispose()

        Call mobjptnInfo.Dispose()
        Call mobj1stLine.Dispose()
    End Sub


    '=============================================================
    ' インターフェースの実装
    '=============================================================

    '=========================================================================
    ' 機能:clsWorkをクローンする
    '
    ' 入力:なし
    '
    ' 戻値: クローンされたオブジェクト
    '
    ' 備考:clsWorkのCloneと異なる点に注意すること。
    '=========================================================================
    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        ' The interface method returns the typed copy made by Clone.
        Return Clone()
    End Function

    '=========================================================================
    ' 機能:クラス自分をクローンする
    '
    ' 入力:なし
    '
    ' 戻値: クローンされたオブジェクト
    '
    ' 備考:
    '
    '=========================================================================
    Public Shadows Function Clone() As clsJudgment
        Dim Obj As clsJudgment

        ' MemberwiseClone copies mnMergeLines and menmJdgMode by value but leaves the copy sharing
        ' the table array and every stage object, so each of those is replaced below.
        Obj = CType(Me.MemberwiseClone(), clsJudgment)

        'Typeのコピー（ValueType)
        Obj.mudtJdgDB = CType(Me.mudtJdgDB.Clone(), typDB())

        '参照型はすべてクローンを作成する
        Obj.mobjMedian = mobjMedian.Clone
        Obj.mobjHEF = mobjHEF.Clone
        Obj.mobjMvAvg = mobjMvAvg.Clone
        Obj.mobjFilter = mobjFilter.Clone
        ' The order of these assignments does not matter, since each is independent; only the read
        ' and write order is fixed.
        Obj.mobjMinMax = mobjMinMax.Clone
        Obj.mobjNormalize = mobjNormalize.Clone
        Obj.mobjDfrnc = mobjDfrnc.Clone
        ' Whether the copied first-line and pattern-info stages still share one clsWork rests on
        ' their own Clone methods; this method does not rebind them.
        Obj.mobj1stLine = mobj1stLine.Clone                 '#003 20141216
        Obj.mobjAdjst1st = mobjAdjst1st.Clone
        Obj.mobjPower = mobjPower.Clone
        Obj.mobjMvDev = mobjMvDev.Clone
        Obj.mobjSmartPtn = mobjSmartPtn.Clone
        Obj.mobjCalcTh = mobjCalcTh.Clone
        Obj.mobjDualAnd = mobjDualAnd.Clone
        Obj.mobjptnInfo = mobjptnInfo.Clone
        Obj.mobjCanNotJdg = mobjCanNotJdg.Clone
        Obj.mobjNGPos = mobjNGPos.Clone
        Obj.mobjCmmnDfcts = mobjCmmnDfcts.Clone
        Obj.mobjElimStep = mobjElimStep.Clone
        Obj.mobjElimRedundant = mobjElimRedundant.Clone
        Obj.mobjElimSameTime = mobjElimSameTime.Clone
        Obj.mobjPtnMatch = mobjPtnMatch.Clone
        Obj.mobjWavelet = mobjWavelet.Clone
        Obj.mobjAdjstLineLoc = mobjAdjstLineLoc.Clone
        Obj.mobjApprox = mobjApprox.Clone
        Obj.mobjELFDfrnc = mobjELFDfrnc.Clone
        Obj.mobjLooseCntct = mobjLooseCntct.Clone
        Obj.mobjFalseRmvByLH = mobjFalseRmvByLH.Clone
        Obj.mobjSpikeFalseRmv = mobjSpikeFalseRmv.Clone
        Obj.mobjFalseRmvCRA = mobjFalseRmvCRA.Clone
        Obj.mobjSum = mobjSum.Clone
        Obj.mobjAIT = mobjAIT.Clone                         '#004 20150527
        ' Any stage left out of the list above would stay shared between the original and the
        ' copy.
        Return Obj
    End Function

    ''' <summary>
    ''' Only clears flags: channels the scan pattern does not cover become unused, covered channels
    ''' keep their flag, so no channel is switched on here, and mbModified is not set.
    ''' </summary>
    Public Sub SetUseOfADCh(ByRef objScan As clsScan)
        Const sFn As String = "SetUseOfADCh"
        Dim nADCh As Integer
        Dim nScanNo As Short
        Dim nChannelNo As Short

        On Error GoTo ErrorHandler

        ' Covers all 384 entries, not only the first nSensors.
        For nADCh = 0 To UBound(mudtJdgDB)
            ' nScanNo and nChannelNo receive output from the check but are not used afterwards.
            ' nADCh never goes above 383, so CShort cannot overflow.
            If objScan.CheckIfScanSen(CShort(nADCh), nScanNo, nChannelNo) = False Then
                'This ADCh is not used at least in the
                'scan pattern. Obviously, this should not be used
                'in judgment.
                mudtJdgDB(nADCh).bUsed = False
            End If
        Next nADCh

Exit Sub
ErrorHandler:
        ' An error partway through leaves the earlier channels already cleared.
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & "." & sFn & "[" & Err.Number & "]" & Err.Description, My.Application.Info.Title)

    End Sub

End Class
