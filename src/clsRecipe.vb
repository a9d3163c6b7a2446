' Holds one recipe as eight part objects (header, work, measurement, scan, judgment, user
' interface, threshold statistics and template settings). It derives sampling counts, pitches and
' surface line positions from those parts. It saves the recipe as a text file: a "Version,n" line
' followed by each part's own section in a fixed order, and ReadFrom walks the parts in that same
' order. The CalcThSts section sits in one of two places, depending on whether the file version is
' below 1008. The current and previous paths record the last file read or saved. The judgment part
' keeps a reference to the work part, so any step that replaces either object links them again.
Imports Environment
Imports Foundation.clsUtility

''' <summary>
''' Serializable and cloneable. Clone gives a copy whose part objects are separate clones, not
''' shared with the source.
''' </summary>
<Serializable()> Public Class clsRecipe
    Inherits clsRecipeBase
    Implements ICloneable

    ''' <summary>
    ''' ReadFromFile raises OnReadRecipe with its result once the file has been parsed, whether the
    ''' read succeeded or failed. CannotReadRecipe is raised instead when the file is missing or an
    ''' error is trapped.
    ''' </summary>
    Public Event OnReadRecipe(bRead As Boolean)
    Public Event CannotReadRecipe()

    ' 最新のファイルバージョン
    Private Const conVer As Integer = 1026
    ' テンプレートの拡張子
    Private Const cTemplate As String = ".tpl"
    ' ADデータ長の係数
    Private Const cdCoef As Double = 1.0
    ''' <summary>
    ''' Read from and written to the application folder. Only its DISP section is used, and it
    ''' supplies the scan type display names.
    ''' </summary>
    Private Const IniFileName As String = "Recipe.ini"

    ''' <summary>
    ''' Set to conVer when the recipe is created, then replaced by the version of a file that is
    ''' read or by a template source's version. WriteTo still writes conVer, so any file saved here
    ''' is stored in the newest layout.
    ''' </summary>
    Private mnVersion As Integer
    ''' <summary>
    ''' Empty until a file is read successfully or saved as a non-copy. An empty value makes
    ''' CurrentFileTitle fall back to the work name.
    ''' </summary>
    Private mstrCurPath As String
    ''' <summary>
    ''' Takes the old current path every time the current path moves to a new file. OnDispose does
    ''' not clear it.
    ''' </summary>
    Private mstrPrevPath As String
    ' スキャンタイプ別の表示名(enuSensorType順)
    Private mstrScanTypeName(4) As String

    ''' <summary>
    ''' These eight parts are created in OnNew, rebuilt by MakeNewRecipe, and replaced one by one in
    ''' Clone and ImportTemplateData.
    ''' </summary>
    Private mobjHeader As clsHeader
    Private mobjWork As clsWork
    Private mobjMeasurement As clsMeasurement
    Private mobjScan As clsScan
    Private mobjJudgment As clsJudgment
    Private mobjUserIF As clsUserIF
    Private mobjCalcThSts As clsCalcThSts
    Private mobjTplRcp As clsTplRcp

    ''' <summary>
    ''' Runs the base constructor before OnNew, because OnNew builds its parts from the AppPath and
    ''' LogPathAtNew values the base constructor stores.
    ''' </summary>
    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        OnNew()
    End Sub

#Region "プロパティ"

#Region "レシピクラス内部プロパティ"

    ''' <summary>ファイルバージョンを返します(Get)</summary>
    Public ReadOnly Property FileVer() As Integer
        Get
            Return mnVersion
        End Get
    End Property

    ''' <summary>前回閲覧していたレシピのパスを返します(Get)</summary>
    Public ReadOnly Property PrevPath() As String
        Get
            Return mstrPrevPath
        End Get
    End Property

    ''' <summary>最後に閲覧したまたは保存・名前を付けて保存したレシピのパスを返します(Get)</summary>
    Public ReadOnly Property CurrentPath() As String
        Get
            Return mstrCurPath
        End Get
    End Property

    ''' <summary>最後に閲覧したまたは保存・名前を付けて保存したレシピのファイル名部分だけを返します(Get)</summary>
    ''' <remarks>
    ''' ファイル名抽出失敗(戻りが0文字)の場合はワークネームを
    ''' ファイル名として返します。
    ''' </remarks>
    Public ReadOnly Property CurrentFileTitle() As String
        Get

            ' For a path such as "D:\r\abc~2.rcp" this gives "abc~2". An empty path (a new or
            ' closed recipe) gives "", which falls through to the work name.
            Dim strTmp As String = System.IO.Path.GetFileNameWithoutExtension(mstrCurPath)
            If strTmp = "" Then
                Return mobjHeader.WorkName
            End If
            Return strTmp

        End Get
    End Property

    ''' <summary>最後に閲覧したまたは保存・名前を付けて保存したレシピがテンプレートであれば
    ''' TRUEを返します(Get)</summary>
    Public ReadOnly Property IsTemplate() As Boolean
        Get
            Dim strExt As String

            strExt = System.IO.Path.GetExtension(mstrCurPath)
            ' Only the extension of the current path counts, so a template that was saved under
            ' another extension is reported as not a template.
            Return CBool(IIf(strExt = cTemplate, True, False))
        End Get
    End Property

    ''' <summary>ファイル名が"~n"付きのレシピから"~"以降を取り外します(Get)</summary>
    ''' <remarks>空文字を返すことがあります</remarks>
    Public ReadOnly Property CurrentFileTitle2() As String
        Get
            Dim strTmp As String = ""
            Dim nIdx As Integer

            ' Returns "" for a recipe that is not valid, such as one after CloseRecipe, even
            ' though CurrentFileTitle would still return the work name.
            If Not mbValid Then
                Return strTmp
            End If

            strTmp = CurrentFileTitle
            ' InStr is 1-based. For "abc~2" nIdx is 4, Left keeps 3 characters, and the result is
            ' "abc". A name that starts with "~" gives "".
            nIdx = InStr(strTmp, "~")
            If 0 < nIdx Then
                strTmp = Left(strTmp, nIdx - 1)
            End If

            Return strTmp

        End Get
    End Property

    ''' <summary>最後の変更日付を取得します(Get)</summary>
    ''' <remarks>ファイルが存在しない場合は現在の時刻を返します</remarks>
    Public ReadOnly Property LastWriteTime() As Date
        Get
            On Error GoTo ErrHnd

            Dim objFI As System.IO.FileInfo

            ' A recipe that has never been saved has an empty path, so the current time is
            ' returned for it.
            If System.IO.File.Exists(mstrCurPath) Then
                objFI = New System.IO.FileInfo(mstrCurPath)
                Return objFI.LastWriteTime
            Else
                Return Now
            End If

ErrHnd:
            ' Shows and logs the error. The getter then has no explicit return value.
            MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".LastWriteTime[" & CStr(Err.Number) & "]" & Err.Description, My.Application.Info.Title)

        End Get
    End Property

#End Region

#Region "レシピクラスが持っているクラスへのアクセス(基本)"

    ''' <summary>HEADERクラスを返します(Get)</summary>
    Public ReadOnly Property Header() As clsHeader
        Get
            Return mobjHeader
        End Get
    End Property

    ''' <summary>WORKクラスを返します(Get/Set)</summary>
    ''' <remarks>Setしたときは Judgmentクラスへ参照を持たせます</remarks>
    Public Property Work() As clsWork
        Get
            Return mobjWork
        End Get
        Set(ByVal Value As clsWork)
            mobjWork = Value
            ' The judgment reads work data through its own reference, so it must point at the same
            ' object as mobjWork.
            mobjJudgment.Work = Value
        End Set
    End Property

    ''' <summary>MEASUREMENTクラスを返します(Get)</summary>
    Public ReadOnly Property Measurement() As clsMeasurement
        Get
            Return mobjMeasurement
        End Get
    End Property

    ''' <summary>SCANクラスを返します(Get/Set)</summary>
    ''' <remarks>Setは元に戻したレシピの扱いでのみ用いてください</remarks>
    Public Property Scan() As clsScan
        Get
            Return mobjScan
        End Get
        Set(ByVal Value As clsScan)
            ' Only the field is swapped. The judgment and the other parts are not linked to the
            ' new scan here.
            mobjScan = Value
        End Set
    End Property

    ''' <summary>JUDGMENTクラスを返します(Get)</summary>
    Public ReadOnly Property Judgment() As clsJudgment
        Get
            Return mobjJudgment
        End Get
    End Property

    ''' <summary>USERIFクラスを返します(Get)</summary>
    Public ReadOnly Property UserIF() As clsUserIF
        Get
            Return mobjUserIF
        End Get
    End Property

    ''' <summary>CalcThStsオブジェクトを返します(Get)</summary>
    Public ReadOnly Property CalcThSts() As clsCalcThSts
        Get
            Return mobjCalcThSts
        End Get
    End Property

    ''' <summary>TEMPLATE RECIPES SETTINGSクラスを返します(Get)</summary>
    Public ReadOnly Property TplRcp() As clsTplRcp
        Get
            Return mobjTplRcp
        End Get
    End Property

#End Region

#Region "よく用いるレシピ情報"

    ''' <summary>
    ''' サンプリングカウントを返します(Get)
    ''' </summary>
    ''' <param name="nScan">捜査No.</param>
    ''' <returns>サンプリングカウント</returns>
    ''' <remarks>
    ''' 高速化のため捜査ナンバーの範囲内検査は行いません。
    ''' </remarks>
    Default Public ReadOnly Property SamplingCounter(ByVal nScan As Short) As Integer
        Get
            ' This is the default property, so recipe(n) calls it. It returns 1 for an invalid
            ' recipe, for a negative scan number, or when there are no scans.
            Dim nCtrl As Short
            Dim nSamCnt As Integer = 1

            If Not mbValid Then
                Return nSamCnt
            End If

            If 0 <= nScan AndAlso 0 < Scan.NoOfScans Then
                nCtrl = mobjScan.CtrlData(nScan)
                ' Integer division by the pitch gives whole samples. For example, a distance of
                ' 10003 with resolution 5 and scaler 0 gives 10003 \ 5 = 2000.
                nSamCnt = mobjScan.Distance(nScan) \ (mobjMeasurement.EncoderResolution(nCtrl) * (mobjMeasurement.EncoderScaler(nCtrl) + 1))
                ' A distance shorter than one pitch divides to 0. It is raised to 1 so that
                ' callers never get a zero count.
                If nSamCnt <= 0 Then
                    nSamCnt = 1
                End If
            End If

            Return nSamCnt

        End Get
    End Property

    ''' <summary>
    ''' ADのサンプリング数をブロック単位に切り捨てた長さを返します(Get)
    ''' </summary>
    ''' <param name="nScan">捜査No.</param>
    ''' <returns>ADの総データ長</returns>
    ''' <remarks>
    ''' 高速化のため捜査ナンバーの範囲内検査は行いません。
    ''' </remarks>
    Public ReadOnly Property SafeTotalLength(ByVal nScan As Short) As Integer
        Get
            Dim nTotalLen As Integer

            ' Rounds down to a multiple of 32. A count of 2000 gives 62 * 32 = 1984, and any count
            ' below 32 gives 0.
            nTotalLen = (SamplingCounter(nScan) \ 32) * 32

            Return nTotalLen

        End Get
    End Property

    ''' <summary>
    ''' サンプリングピッチを返します(Get)
    ''' </summary>
    ''' <param name="nScan">捜査No.</param>
    ''' <returns>サンプリングピッチ(μ)</returns>
    ''' <remarks>
    ''' 高速化のため捜査ナンバーの範囲内検査は行いません。
    ''' </remarks>
    Public ReadOnly Property SamplingPitch(ByVal nScan As Short) As Integer
        Get
            Dim nCtrl As Short
            Dim nSamPit As Integer = 1

            ' Falls back to 1 in the same cases as SamplingCounter, so callers that divide by the
            ' pitch never divide by zero from these paths.
            If Not mbValid Then
                Return nSamPit
            End If

            If 0 <= nScan AndAlso 0 < Scan.NoOfScans Then
                nCtrl = mobjScan.CtrlData(nScan)
                ' A scaler of n multiplies the encoder resolution by n + 1. For example,
                ' resolution 2 with scaler 4 gives 10 μm per sample.
                nSamPit = mobjMeasurement.EncoderResolution(nCtrl) * (mobjMeasurement.EncoderScaler(nCtrl) + 1)
            End If

            Return nSamPit

        End Get
    End Property

    ''' <summary>
    ''' 最小番号のOSスキャンについてのサンプリングピッチを返します(Get)
    ''' </summary>
    ''' <returns>サンプリングピッチ</returns>
    Public ReadOnly Property SamplingPitchOf1stOS As Integer
        Get
            ' Whatever scan number the scan part reports is passed on unchanged. A negative number
            ' makes SamplingPitch return 1.
            Return SamplingPitch(mobjScan.FirstOSScanNo)
        End Get
    End Property

    ''' <summary>
    ''' 最小番号のPDSスキャンについてのサンプリングピッチを返します(Get)
    ''' </summary>
    ''' <returns>サンプリングピッチ</returns>
    Public ReadOnly Property SamplingPitchOf1stPDS As Integer
        Get
            Return SamplingPitch(mobjScan.FirstPDSScanNo)
        End Get
    End Property

    ''' <summary>
    ''' サンプリングレングスを返します(Get)
    ''' </summary>
    ''' <param name="nScan">捜査No.</param>
    ''' <returns>サンプリングレングス（μm）</returns>
    Public ReadOnly Property SamplingLength(ByVal nScan As Short) As Integer
        Get
            ' Because the count was floored, this length can be shorter than the scan distance. In
            ' the example above, 2000 * 5 = 10000 μm against a distance of 10003.
            Return SamplingCounter(nScan) * SamplingPitch(nScan)
        End Get

    End Property

    ''' <summary>
    ''' 捜査No.nScan・チャンネルnCh別のAD総計測点数を返します(Get)
    ''' </summary>
    ''' <param name="nScan">捜査No.</param>
    ''' <param name="nCh">チャンネルNo</param>
    ''' <returns>データ数</returns>
    Public ReadOnly Property NoOfTotalData(ByVal nScan As Integer, ByVal nCh As Integer) As Integer
        Get
            ' サンプリングカウント
            Dim nNoOfTotalData As Integer
            ' Each sensor on the channel samples the whole count. For example, 2000 samples with 3
            ' sensors gives 6000 data points.
            nNoOfTotalData = SamplingCounter(CShort(nScan)) * Scan.NoOfSensors(CShort(nScan), CShort(nCh))
            Return nNoOfTotalData

        End Get
    End Property

    ''' <summary>
    ''' MPXDに合わせてADデータを切り出す長さを選び直します(毎ADCH)
    ''' </summary>
    ''' <param name="refEnvVars">環境クラス(clsEnvvars)</param>
    ''' <returns>状態表示用</returns>
    Public Function UpdateOptimalBlkLen(ByVal refEnvVars As clsEnvVars) As Boolean

        ' These are the candidate block lengths. The one closest to dNoOfData wins, and the
        ' strict < keeps the smaller candidate on a tie. Example: 5.5 picks 4 (distance 1.5
        ' against 2.5 for 8), and 3 picks 2.
        Dim uDataLen As Double() = {1, 2, 4, 8, 16}
        Dim dNoOfData As Double
        Dim dTmpDif As Double, dMinDif As Double
        Dim dPitch As Double
        Dim nTmpIdx As Integer = Nothing, nIdx As Integer
        Dim nCtrl As Short
        Dim bRet As Boolean
        Dim objMs As clsMeasurement

        ' bRet is never set to True, so both the early exit and the normal path return False. The
        ' only real effect is that ADDataLen is written for each controller.
        bRet = False
        If Not mobjMeasurement.ADLenDetUse Then
            Return bRet
        End If
        objMs = mobjMeasurement
        For nCtrl = 0 To 7
            ' This is the same pitch formula as SamplingPitch, worked out for each of the eight
            ' controllers 0 to 7 instead of for each scan.
            dPitch = objMs.EncoderResolution(nCtrl) * (objMs.EncoderScaler(nCtrl) + 1)
            ' データ長（ピクセル）
            dNoOfData = cdCoef * refEnvVars.MPX * objMs.ADLenDetDist / dPitch
            ' dNoOfData is MPX times the detection distance over the pitch, since cdCoef is 1. For
            ' example, 10 * 40 / 50 = 8, which picks the candidate 8.
            dMinDif = 100
            For nIdx = 0 To UBound(uDataLen)
                dTmpDif = System.Math.Abs(dNoOfData - uDataLen(nIdx))
                If dTmpDif < dMinDif Then
                    dMinDif = dTmpDif
                    nTmpIdx = nIdx
                End If
            Next
            ' The candidates are already whole numbers, so rounding here only converts the chosen
            ' length to Integer.
            objMs.ADDataLen(nCtrl) = CInt(System.Math.Round(uDataLen(nTmpIdx), MidpointRounding.AwayFromZero))
        Next
        objMs = Nothing

        Return bRet

    End Function

    ''' <summary>
    ''' MPXDに合わせてADデータを切り出す長さを選び直します(Ctrl別)
    ''' </summary>
    ''' <param name="refEnvVars">環境クラス(clsEnvvars)</param>
    ''' <param name="nCtrl">Ctrl No.</param>
    ''' <returns>状態表示用</returns>
    Public Function UpdateOptimalBlkLen(ByVal refEnvVars As clsEnvVars, ByVal nCtrl As Integer) As Boolean

        ' Works like the overload above, but for the one controller given. It is also skipped
        ' entirely when AD length detection is off.
        Dim uDataLen As Double() = {1, 2, 4, 8, 16}
        Dim dNoOfData As Double
        Dim dTmpDif As Double, dMinDif As Double
        Dim dPitch As Double
        Dim nTmpIdx As Integer = Nothing, nIdx As Integer
        Dim bRet As Boolean
        Dim objMs As clsMeasurement

        bRet = False
        If Not mobjMeasurement.ADLenDetUse Then
            Return bRet
        End If
        objMs = mobjMeasurement
        ' nCtrl is narrowed to Short, so a value outside the Short range raises an overflow, which
        ' this method does not trap.
        dPitch = objMs.EncoderResolution(CShort(nCtrl)) * (objMs.EncoderScaler(CShort(nCtrl)) + 1)
        ' データ長（ピクセル）
        dNoOfData = cdCoef * refEnvVars.MPX * objMs.ADLenDetDist / dPitch
        dMinDif = 100
        For nIdx = 0 To UBound(uDataLen)
            dTmpDif = System.Math.Abs(dNoOfData - uDataLen(nIdx))
            If dTmpDif < dMinDif Then
                dMinDif = dTmpDif
                nTmpIdx = nIdx
            End If
        Next
        ' Only this controller's ADDataLen changes. The other seven keep their current values.
        objMs.ADDataLen(CShort(nCtrl)) = CInt(System.Math.Round(uDataLen(nTmpIdx), MidpointRounding.AwayFromZero))
        objMs = Nothing

        Return bRet

    End Function

    ''' <summary>
    ''' 表面開始点値を返します(Get)
    ''' </summary>
    ''' <param name="nScanNo">捜査No.</param>
    ''' <param name="nADChNo">AD-CH.No</param>
    ''' <param name="nCellNo">セル.No</param>
    ''' <param name="bRvsPDSScan">運転計画上PDS捜査である捜査か否か(省略すればFalse)</param>
    ''' <value>捜査No.(ノン・コンタクトOS,ELFのScan1なら0),A/D-ch.No(0～),セル.No(0～)</value>
    ''' <returns>表面開始点(μm)</returns>
    Public ReadOnly Property FirstLinePos(ByVal nScanNo As Short, _
                        ByVal nADChNo As Short, ByVal nCellNo As Short, _
                        Optional ByVal bRvsPDSScan As Boolean = False) As Integer
        Get

            Dim nPos1st As Integer

            ' Sensor types outside the cases below leave the result at 0.
            Select Case mobjScan.SensorType(nScanNo)
                Case clsScan.enuSensorType.OS, clsScan.enuSensorType.ELF, _
                    clsScan.enuSensorType.ELFCalib, clsScan.enuSensorType.ELFCntct
                    ' OS and ELF-family scans take the corrected first position that is stored for
                    ' each scan, channel and cell.
                    nPos1st = mobjJudgment.FirstLine.GetItem(nScanNo, nADChNo, nCellNo).Crrcted1stPos
                Case clsScan.enuSensorType.PDS
                    Dim nIdxNGPos As Integer
                    Dim nSensorOffset As Integer
                    With mobjJudgment.NGPos
                        ' The channel is mapped to its entry in the NG position table, and that
                        ' entry's sensor offset is subtracted from the cell's start offset.
                        nIdxNGPos = .IdxBySenNo(nADChNo)
                        nSensorOffset = .NGPosDB(nIdxNGPos).SensorOffset
                    End With
                    Select Case mobjScan.ScanDir(nScanNo)
                        Case clsScan.enuLineDir.Ascending
                            ' The second index of StartOffset picks column 1 when bRvsPDSScan is
                            ' set and column 0 otherwise.
                            nPos1st = (mobjJudgment.NGPos.StartOffset(nCellNo, IIf(bRvsPDSScan, 1, 0)) - nSensorOffset)
                        Case clsScan.enuLineDir.Descending
                            nPos1st = (mobjJudgment.NGPos.StartOffset(nCellNo, IIf(bRvsPDSScan, 1, 0)) - nSensorOffset)
                            ' A descending scan starts at the far end, so the rounded cross length
                            ' is added. For example, start 5000, offset 200 and CrosLen 1500.4
                            ' give 4800 ascending and 6300 descending.
                            nPos1st = CInt(nPos1st + System.Math.Round(mobjWork.CrosLen, MidpointRounding.AwayFromZero))
                    End Select
            End Select

            Return nPos1st
        End Get
    End Property

    ''' <summary>
    ''' 表面開始点インデックスを返します(Get)
    ''' </summary>
    ''' <param name="nScanNo">捜査No.</param>
    ''' <param name="nADChNo">AD-CH.No</param>
    ''' <param name="nCellNo">セル.No</param>
    ''' <value>捜査No.(ノン・コンタクトOS,ELFのScan1なら0),A/D-ch.No(0～),セル.No(0～)</value>
    ''' <returns>表面開始点インデックス</returns>
    Public ReadOnly Property FirstLineIdx(ByVal nScanNo As Short, _
                        ByVal nADChNo As Short, ByVal nCellNo As Short) As Integer
        Get
            Dim nIdx1st As Integer

            ' Unlike FirstLinePos, this always uses the stored corrected first position, with no
            ' PDS branch.
            nIdx1st = mobjJudgment.FirstLine.GetItem(nScanNo, nADChNo, nCellNo).Crrcted1stPos
            ' The position is divided by the pitch and a half is rounded away from zero. For
            ' example, 1025 μm at 10 μm gives 102.5, which becomes 103.
            nIdx1st = CInt(System.Math.Round(nIdx1st / SamplingPitch(nScanNo), MidpointRounding.AwayFromZero))

            Return nIdx1st
        End Get
    End Property

    ''' <summary>
    ''' 裏開始点（表面終了点)値を返します(Get)
    ''' </summary>
    ''' <param name="nScanNo">捜査No.</param>
    ''' <param name="nADChNo">AD-CH.No</param>
    ''' <param name="nCellNo">セル.No</param>
    ''' <param name="bRvsPDSScan">運転計画上PDS捜査である捜査か否か(省略すればFalse)</param>
    ''' <value>捜査No.(ノン・コンタクトOS,ELFのScan1なら0),A/D-ch.No(0～),セル.No(0～)</value>
    ''' <returns>裏開始点(μm)</returns>
    Public ReadOnly Property LastLinePos(ByVal nScanNo As Short, ByVal nADChNo As Short, ByVal nCellNo As Short, _
                        Optional ByVal bRvsPDSScan As Boolean = False) As Integer
        Get
            Dim nPos2nd As Integer

            Select Case mobjScan.SensorType(nScanNo)
                Case clsScan.enuSensorType.OS, clsScan.enuSensorType.ELF, _
                    clsScan.enuSensorType.ELFCalib, clsScan.enuSensorType.ELFCntct
                    ' The end is the first position moved by the channel's rounded inspection
                    ' length in the scan direction. For example, first 1000 with length 2999.6
                    ' gives 4000 ascending and -2000 descending.
                    Select Case mobjScan.ScanDir(nScanNo)
                        Case clsScan.enuLineDir.Ascending
                            nPos2nd = CInt(mobjJudgment.FirstLine.GetItem(nScanNo, nADChNo, nCellNo).Crrcted1stPos + _
                                          System.Math.Round(mobjWork.InspLenByAD(nADChNo), MidpointRounding.AwayFromZero))
                        Case clsScan.enuLineDir.Descending
                            nPos2nd = CInt(mobjJudgment.FirstLine.GetItem(nScanNo, nADChNo, nCellNo).Crrcted1stPos - _
                                          System.Math.Round(mobjWork.InspLenByAD(nADChNo), MidpointRounding.AwayFromZero))
                    End Select
                Case clsScan.enuSensorType.PDS
                    Dim nIdxNGPos As Integer
                    Dim nSensorOffset As Integer
                    With mobjJudgment.NGPos
                        nIdxNGPos = .IdxBySenNo(nADChNo)
                        nSensorOffset = .NGPosDB(nIdxNGPos).SensorOffset
                    End With
                    ' For PDS this mirrors FirstLinePos: ascending adds the cross length and
                    ' descending does not. Either way, the first and last positions are one cross
                    ' length apart.
                    Select Case mobjScan.ScanDir(nScanNo)
                        Case clsScan.enuLineDir.Ascending
                            nPos2nd = (mobjJudgment.NGPos.StartOffset(nCellNo, IIf(bRvsPDSScan, 1, 0)) - nSensorOffset)
                            nPos2nd = CInt(nPos2nd + System.Math.Round(mobjWork.CrosLen, MidpointRounding.AwayFromZero))
                        Case clsScan.enuLineDir.Descending
                            nPos2nd = (mobjJudgment.NGPos.StartOffset(nCellNo, IIf(bRvsPDSScan, 1, 0)) - nSensorOffset)
                    End Select
            End Select

            Return nPos2nd
        End Get
    End Property

    ''' <summary>
    ''' AD-CHの検査長さと表面開始点から裏開始点（表面終了点)値を求めます(Get)
    ''' </summary>
    ''' <param name="nScanNo">捜査No.</param>
    ''' <param name="nADNo">A/D-ch.No</param>
    ''' <param name="n1stLinePos">表面開始点(μm)</param>
    ''' <returns>裏開始点(μm)(ERROR時:0)</returns>
    Public ReadOnly Property LastLinePosWith1stLinePosByAD(ByVal nScanNo As Short, _
            ByVal nADNo As Short, ByVal n1stLinePos As Integer) As Integer
        Get
            Dim nLastLinePos As Integer

            ' A scan direction other than the two handled here returns 0.
            Select Case mobjScan.ScanDir(nScanNo)
                Case clsScan.enuLineDir.Ascending
                    nLastLinePos = CInt(n1stLinePos + System.Math.Round(mobjWork.InspLenByAD(nADNo), MidpointRounding.AwayFromZero))
                Case clsScan.enuLineDir.Descending
                    nLastLinePos = CInt(n1stLinePos - System.Math.Round(mobjWork.InspLenByAD(nADNo), MidpointRounding.AwayFromZero))
            End Select

            Return nLastLinePos
        End Get
    End Property

    ''' <summary>
    ''' 裏開始点（表面終了点)インデックスを返します(Get)
    ''' </summary>
    ''' <param name="nScanNo">捜査No.</param>
    ''' <param name="nADChNo">AD-CH.No</param>
    ''' <param name="nCellNo">セル.No</param>
    ''' <value>捜査No.(ノン・コンタクトOS,ELFのScan1なら0),A/D-ch.No(0～),セル.No(0～)</value>
    ''' <returns>裏開始点インデックス</returns>
    Public ReadOnly Property LastLineIdx(ByVal nScanNo As Short, _
                        ByVal nADChNo As Short, ByVal nCellNo As Short) As Integer
        Get
            Dim nIdx2nd As Integer

            ' Uses LastLinePos with bRvsPDSScan left at False, so a PDS scan always reads column 0
            ' of the start offsets.
            nIdx2nd = LastLinePos(nScanNo, nADChNo, nCellNo)
            nIdx2nd = CInt(System.Math.Round(nIdx2nd / SamplingPitch(nScanNo), MidpointRounding.AwayFromZero))

            Return nIdx2nd
        End Get
    End Property

    ''' <summary>前回閲覧または保存・名前を付けて保存したレシピと
    ''' カレントパスのレシピが変わればTrueを返します(Get)</summary>
    Public ReadOnly Property DidRecipeGetChanged() As Boolean
        Get

            ' Read A and then read B: prev is A and cur is B, so this is True. Saving B again sets
            ' prev to B, so it becomes False. A copy save changes neither path.
            If Not (mstrCurPath = mstrPrevPath) Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    ''' <summary>スキャンタイプ別文字列を返します(Get/Set)</summary>
    Public Property ScanTypeName(ByVal nIdx As Integer) As String
        Get
            ' The index follows enuSensorType order and only 0 to 4 exist. Any other index raises
            ' an out-of-range error.
            Return mstrScanTypeName(nIdx)
        End Get
        Set(ByVal Value As String)
            mstrScanTypeName(nIdx) = Value
        End Set
    End Property

    ''' <summary>重複データ除去が設定されていればTrueを返します(Get)</summary>
    Public ReadOnly Property UseElimRedundant() As Boolean
        Get
            ' Both conditions are needed: the line must be a data line and the redundancy filter
            ' must be turned on.
            If Work.KindOfLine = clsWork.enuKindOfLine.DataLine AndAlso Judgment.ElimRedundant.Used Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>OSスキャンを含むレシピならばTrueを返します(Get)</summary>
    Public ReadOnly Property IsNonContactRcp() As Boolean
        Get
            ' Indexes the scan part's default member by the OS sensor type and tests whether the
            ' value is positive.
            Return CBool(IIf(0 < mobjScan(clsScan.enuSensorType.OS), True, False))
        End Get
    End Property

    ''' <summary>ELFスキャンを含むレシピならばTrueを返します(Get)</summary>
    Public ReadOnly Property IsContactRcp() As Boolean
        Get
            Return CBool(IIf(0 < mobjScan.NoOfELFScans, True, False))
        End Get
    End Property

    ''' <summary>
    ''' セルNo./AD-CH.No.に対応する捜査No.が存在すればTrueを返します
    ''' </summary>
    ''' <param name="nCellNo">セル.No(0～)</param>
    ''' <param name="nADChNo">AD-CH.No</param>
    ''' <param name="nScanNo">捜査No.</param>
    ''' <returns>判定結果</returns>
    ''' <remarks>捜査No.は引数で戻すため変数宣言して渡す</remarks>
    Public Function ExistCombination(ByVal nCellNo As Short, ByVal nADChNo As Short, _
                    ByRef nScanNo As Short) As Boolean
        Dim bRet As Boolean = False

        ' The scan part is asked only when the judgment part's default member returns true for
        ' this channel. Otherwise nScanNo is left as the caller passed it.
        If mobjJudgment(nADChNo) Then
            bRet = mobjScan.ExistCombination(nCellNo, nADChNo, nScanNo)
        End If
        Return bRet
    End Function

#End Region

#End Region

#Region "レシピデータの入出力"

    Protected Overrides Sub OnNew()
        On Error GoTo ErrHnd

        ' クラスレベル変数の代入
        mnVersion = conVer
        ' These resets, together with the empty paths, make a fresh object count as not valid
        ' until MakeNewRecipe or a successful read.
        mbValid = False
        mbModified = False
        mbNewKensaData = False
        mstrCurPath = ""
        mstrPrevPath = ""

        ' このクラスで使用する定数情報の生成
        LoadSettings()

        ' クラスオブジェクトの生成
        mobjHeader = New clsHeader(AppPath, LogPathAtNew)
        ' Parts are built in file order. The judgment must come after the work part, because
        ' Initialize hands it that same work object to share.
        mobjWork = New clsWork(AppPath, LogPathAtNew)
        mobjMeasurement = New clsMeasurement(AppPath, LogPathAtNew)
        mobjScan = New clsScan(AppPath, LogPathAtNew)
        mobjJudgment = New clsJudgment(AppPath, LogPathAtNew)
        mobjJudgment.Initialize(mobjWork)
        mobjUserIF = New clsUserIF(AppPath, LogPathAtNew)
        mobjCalcThSts = New clsCalcThSts(AppPath, LogPathAtNew)
        mobjTplRcp = New clsTplRcp(AppPath, LogPathAtNew)

        Exit Sub

ErrHnd:
        ' An error here leaves any parts after the failing step uncreated, which the property
        ' getters would then find as Nothing.
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".OnNew[" & CStr(Err.Number) & "]" & Err.Description, My.Application.Info.Title)

    End Sub

    ''' <summary>新しいレシピを作成します</summary>
    ''' <param name="strWorkName">作業名</param>
    ''' <param name="nCells">セル数</param>
    ''' <param name="nRows">段数</param>
    ''' <param name="nSensors">センサー数</param>
    ''' <param name="nLines">ライン数</param>
    ''' <param name="nCrossLines">クロスライン数</param>
    ''' <param name="dPitch">セルピッチ(mm)</param>
    ''' <param name="dCrossPitch">クロスピッチ(mm)</param>
    Public Overrides Sub MakeNewRecipe(ByRef strWorkName As String, _
                                            ByVal nCells As Short, _
                                            ByVal nRows As Short, _
                                            ByVal nSensors As Short, _
                                            ByVal nLines As Integer, _
                                            ByVal nCrossLines As Integer, _
                                            ByVal dPitch As Double, _
                                            ByVal dCrossPitch As Double)
        ' The recipe is marked valid and new, and both paths are cleared, so CurrentFileTitle
        ' returns the work name until the recipe is saved.
        On Error GoTo ErrHnd

        ' クラスレベル変数の代入
        mbValid = True
        mbModified = False
        mbNewKensaData = True
        mstrCurPath = ""
        mstrPrevPath = ""

        ' Every part builds its own defaults from the same sizes and pitches, so all eight parts
        ' start with matching cell and line counts.
        mobjHeader.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjWork.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjMeasurement.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjScan.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjJudgment.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjUserIF.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjCalcThSts.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        mobjTplRcp.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)

        Exit Sub

ErrHnd:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".Initialize[" & CStr(Err.Number) & "]" & Err.Description, My.Application.Info.Title)

    End Sub

    ''' <summary>
    ''' ファイルに保存します
    ''' </summary>
    ''' <param name="strFile">保存するファイル名</param>
    ''' <param name="bAsCopy">コピーなら真</param>
    ''' <returns>False:失敗</returns>
    ''' <remarks>コピーの場合はカレントパスを更新しません</remarks>
    Public Function WriteToFile(ByRef strFile As String, _
                Optional ByVal bAsCopy As Boolean = False) As Boolean
        On Error GoTo ErrHnd

        Dim bRet As Boolean = False
        ' Numbers go into the file with a period whatever the thread's culture, whose decimal
        ' comma would split a field; the readers below read them the same way.
        Dim oCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' The old culture is saved first so that both the normal path and ErrHnd can put it back.
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture

        Using fp As New System.IO.StreamWriter(strFile)
            ' Writes conVer, not mnVersion, because WriteTo always lays out the sections in the
            ' newest order.
            fp.WriteLine("Version,{0}", conVer)
            bRet = WriteTo(fp)
        End Using
        Threading.Thread.CurrentThread.CurrentCulture = oCulture

        ' A copy save leaves the paths and the new-data flag alone, so the recipe still refers to
        ' its original file.
        If Not bAsCopy Then
            mstrPrevPath = mstrCurPath
            mstrCurPath = strFile
            NewKensaData = False
        End If

        Return bRet

ErrHnd:
        ' The culture must be restored here too, or an error would leave the thread formatting
        ' numbers invariantly.
        Threading.Thread.CurrentThread.CurrentCulture = oCulture
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".WriteToFile[" & CStr(Err.Number) & "]" & Err.Description, My.Application.Info.Title)

        Return bRet

    End Function

    ''' <summary>
    ''' ファイルから読み込みます
    ''' </summary>
    ''' <param name="strFile">読み込むファイル名</param>
    ''' <returns>False:失敗</returns>
    ''' <remarks>読めないファイルではCannotReadRecipeを、読めばOnReadRecipeを発生します</remarks>
    Public Function ReadFromFile(ByRef strFile As String) As Boolean
        On Error GoTo ErrHnd

        Dim bRet As Boolean = False
        Dim strData As String
        Dim oCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

        ' A missing file raises CannotReadRecipe and returns without raising OnReadRecipe.
        If Not System.IO.File.Exists(strFile) Then
            RaiseEvent CannotReadRecipe()
            Return bRet
        End If

        ' The whole file is read into memory and closed before parsing, so the parsing steps below
        ' work on a string rather than on the open file.
        Using fp As New System.IO.StreamReader(strFile)
            strData = fp.ReadToEnd()
        End Using

        ' The version line is read as PeekHeader reads it, then every part in file order.
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Using tfp As New System.IO.StringReader(strData)
            ' The first line is "Version,n", and its second field becomes mnVersion. For example,
            ' "Version,1026" gives 1026.
            mnVersion = CInt(Split(tfp.ReadLine(), ",")(1))
            bRet = ReadFrom(tfp, mnVersion)
        End Using
        Threading.Thread.CurrentThread.CurrentCulture = oCulture

        ' The paths move only on success, so a failed read keeps the previous file as current.
        If bRet Then
            mstrPrevPath = mstrCurPath
            mstrCurPath = strFile
        End If
        RaiseEvent OnReadRecipe(bRet)

        Return bRet

ErrHnd:
        Threading.Thread.CurrentThread.CurrentCulture = oCulture
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ReadFromFile[" & CStr(Err.Number) & "]" & Err.Description, My.Application.Info.Title)
        ' An error raises only CannotReadRecipe, and the method returns False.
        RaiseEvent CannotReadRecipe()

        Return False

    End Function

    ''' <summary>
    ''' ヘッダー情報を読み込み、文字列にまとめて戻します
    ''' </summary>
    ''' <param name="strFile">ファイル名</param>
    ''' <returns>文字列(失敗ならNothing)</returns>
    Public Function PeekHeader(ByRef strFile As String) As String
        On Error GoTo ErrHnd

        Dim nVersion As Integer

        ' テンポラリオブジェクトの生成
        Dim objHeader As New clsHeader(AppPath, LogPathAtNew)
        ' Temporary parts are used so that peeking never disturbs this recipe's own data.
        Dim objWork As New clsWork(AppPath, LogPathAtNew)
        Dim strData As String = ""
        Dim strLine As String = Nothing
        Dim oCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

        ' A missing file returns Nothing, which is the initial value of strLine.
        If Not System.IO.File.Exists(strFile) Then
            Return strLine
        End If

        Using fp As New System.IO.StreamReader(strFile)
            strData = fp.ReadToEnd()
        End Using

        ' テキストファイルの内容を一行ずつ取り出す
        Dim tfp As New System.IO.StringReader(strData)
        Dim strTmp() As String
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Using tfp
            strTmp = Split(tfp.ReadLine(), ",")
            nVersion = CInt(strTmp(1))
            ' Only the header and work sections are parsed. This works because those two come
            ' first in every file version.
            objHeader.ReadFrom(tfp, nVersion)
            objWork.ReadFrom(tfp, nVersion)
        End Using
        Threading.Thread.CurrentThread.CurrentCulture = oCulture

        ' 文字列の作成
        strLine = String.Format("{0},{1},{2},{3},{4}", _
                        System.IO.Path.GetFileName(strFile), _
                        objHeader.WorkName, _
                        objWork.NoOfCells, _
                        objWork.KindOfLine.ToString, _
                        objHeader.WorkRemark)

        ' The result has five comma-separated fields: file name, work name, cell count, kind of
        ' line and remark. For example: "a.rcp,WORK1,4,DataLine,note".
        objHeader.Dispose()
        objWork.Dispose()

        Return strLine

ErrHnd:
        Threading.Thread.CurrentThread.CurrentCulture = oCulture
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".PeekHeader[" & CStr(Err.Number) & "]" & Err.Description, My.Application.Info.Title)

        Return strLine

    End Function

    ''' <summary>
    ''' ヘッダー,作業情報とCalcThSts情報を読み込みます
    ''' </summary>
    ''' <param name="strFile">ファイル名</param>
    ''' <returns>CalcThStsクラスオブジェクト(失敗ならNothing)</returns>
    Public Function PeekCalcThSts(ByRef strFile As String) As clsCalcThSts
        On Error GoTo ErrHnd

        Dim nVersion As Integer

        ' テンポラリオブジェクトの生成
        Dim objHeader As New clsHeader(AppPath, LogPathAtNew)
        ' The temporary header and work objects are read only to move the reader past their
        ' sections.
        Dim objWork As New clsWork(AppPath, LogPathAtNew)
        Dim objCalcThSts As New clsCalcThSts(AppPath, LogPathAtNew)
        Dim strData As String = ""
        Dim oCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

        If Not System.IO.File.Exists(strFile) Then
            Return Nothing
        End If

        Using fp As New System.IO.StreamReader(strFile)
            strData = fp.ReadToEnd()
        End Using

        ' テキストファイルの内容を一行ずつ取り出す
        PeekCalcThSts = Nothing
        ' PeekCalcThSts is preset to Nothing, so a file older than 1008 returns Nothing.
        Dim tfp As New System.IO.StringReader(strData)
        Dim strTmp() As String
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Using tfp
            strTmp = Split(tfp.ReadLine, ",")
            nVersion = CInt(strTmp(1))
            objHeader.ReadFrom(tfp, nVersion)
            objWork.ReadFrom(tfp, nVersion)
            ' Only from version 1008 does CalcThSts follow the work section directly. In older
            ' files it comes after the user interface section, which this peek does not reach.
            If 1008 <= nVersion Then
                objCalcThSts.ReadFrom(tfp, nVersion)
                PeekCalcThSts = objCalcThSts
            End If
        End Using
        Threading.Thread.CurrentThread.CurrentCulture = oCulture

        objHeader.Dispose()
        objWork.Dispose()
        ' The CalcThSts object is disposed only when it is not returned. A returned object belongs
        ' to the caller.
        If PeekCalcThSts Is Nothing Then
            objCalcThSts.Dispose()
        End If

        Return PeekCalcThSts

ErrHnd:
        Threading.Thread.CurrentThread.CurrentCulture = oCulture
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".PeekCalcThSts[" & CStr(Err.Number) & "]" & Err.Description, My.Application.Info.Title)

        Return PeekCalcThSts

    End Function

#End Region

#Region "設定値の保存・復元"

    Protected Overrides Sub LoadSettings()
        On Error GoTo ErrHnd

        Dim strFilePath As String = ""
        Dim strSection As String = ""

        ' Ｉｎｉファイルのパスセット
        strFilePath = AppPathWithBS & IniFileName

        ' スキャンタイプ別文字列のロード
        strSection = "DISP"
        ' Each name falls back to the built-in default when Recipe.ini or its key is missing. The
        ' array order matches enuSensorType.
        mstrScanTypeName(0) = LoadINIstr(strFilePath, strSection, "SenTypeName0", "O/S")
        mstrScanTypeName(1) = LoadINIstr(strFilePath, strSection, "SenTypeName1", "NgPos")
        mstrScanTypeName(2) = LoadINIstr(strFilePath, strSection, "SenTypeName2", "ELF")
        mstrScanTypeName(3) = LoadINIstr(strFilePath, strSection, "SenTypeName3", "Calibration")
        mstrScanTypeName(4) = LoadINIstr(strFilePath, strSection, "SenTypeName4", "Contact")

        Exit Sub

ErrHnd:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".LoadSettings[" & CStr(Err.Number) & "]" & Err.Description, "Error")

    End Sub

    Protected Overrides Sub SaveSettings()
        On Error GoTo ErrHnd

        Dim strFilePath As String = ""
        Dim strBuf As New System.Text.StringBuilder(5120)

        ' Ｉｎｉファイルのパスセット
        strFilePath = AppPathWithBS & IniFileName

        ' ファイルが存在する場合は削除
        If System.IO.File.Exists(strFilePath) Then
            ' Deleting the file first means that after saving, Recipe.ini holds only the DISP
            ' section written below.
            System.IO.File.Delete(strFilePath)
        End If

        strBuf.Clear()

        ' スキャンタイプ別文字列の保存
        strBuf.Append("SenTypeName0=" _
            & mstrScanTypeName(0) & vbNullChar)
        ' Each "key=value" pair ends with a null character. The extra null appended at the end
        ' marks the end of the whole section block.
        strBuf.Append("SenTypeName1=" _
            & mstrScanTypeName(1) & vbNullChar)
        strBuf.Append("SenTypeName2=" _
            & mstrScanTypeName(2) & vbNullChar)
        strBuf.Append("SenTypeName3=" _
            & mstrScanTypeName(3) & vbNullChar)
        strBuf.Append("SenTypeName4=" _
            & mstrScanTypeName(4) & vbNullChar)

        ' ブロックの終端を書込み
        strBuf.Append(vbNullChar)
        ' Writes all five scan type names in one call.
        SaveINISection(strFilePath, "DISP", strBuf.ToString)

        Exit Sub

ErrHnd:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".SaveSettings[" & CStr(Err.Number) & "]" & Err.Description, "Error")

    End Sub

    ''' <summary>変更された設定値をファイルへ保存します</summary>
    Public Sub SaveSettingsToFile()
        ' Public wrapper so that callers outside the class hierarchy can persist the display
        ' names.
        SaveSettings()
    End Sub

    ''' <summary>表示用設定値をファイルから読み込みます</summary>
    Public Sub LoadSettingsFromFile()
        ' Public wrapper that reloads the display names from Recipe.ini, replacing any values set
        ' through ScanTypeName.
        LoadSettings()
    End Sub

#End Region

#Region "レシピクラスが持っているクラスへのアクセス(応用)"

    ''' <summary>
    ''' Builds a list label with the 1-based scan number padded to three digits. It returns "" for
    ''' an invalid recipe.
    ''' </summary>
    Public ReadOnly Property ScanNameWithNo(ByVal nScanNo As Short) As String
        Get
            Dim strName As String = ""
            Dim senType As clsScan.enuSensorType
            Dim nCtrlNo As Short

            If Not mbValid Then
                Return strName
            End If

            senType = mobjScan.SensorType(nScanNo)
            nCtrlNo = 0
            Select Case senType
                Case clsScan.enuSensorType.PDS
                    ' Looks only at controller 0. If it has cells, the label uses the name of its
                    ' first cell.
                    If 0 < mobjScan.NoOfCells(nScanNo, nCtrlNo) Then
                        strName = String.Format("{0:000} : {1}", _
                                        nScanNo + 1, mobjWork.CellName(mobjScan.CellNo(nScanNo, nCtrlNo, 0)))
                    Else
                        ' Otherwise the label is the type name plus the 1-based order of this scan
                        ' among scans of its type. For example, the second ELF scan at index 2
                        ' gives "003 : ELF2".
                        strName = String.Format("{0:000} : {1}{2}", _
                                        nScanNo + 1, mstrScanTypeName(senType), _
                                        mobjScan.GetSensorTypeOrder(nScanNo) + 1)
                    End If

                Case clsScan.enuSensorType.OS, clsScan.enuSensorType.ELF, _
                      clsScan.enuSensorType.ELFCalib, clsScan.enuSensorType.ELFCntct
                    strName = String.Format("{0:000} : {1}{2}", _
                                        nScanNo + 1, mstrScanTypeName(senType), _
                                        mobjScan.GetSensorTypeOrder(nScanNo) + 1)
            End Select

            Return strName

        End Get
    End Property

    ''' <summary>
    ''' データコピー可能か否かを返します。
    ''' </summary>
    ''' <param name="nFromCellNo">[元]Cell.No(0～)</param>
    ''' <param name="nFromADChNo">[元]AD-CH.No(0～)</param>
    ''' <param name="nToCellNo">[先]Cell.No(0～)</param>
    ''' <param name="nToADChNo">[先]AD-CH.No(0～)</param>
    ''' <param name="nTolerance">公差</param>
    ''' <returns>判定結果</returns>
    Public Function CanCopyAndPaste(ByVal nFromCellNo As Short, _
                        ByVal nFromADChNo As Short, _
                        ByVal nToCellNo As Short, _
                        ByVal nToADChNo As Short, _
                        ByVal nTolerance As Integer) As Boolean

        ' ローカル変数
        Dim nWaveLen As Integer
        ' A single scan number is shared. The source lookup fills it, the wave length is taken
        ' from it, and then the destination lookup overwrites it.
        Dim nScanNo As Short
        Dim nFrom1st As Integer
        Dim nFrom2nd As Integer
        Dim nTo1st As Integer
        Dim nTo2nd As Integer

        On Error GoTo ErrHandle

        ' Any path that reaches Exit Function without a Return, or ends in ErrHandle, returns this
        ' False.
        CanCopyAndPaste = False
        If ExistCombination(nFromCellNo, nFromADChNo, nScanNo) Then
            ' Both lookups use FirstLinePos and LastLinePos without bRvsPDSScan, so PDS positions
            ' come from column 0.
            nFrom1st = FirstLinePos(nScanNo, nFromADChNo, nFromCellNo)
            nFrom2nd = LastLinePos(nScanNo, nFromADChNo, nFromCellNo)
        Else
            Exit Function
        End If
        ' The wave runs from 0 up to the sampled length of the source's scan. Both ranges are
        ' tested against this same length.
        nWaveLen = SamplingLength(nScanNo)
        If ExistCombination(nToCellNo, nToADChNo, nScanNo) Then
            nTo1st = FirstLinePos(nScanNo, nToADChNo, nToCellNo)
            nTo2nd = LastLinePos(nScanNo, nToADChNo, nToCellNo)
        Else
            Exit Function
        End If

        ' ここから判定
        If IsInWave(nFrom1st, nWaveLen) Then
            ' When both ends of both ranges lie inside the wave, the copy is allowed. When one end
            ' lies outside, the opposite ends must agree within the tolerance.
            If IsInWave(nFrom2nd, nWaveLen) Then
                If IsInWave(nTo1st, nWaveLen) Then
                    If IsInWave(nTo2nd, nWaveLen) Then
                        Return True
                    ElseIf System.Math.Abs(nFrom2nd - nTo2nd) <= nTolerance Then
                        Return True
                    Else
                        Return False
                    End If
                ElseIf IsInWave(nTo2nd, nWaveLen) Then
                    If System.Math.Abs(nFrom1st - nTo1st) <= nTolerance Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            ElseIf IsInWave(nTo1st, nWaveLen) Then
                ' For example, with a wave of 10000 and tolerance 300: from 1000..12000 and to
                ' 1200..11000 gives |12000 - 11000| = 1000, which is more than 300, so the result
                ' is False.
                If System.Math.Abs(nFrom2nd - nTo2nd) <= nTolerance Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        ElseIf IsInWave(nFrom2nd, nWaveLen) Then
            ' If the source's first end is outside, its second end is inside, and the
            ' destination's second end is outside, no Return is reached and the result is False.
            If IsInWave(nTo2nd, nWaveLen) Then
                If System.Math.Abs(nFrom1st - nTo1st) <= nTolerance Then
                    Return True
                Else
                    Return False
                End If
            End If
        Else
            Return False
        End If

        Exit Function

ErrHandle:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".CanCopyAndPaste[" & CStr(Err.Number) & "]" & Err.Description, My.Application.Info.Title)
    End Function

    ''' <summary>
    ''' 位置がウェーブ内にあるか否かを返します。
    ''' </summary>
    ''' <param name="nLocation">位置</param>
    ''' <param name="nWaveLen">ウェーブ長</param>
    ''' <returns><p>真：位置はウェーブ内</p>
    ''' <p>偽：位置はウェーブ内にない</p></returns>
    Private Function IsInWave(ByVal nLocation As Integer, ByVal nWaveLen As Integer) As Boolean
        ' The range is half-open: a location equal to the wave length counts as outside, and a
        ' negative one does too.
        If 0 <= nLocation AndAlso nLocation < nWaveLen Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' テンプレート登録
    ''' </summary>
    ''' <param name="objSrc">元データオブジェクト</param>
    ''' <param name="objEnvVars">環境クラスオブジェクト</param>
    ''' <param name="bSetMask">マスク設定有無</param>
    ''' <param name="nMaskLength">マスク長さ(μm)</param>
    ''' <param name="objScan">SCANクラスオブジェクト</param>
    Public Sub ImportTemplateData(ByRef objSrc As clsRecipe, _
        ByVal objEnvVars As clsEnvVars, ByVal bSetMask As Boolean, ByRef nMaskLength() As Integer, ByRef objScan As clsScan)
        On Error GoTo ErrHnd

        ' The header, work and scan parts stay this recipe's own. Everything else is replaced by
        ' clones from the template.
        mnVersion = objSrc.FileVer
        mobjMeasurement = objSrc.Measurement.Clone()        ' インスタンスの変更があるため
        ' This must run after the measurement clone is in place, because it writes ADDataLen into
        ' mobjMeasurement using this environment's MPX.
        UpdateOptimalBlkLen(objEnvVars)
        mobjJudgment = objSrc.Judgment.Clone()              ' インスタンスの変更があるため
        ' The cloned judgment still points at the source's work object, so it is linked back to
        ' this recipe's work.
        mobjJudgment.Work = mobjWork                        ' 参照の付け替え
        ' Adjustments are copied for this recipe's cell count, not the template's.
        mobjJudgment.Adjst1st.ImportData(objSrc.Judgment.Adjst1st, mobjWork.NoOfCells)  ' インスタンス別構成のため
        mobjUserIF = objSrc.mobjUserIF.Clone()              ' インスタンスの変更があるため
        mobjCalcThSts = objSrc.CalcThSts.Clone()            ' インスタンスの変更があるため
        ' Pattern information is imported with the given mask settings, and the AD channel usage
        ' is then forced from objScan. Both steps act on the judgment clone made above.
        mobjTplRcp = objSrc.TplRcp.Clone()

        ' PATTERN INFORMATIONの取り込み
        mobjJudgment.ptnInfo.ImportData(objSrc.Judgment.ptnInfo, objEnvVars, bSetMask, nMaskLength, objScan)
        ' JUDGMENTクラス強制設定
        mobjJudgment.SetUseOfADCh(objScan)

        Exit Sub

ErrHnd:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ImportTemplateData[" & CStr(Err.Number) & "]" & Err.Description, My.Application.Info.Title)

    End Sub

    ''' <summary>
    ''' セルの数を変更し不要な項目をクリアします
    ''' </summary>
    ''' <param name="nCells">セル数</param>
    Public Sub ChangeNoOfCells(ByVal nCells As Short)
        On Error GoTo ErrHnd

        Dim nCell As Short
        ' クラスレベル変数の代入
        Dim nNoOfCells As Short = CShort(mobjWork.NoOfCells)

        ' The old count is captured before assigning, so the loops below still know which cells to
        ' remove.
        mobjWork.NoOfCells = nCells
        If nCells < nNoOfCells Then
            With mobjScan
                ' Shrinking from 6 to 4 cells deletes cells 4 and 5, first from the scan part and
                ' then from the first line table.
                For nCell = nCells To nNoOfCells - 1
                    .DelCells(nCell)
                Next
            End With
        End If
        If nCells < nNoOfCells Then
            With mobjJudgment.FirstLine
                For nCell = nCells To nNoOfCells - 1
                    .DelCells(nCell)
                Next
            End With
        End If
        ' Adjustment and NG position tables are resized on every call, whether the count grows or
        ' shrinks.
        mobjJudgment.Adjst1st.ModifyNoOfCells(nCells)
        mobjJudgment.NGPos.ModifyNoOfCells(nCells)
        If nCells <= nNoOfCells Then
            With mobjJudgment.ptnInfo
                ' Runs after the scan has lost its cells, so patterns are pruned against the
                ' reduced scan. It also runs when the count is unchanged.
                .DelUnnecessaryOne(mobjScan)
            End With
        End If

        Exit Sub

ErrHnd:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ChangeNoOfCells[" & CStr(Err.Number) & "]" & Err.Description, My.Application.Info.Title)

    End Sub

    ' =======================================================================

    ''' <summary>
    ''' 指定されたファイルからオブジェクトを復元します
    ''' </summary>
    ''' <param name="tfp">目的のファイルストリーム</param>
    ''' <param name="nVersion">読み込むファイルのバージョン</param>
    ''' <returns>False:失敗</returns>
    Friend Overrides Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo ErrHnd

        ' The base class reads its own data first, so the parts must be read in the exact order
        ' WriteTo wrote them.
        MyBase.ReadFrom(tfp, nVersion)

        ' クラスオブジェクトの読込
        Dim bRetHdr As Boolean = mobjHeader.ReadFrom(tfp, nVersion)
        Dim bRetWork As Boolean = mobjWork.ReadFrom(tfp, nVersion)
        Dim bRetCalcThSts As Boolean
        ' Files of version 1008 or later hold CalcThSts right after the work section. Older files
        ' hold it after the user interface section, which is read further below.
        If 1008 <= nVersion Then
            bRetCalcThSts = mobjCalcThSts.ReadFrom(tfp, nVersion)
        End If
        Dim bRetMs As Boolean = mobjMeasurement.ReadFrom(tfp, nVersion)
        Dim bRetSc As Boolean = mobjScan.ReadFrom(tfp, nVersion)
        Dim bRetJd As Boolean = mobjJudgment.ReadFrom(tfp, nVersion)
        Dim bRetUif As Boolean = mobjUserIF.ReadFrom(tfp, nVersion)
        If nVersion < 1008 Then
            bRetCalcThSts = mobjCalcThSts.ReadFrom(tfp, nVersion)
        End If
        Dim bRetTpl As Boolean = mobjTplRcp.ReadFrom(tfp, nVersion)

        ' The parts' flags are combined with And, so a failure in any single part makes the whole
        ' read return False.
        Return bRetHdr And bRetWork And bRetMs And bRetSc And _
            bRetJd And bRetUif And bRetCalcThSts And bRetTpl

ErrHnd:
        ' Errors return False after the message. Parts read before the error keep their new
        ' values.
        ReadFrom = False
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ReadFrom[" & CStr(Err.Number) & "]" & Err.Description, My.Application.Info.Title)
    End Function

    ''' <summary>オブジェクトを指定されたファイルへ保存します</summary>
    ''' <param name="sw">目的のファイルストリーム</param>
    ''' <returns>False:失敗</returns>
    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        On Error GoTo ErrHnd

        ' Writes the base data first, then the parts in the same order as the 1008+ branch of
        ' ReadFrom, matching the conVer version line.
        MyBase.WriteTo(sw)

        ' クラスオブジェクトの書込
        Dim bRetHdr As Boolean = mobjHeader.WriteTo(sw)
        Dim bRetWork As Boolean = mobjWork.WriteTo(sw)
        Dim bRetCalcThSts As Boolean = mobjCalcThSts.WriteTo(sw)
        Dim bRetMs As Boolean = mobjMeasurement.WriteTo(sw)
        Dim bRetSc As Boolean = mobjScan.WriteTo(sw)
        ' Pruning happens before the judgment is written, so saving also removes unneeded pattern
        ' entries from the recipe in memory.
        mobjJudgment.ptnInfo.DelUnnecessaryOne(mobjScan)
        Dim bRetJd As Boolean = mobjJudgment.WriteTo(sw)
        Dim bRetUif As Boolean = mobjUserIF.WriteTo(sw)
        Dim bRetTpl As Boolean = mobjTplRcp.WriteTo(sw)
        ' As in ReadFrom, a False from any part makes the whole save report failure.
        Return bRetHdr And bRetWork And bRetMs And bRetSc And _
                bRetJd And bRetUif And bRetCalcThSts And bRetTpl

ErrHnd:
        ' Errors return False after the message. The file may already hold the sections written
        ' before the error.
        WriteTo = False
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".WriteTo[" & CStr(Err.Number) & "]" & Err.Description, My.Application.Info.Title)

    End Function

    ' =======================================================================

    Protected Overrides Sub OnDispose()

        ' 基底クラスのプロパティをクリア
        MyBase.OnDispose()

        ' クラスレベル変数
        mbValid = False
        ' mstrPrevPath is left as it was. Only the current path and the flags are reset.
        mbModified = False
        mbNewKensaData = False
        mstrCurPath = ""

        ' クラスオブジェクトの削除
        mobjHeader.Dispose() : mobjHeader = Nothing
        ' Every part is disposed and released, so any property that goes through a part fails
        ' after disposal.
        mobjWork.Dispose() : mobjWork = Nothing
        mobjMeasurement.Dispose() : mobjMeasurement = Nothing
        mobjScan.Dispose() : mobjScan = Nothing
        mobjJudgment.Dispose() : mobjJudgment = Nothing
        mobjUserIF.Dispose() : mobjUserIF = Nothing
        mobjCalcThSts.Dispose() : mobjCalcThSts = Nothing
        mobjTplRcp.Dispose() : mobjTplRcp = Nothing

    End Sub

    ''' <summary>閉じるコマンド等によりレシピを閉じます</summary>
    ''' <remarks>OnDispose()処理は含まれていない</remarks>
    Public Sub CloseRecipe()
        ' クラスレベル変数
        mbValid = False
        ' The parts stay alive, but clearing mbValid makes the sampling and name properties return
        ' their fallback values. The empty path also makes IsTemplate False.
        mbModified = False
        mbNewKensaData = False
        mstrCurPath = ""
    End Sub

    ''' <summary>
    ''' The interface route returns the same deep-part clone as Clone, typed as Object.
    ''' </summary>
    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function

    Public Function Clone() As clsRecipe
        On Error GoTo ErrHnd

        ' MemberwiseClone copies fields by reference. The parts are replaced below, but the scan
        ' type name array and any event handlers stay shared with the source.
        Clone = CType(MemberwiseClone, clsRecipe)
        Clone.mobjHeader = mobjHeader.Clone
        Clone.mobjWork = mobjWork.Clone
        Clone.mobjMeasurement = mobjMeasurement.Clone
        Clone.mobjScan = mobjScan.Clone
        Clone.mobjJudgment = mobjJudgment.Clone
        ' The cloned judgment is linked to the cloned work, not to the source's work.
        Clone.mobjJudgment.Work = Clone.mobjWork
        Clone.mobjUserIF = mobjUserIF.Clone
        Clone.mobjCalcThSts = mobjCalcThSts.Clone
        Clone.mobjTplRcp = mobjTplRcp.Clone

        Exit Function

ErrHnd:
        ' An error here is shown and logged. The return value is whatever Clone held when the
        ' error was trapped.
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".Clone[" & CStr(Err.Number) & "]" & Err.Description, My.Application.Info.Title)
    End Function

#End Region

End Class
