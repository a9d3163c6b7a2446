' Holds one pattern, keyed by AD channel and cell, of per-line data: a bit word for each line,
' three correction sets of rising and falling edge thresholds for each line, and line positions
' copied from the linked clsWork. A pattern gets its size from MakeNewRecipe (directly or through
' ImportData) or from ReadFrom, and both need the work reference first, set through Initialize or
' Work. AdjustPatternDB later resizes it when the work's line count for the channel changes. The
' bit word carries mask, not-ATC, not-power and TMMask flags, read or written per line or as whole
' arrays. SetMask, SetMask4SameFreq and ImportDataSub can rewrite the mask bits at both ends from
' the line positions. ReadFrom and WriteTo exchange a CSV text form that compresses runs of
' identical lines with a repeat count, and Clone deep-copies the per-line arrays but shares the
' work reference.
Imports Foundation.clsUtility
Imports Foundation.clsMyMsgBox
Imports Foundation.clsMyClassBase
Imports Foundation.clsMyClassBase.enumLogLevel

'==========================================================================
'   クラス:  clsPattern
'   機能:    各ANGLEごとのパターン情報データ構造クラス
'   備考:
'==========================================================================
<Serializable()> _
Partial Public Class clsPattern : Inherits Foundation.clsMyClassBase
    Implements ICloneable, IComparable

    '== 列挙定数============================================================
    Public Class clsSortByCellNo : Implements IComparer
        '-------------------------------------------------------------------
        '　機能： ANGLEをセル番号、AD-ch#の順で比較する比較子クラス
        '　戻値： 等しいならば0、xよりyが大きい場合、xよりyが小さい場合、
        '　　　　　それぞれ、-1、+1を返す
        '　備考： 
        '-------------------------------------------------------------------
        Friend Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            ' Orders by cell number first and uses the AD channel only to break ties, the reverse
            ' of CompareTo below, which sorts by AD channel and then by cell; both cast with
            ' DirectCast, so an argument that is not a clsPattern raises InvalidCastException.
            Dim Result As Integer = DirectCast(x, clsPattern).CellNo.CompareTo(DirectCast(y, clsPattern).CellNo)
            If Result = 0 Then
                Result = DirectCast(x, clsPattern).ADChNo.CompareTo(DirectCast(y, clsPattern).ADChNo)
            End If
            ' Zero only when cell and AD channel both match.
            Return Result
        End Function
    End Class
    '== 定数================================================================
    Friend Const cfDfltTh As Single = 3.402823E+38F  'スレッショルドの未登録を示す最大値(書いて読み戻せる値)
    '== 変数================================================================
    Dim mnADChNo As Short           '対応するAD-ch#
    ''' <summary>
    ''' Returned by NoOfMaskLines' neighbours and compared by the sorters; it is written only here,
    ''' through CellNo, by MakeNewRecipe and by ReadFrom.
    ''' </summary>
    Dim mnCellNo As Short           'パターンのセル#
    ''' <summary>
    ''' The length of this array is the pattern's line count (NoOfLines), and MakeNewRecipe,
    ''' ReadFrom and AdjustPatternDB size the threshold line arrays to match it.
    ''' </summary>
    Dim mbitData() As Short         '各ラインのbit情報 (1=Mask, 2=NotATC, 4=NotPower, 8=TMMask)
    ''' <summary>
    ''' The outer index picks the correction set (0 to 2, since the constructor makes three) and the
    ''' inner index picks the line; a value of cfDfltTh marks a line with no registered threshold.
    ''' </summary>
    Dim mfUpwardTh()() As Single    '上昇エッジ検出スレッショルド (補正値1～3)(ライン)
    Dim mfDwnwardTh()() As Single   '下降エッジ検出スレッショルド (補正値1～3)(ライン)
    ''' <summary>
    ''' Supplies line counts, pattern-info indexes and line positions per AD channel; MakeNewRecipe,
    ''' ImportData, ReadFrom, CalcdxH, ResetdxH, AdjustPatternDB and CalcLineNoByOffset all
    ''' dereference it, so it must be set before any of them runs.
    ''' </summary>
    Dim mrefWork As clsWork         'ワーク情報の参照
#Region " ANGLE情報宣言 "
    Public Property ADChNo() As Short   '対応するAD-ch# (極性に関係なく六極に対してそれぞれ与えられるのAD-ch#)
        Get
            Return mnADChNo
        End Get
        Set(ByVal Value As Short)
            mnADChNo = Value
        End Set
    End Property

    Public Property CellNo() As Short   'パターンのセル#
        Get
            Return mnCellNo
        End Get
        Set(ByVal Value As Short)
            mnCellNo = Value
        End Set
    End Property

    Default Public Property UpwardTh(ByVal nTh As Integer, ByVal nLineNo As Integer) As Single
        '上昇エッジ検出スレッショルド
        Get
            Return (mfUpwardTh(nTh)(nLineNo))
        End Get
        Set(ByVal Value As Single)
            mfUpwardTh(nTh)(nLineNo) = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored array itself, not a copy, so writes through the result change this
    ''' pattern; the setter replaces one set's whole line array without checking its length against
    ''' NoOfLines.
    ''' </summary>
    Default Public Property UpwardTh(ByVal nTh As Integer) As Single()
        Get
            Return (mfUpwardTh(nTh))
        End Get
        Set(ByVal Value As Single())
            mfUpwardTh(nTh) = Value
        End Set
    End Property

    ''' <summary>
    ''' Passes the set's first element to CalcAverage together with nPos and nLen, both found by
    ''' integer division: nLen is a quarter of the line count and nPos is nLen plus half of nLen, so
    ''' 100 lines give nLen 25 and nPos 37, and fewer than 4 lines give 0 for both.
    ''' </summary>
    Public ReadOnly Property AvrgUpTh(ByVal nTh As Integer) As Single
        Get
            Dim nLen, nPos As Integer
            nLen = mfUpwardTh(nTh).Length \ 4
            nPos = nLen + nLen \ 2
            Return (CalcAverage(mfUpwardTh(nTh)(0), nPos, nLen))
        End Get
    End Property

    ''' <summary>
    ''' Unlike UpwardTh this is not the default property, so callers must name it.
    ''' </summary>
    Public Property DwnwardTh(ByVal nTh As Integer, ByVal nLineNo As Integer) As Single
        '下降エッジ検出スレッショルド
        Get
            Return (mfDwnwardTh(nTh)(nLineNo))
        End Get
        Set(ByVal Value As Single)
            mfDwnwardTh(nTh)(nLineNo) = Value
        End Set
    End Property

    ''' <summary>
    ''' Hands out the stored falling-edge array for one set, so changes made through it reach the
    ''' pattern.
    ''' </summary>
    Public Property DwnwardTh(ByVal nTh As Integer) As Single()
        Get
            Return (mfDwnwardTh(nTh))
        End Get
        Set(ByVal Value As Single())
            mfDwnwardTh(nTh) = Value
        End Set
    End Property

    ''' <summary>
    ''' Same nPos and nLen derivation as AvrgUpTh, applied to the falling-edge set.
    ''' </summary>
    Public ReadOnly Property AvrgDwnTh(ByVal nTh As Integer) As Single
        Get
            Dim nLen, nPos As Integer
            nLen = mfDwnwardTh(nTh).Length \ 4
            nPos = nLen + nLen \ 2
            Return (CalcAverage(mfDwnwardTh(nTh)(0), nPos, nLen))
        End Get
    End Property

    'マスク情報
    '   1=マスク、0=OK
    Public Property Mask(ByVal nLineNo As Integer) As Boolean
        Get
            ' Bit 1 is the mask flag; the setter ORs in or ANDs out only this bit, so the other
            ' flags in the word survive.
            Return (mbitData(nLineNo) And 1S) <> 0
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                mbitData(nLineNo) = mbitData(nLineNo) Or 1S
            Else
                mbitData(nLineNo) = mbitData(nLineNo) And (Not 1S)
            End If
        End Set
    End Property

    'マスク情報
    '   1=マスク、0=マスクしない
    Public Property Mask() As Byte()
        Get
            ' Builds a new array of 0 or 1 per line, so changing the result leaves the pattern
            ' untouched; changes must go back through the setter.
            Dim aryMask(UBound(mbitData)) As Byte
            For i As Integer = 0 To UBound(mbitData)
                aryMask(i) = CByte(mbitData(i) And 1S)
            Next i
            Return aryMask
        End Get
        Set(ByVal Value As Byte())
            ' Loops over this pattern's line count, not over Value's length: a shorter Value
            ' raises IndexOutOfRangeException after the earlier lines have already changed, and
            ' extra entries are ignored.
            For i As Integer = 0 To UBound(mbitData)
                If Value(i) <> 0 Then
                    mbitData(i) = mbitData(i) Or 1S
                Else
                    mbitData(i) = mbitData(i) And (Not 1S)
                End If
            Next i
        End Set
    End Property

    ''' <summary>
    ''' Keeps bits 1 and 4 together, so each entry is 0, 1, 4 or 5, and a nonzero entry means
    ''' masked, power-masked or both.
    ''' </summary>
    Public ReadOnly Property MaskOrNotPower() As Byte()
        Get
            Dim aryMask(UBound(mbitData)) As Byte
            For i As Integer = 0 To UBound(mbitData)
                aryMask(i) = CByte(mbitData(i) And 5S)
            Next i
            Return aryMask
        End Get
    End Property

    'ATC=<No Mask>情報
    '   1=<No Mask>、0=null
    Public Property NotATC(ByVal nLineNo As Integer) As Boolean
        Get
            ' Bit 2 holds the NotATC flag; a set bit means the line is excluded from ATC.
            Return (mbitData(nLineNo) And 2S) <> 0
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                mbitData(nLineNo) = mbitData(nLineNo) Or 2S
            Else
                mbitData(nLineNo) = mbitData(nLineNo) And (Not 2S)
            End If
        End Set
    End Property

    'ATC=<No Mask>情報
    '   1=<No Mask>、0=null
    Public Property NotATC() As Byte()
        Get
            ' Entries are 0 or 2, not 0 or 1, because the bit stays in place; callers should test
            ' for nonzero.
            Dim aryMask(UBound(mbitData)) As Byte
            For i As Integer = 0 To UBound(mbitData)
                aryMask(i) = CByte(mbitData(i) And 2S)
            Next i
            Return aryMask
        End Get
        Set(ByVal Value As Byte())
            For i As Integer = 0 To UBound(mbitData)
                If Value(i) <> 0 Then
                    mbitData(i) = mbitData(i) Or 2S
                Else
                    mbitData(i) = mbitData(i) And (Not 2S)
                End If
            Next i
        End Set
    End Property

    'ATC情報
    '   0以外=ATCするとき、0=ATCしないとき
    Public Property ATCInt() As Integer()
        Get
            ' And binds tighter than Xor, so this is (bits And 2) Xor 2: a line without the NotATC
            ' flag gives 2 and a flagged line gives 0, the inverse of NotATC.
            Dim aryMask(UBound(mbitData)) As Integer
            For i As Integer = 0 To UBound(mbitData)
                aryMask(i) = CByte(mbitData(i) And 2S Xor 2S)
            Next i
            Return aryMask
        End Get
        Set(ByVal Value As Integer())
            ' Works in the opposite sense to the NotATC setter: a nonzero entry clears bit 2 so
            ' the line takes part in ATC, and zero sets it.
            For i As Integer = 0 To UBound(mbitData)
                If Value(i) <> 0 Then
                    mbitData(i) = mbitData(i) And (Not 2S)
                Else
                    mbitData(i) = mbitData(i) Or 2S
                End If
            Next i
        End Set
    End Property

    'パワーマスク (パワー処理をしない) 情報
    '   1=パワーマスク、0=マスクしない
    Public Property NotPower(ByVal nLineNo As Integer) As Boolean
        Get
            ' Bit 4 holds the power-mask flag, independent of the plain mask bit 1.
            Return (mbitData(nLineNo) And 4S) <> 0
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                mbitData(nLineNo) = mbitData(nLineNo) Or 4S
            Else
                mbitData(nLineNo) = mbitData(nLineNo) And (Not 4S)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Entries are 0 or 4, the bit kept in place as in the other array getters.
    ''' </summary>
    Public Property NotPower() As Byte()
        Get
            Dim bytPower(UBound(mbitData)) As Byte
            For i As Integer = 0 To UBound(mbitData)
                bytPower(i) = CByte(mbitData(i) And 4S)
            Next i
            Return bytPower
        End Get
        Set(ByVal Value As Byte())
            For i As Integer = 0 To UBound(mbitData)
                If Value(i) <> 0 Then
                    mbitData(i) = mbitData(i) Or 4S
                Else
                    mbitData(i) = mbitData(i) And (Not 4S)
                End If
            Next i
        End Set
    End Property

    'C-ANGLEマスク機能
    '   1=参照する、0=参照しない
    Public Property TMMask(ByVal nLineNo As Integer) As Boolean
        Get
            ' Bit 8 holds the TMMask flag.
            Return (mbitData(nLineNo) And 8S) <> 0
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                mbitData(nLineNo) = mbitData(nLineNo) Or 8S
            Else
                mbitData(nLineNo) = mbitData(nLineNo) And (Not 8S)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Entries are 0 or 8; the setter treats any nonzero entry as set.
    ''' </summary>
    Public Property TMMask() As Byte()
        Get
            Dim bytPower(UBound(mbitData)) As Byte
            For i As Integer = 0 To UBound(mbitData)
                bytPower(i) = CByte(mbitData(i) And 8S)
            Next i
            Return bytPower
        End Get
        Set(ByVal Value As Byte())
            For i As Integer = 0 To UBound(mbitData)
                If Value(i) <> 0 Then
                    mbitData(i) = mbitData(i) Or 8S
                Else
                    mbitData(i) = mbitData(i) And (Not 8S)
                End If
            Next i
        End Set
    End Property

    'C-ANGLEマスク機能&マスク機能
    '   1=参照する、0=参照しない
    Public ReadOnly Property TMMaskMask(ByVal nLineNo As Integer) As Boolean
        Get
            ' 9 covers bits 1 and 8, so this is True when the line is masked, TMMask-flagged, or
            ' both.
            Return (mbitData(nLineNo) And 9S) <> 0
        End Get
    End Property

    ''' <summary>
    ''' Position of each line, which GetNearestdxHIdx needs in ascending order; MakeNewRecipe,
    ''' ReadFrom and ResetdxH copy it from the work's line positions, and CalcdxH scales it.
    ''' </summary>
    Dim mdxH() As Double     '各ラインの位置
    ''' <summary>
    ''' The getter returns the stored array and the setter stores the given array as is, with no
    ''' copy and no check of its length or order.
    ''' </summary>
    Public Property dxH() As Double()       '各ラインの位置

        Get
            Return mdxH
        End Get
        Set(ByVal value As Double())
            mdxH = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only per index; a single position changes through UpdateNearestdxH or by replacing the
    ''' whole array.
    ''' </summary>
    Public ReadOnly Property dxH(ByVal nIdx As Integer) As Double    '各ラインの位置
        Get
            Return (mdxH(nIdx))
        End Get
    End Property

#End Region

#Region " プロパティ "
    'ラインの数
    Public ReadOnly Property NoOfLines() As Integer
        Get
            ' Counts the bit array, so it works only after MakeNewRecipe or ReadFrom has sized
            ' mbitData; before that the array is Nothing and this raises.
            Return (mbitData.Length)
        End Get
    End Property

    'セル長 (最終ラインの位置)
    Public ReadOnly Property CellLen() As Double
        Get
            ' Takes the last position as the cell length, so an empty or unset position array
            ' raises here.
            Return (mdxH(UBound(mdxH)))
        End Get
    End Property

    'マスク開始 or 終了ライン Noプロパティ (画面表示用 1オーダ)
    Public Property NoOfMaskLines(ByVal nIdx As Short) As Integer
        Get
            'マスク開始位置の決定
            Dim nNoOfLines As Integer = 0       '有効ライン数
            Dim nNoOfMskLnLen As Integer = 0    'マスクライン数
            Dim nLineNo As Integer              'ループ用
            Dim nLineLength As Integer          '総ライン数

            nLineLength = NoOfLines

            Select Case nIdx
                Case 0                          '第一サイド
                    '先頭からチェックする
                    For nLineNo = 0 To (nLineLength \ 2) - 1
                        ' The first unmasked line ends the run, so a masked line after a gap is
                        ' not counted; flags 1,1,0,1 on side 0 give 2.
                        If Me.Mask(nLineNo) = False Then
                            Exit For
                        End If
                        nNoOfMskLnLen += 1
                    Next nLineNo
                Case 1
                    '後方からチェックする
                    For nLineNo = nLineLength - 1 To (nLineLength \ 2) Step -1
                        ' Mirrors the side-0 loop from the far end; the run stops at the first
                        ' unmasked line met going backwards.
                        If Me.Mask(nLineNo) = False Then
                            Exit For
                        End If
                        nNoOfMskLnLen += 1
                    Next nLineNo
            End Select

            nNoOfLines = nNoOfMskLnLen

            '1オーダで返す
            Return nNoOfLines
        End Get
        Set(ByVal Value As Integer)
            Dim nLineLength As Integer      '総ライン数
            Dim nLineNo As Integer          'ループ用(0オーダ)
            ' The getter runs first so that only the run now at this end is cleared before the new
            ' run is written; masked lines beyond a gap stay as they are.
            Dim nMaskNoOfLines As Integer   '既存のマスク数(nIdxに依存して第1 or 2サイドのマスク数)

            '総ライン数を取得
            nLineLength = Me.NoOfLines

            'マスクの開始位置を求める
            nMaskNoOfLines = Me.NoOfMaskLines(nIdx)

            '一旦、PTNのマスクを全てクリアする
            Select Case nIdx
                ' Only sides 0 and 1 are handled; any other nIdx leaves the mask unchanged.
                Case 0              '第1サイドをクリアする
                    For nLineNo = 0 To nMaskNoOfLines - 1
                        Me.Mask(nLineNo) = False
                    Next nLineNo

                    'マスクの設定
                    For nLineNo = 0 To Value - 1
                        Me.Mask(nLineNo) = True
                    Next nLineNo
                Case 1              '第2サイドをクリアする
                    For nLineNo = nLineLength - 1 To nLineLength - nMaskNoOfLines Step -1
                        Me.Mask(nLineNo) = False
                    Next nLineNo
                    'マスクの再設定
                    For nLineNo = nLineLength - 1 To nLineLength - Value Step -1
                        Me.Mask(nLineNo) = True
                    Next nLineNo
            End Select

        End Set
    End Property

#End Region

    ''' <summary>
    ''' The same field that Initialize sets; neither accessor copies the work object.
    ''' </summary>
    Public Property Work() As clsWork
        Get
            Return (mrefWork)
        End Get
        Set(ByVal Value As clsWork)
            mrefWork = Value
        End Set
    End Property

    ''' <summary>
    ''' Shared and fixed at False, so it does not depend on any pattern instance.
    ''' </summary>
    Public Shared ReadOnly Property MltDfrnc() As Boolean       '多重ディフランス設定
        Get
            Return False                'とりあえず多重ディフランスは考慮していない。
        End Get
    End Property

    ''' <summary>
    ''' Writes dVal into the slot nearest to it but never into the first or last slot, so the end
    ''' positions and CellLen stay fixed; with positions 0,10,20,30, dVal 12 replaces 10, while dVal
    ''' 28 maps to index 3 and changes nothing. The array is not re-sorted, so dVal has to stay
    ''' between its neighbours to keep the ascending order GetNearestdxHIdx depends on.
    ''' </summary>
    Public Sub UpdateNearestdxH(ByVal dVal As Double)
        '   機能：最も近い現在のdxHを新しい変更値に上書きする。
        '   注意：もし変更値が元の値と大きく変わっている場合は、すべての値を再計算したほうがよいかもしれない。
        '--- Error Handling -----------------------------------------------
        On Error GoTo ErrExit
        '------------------------------------------------------------------
        Dim nNearestIdx As Integer
        '最も近い（現在の）dxHのインデックス取得
        nNearestIdx = GetNearestdxHIdx(dVal)
        '変更値を格納する（ただし、両端のラインだけは値を変えない）
        If 0 < nNearestIdx AndAlso nNearestIdx < UBound(mdxH) Then mdxH(nNearestIdx) = dVal
        Exit Sub
ErrExit:
        ' Errors go to MyMsgBox with the method name, error number and description, and the sub
        ' returns; the other handlers in this class follow the same pattern.
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".UpdateNearestdxH[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>
    ''' Binary search over the ascending positions; values at or below the first position give 0,
    ''' values at or above the last give the last index, and a tie between two neighbours goes to
    ''' the upper index.
    ''' </summary>
    Public Function GetNearestdxHIdx(ByVal dVal As Double) As Integer
        '機能： dxH配列の値の中から最も値が近いインデックスを返す。
        '注意： dxH配列は前もってソートされていること。
        '--- Error Handling -----------------------------------------------
        On Error GoTo ErrExit
        '------------------------------------------------------------------
        Dim nRtn As Integer             '用心のため
        Dim dLowerVal As Double         '二分探索時の最下位インデックスの値(dxH[0])
        Dim dUpperVal As Double         '二分探索時の最上位インデックスの値(dxH[UBound(dxH)]
        Dim dCenterVal As Double        '二分探索時の中間値(?[(nUpperIdx + nLowerIdx) \2])
        Dim nUpperIdx As Integer        '二分探索時の最上位インデックス
        Dim nLowerIdx As Integer        '二分探索時の最下位インデックス
        Dim nCenterIdx As Integer       '二分探索時の中間インデックス
        '最下位、最上位、中間インデックスの値（距離）を取得
        nLowerIdx = 0
        ' An empty or unset array raises here and the result stays 0; a single position returns 0
        ' through one of the two early exits.
        dLowerVal = mdxH(nLowerIdx)
        nUpperIdx = UBound(mdxH)
        dUpperVal = mdxH(nUpperIdx)
        nCenterIdx = (nLowerIdx + nUpperIdx) \ 2
        dCenterVal = mdxH(nCenterIdx)
        'dVal <= 最下位の距離　ならば、0を返して関数を抜ける
        If dVal <= dLowerVal Then
            ' Below the first position there is nothing closer than index 0, so the search is
            ' skipped.
            nRtn = 0
            Return (nRtn)
        End If
        'dVal >= 最上位の距離　ならば、最上位を返して関数を抜ける
        If dUpperVal <= dVal Then
            nRtn = nUpperIdx
            Return (nRtn)
        End If
        '二分で狭めながら検索する。
        Do
            ' From here dLowerVal < dVal < dUpperVal holds. Moving the upper bound when dVal
            ' equals the centre keeps that centre as a candidate, and either branch keeps dVal
            ' inside [lower, upper].
            If dVal <= dCenterVal Then
                '最も近い位置は中間値から最下位との間にある
                nUpperIdx = nCenterIdx
                dUpperVal = mdxH(nUpperIdx)
            Else
                '最も近い位置は中間値から最上位との間にある
                nLowerIdx = nCenterIdx
                dLowerVal = mdxH(nLowerIdx)
            End If
            ' With positions 0,10,20,30 and dVal 14, centre 1 moves lower to 1, centre 2 moves
            ' upper to 2, and 20 − 14 = 6 exceeds 14 − 10 = 4, so index 1 is returned; dVal 15
            ' gives 5 ≤ 5 and returns index 2.
            If nUpperIdx - nLowerIdx <= 1 Then
                '最も近い位置は(dVal - dLowerVal)と(dUpperVal - dVal)中の小さいほうの位置
                If (dUpperVal - dVal) <= (dVal - dLowerVal) Then
                    nRtn = nUpperIdx
                    Return (nRtn)
                Else
                    nRtn = nLowerIdx
                    Return (nRtn)
                End If
            Else
                ' Upper and lower differ by at least 2 here, so the new centre lies strictly
                ' between them, each pass shrinks the bracket, and the loop ends.
                nCenterIdx = (nLowerIdx + nUpperIdx) \ 2
                dCenterVal = mdxH(nCenterIdx)
            End If
        Loop
        Exit Function
ErrExit:
        ' The result is never assigned on this path, so after the message the function returns 0.
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".GetNearestdxHIdx[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    ''' <summary>
    ''' Starts from a fresh copy of the work's line positions each time, so repeated calls do not
    ''' compound: scaling by 1.1 twice leaves positions at 1.1 times the originals, not 1.21. When
    ''' the channel has no pattern-info entry (a negative index), the current positions stay as they
    ''' are.
    ''' </summary>
    Public Sub CalcdxH(ByVal nADChNo As Integer, ByVal dScale As Double)
        '機能： 引数で与えれた比率を元に、dxH配列の値を調整する。
        '注意： もし、このメソッドを呼ぶ前に、すでに一度比率変更が行われている場合でも、元の位置情報から計算し直す。
        Dim nIdx As Integer
        nIdx = mrefWork.PtnInfoIdxByADCh(nADChNo)
        If (0 <= nIdx) Then
            ' Clone gives this pattern its own array, so the multiplication below leaves the
            ' work's stored positions unchanged.
            mdxH = CType(mrefWork.LinePos(nIdx).Clone, Double())   'ADCh⇒PtnInfo⇒リニアエンコーダー
            Dim i As Integer
            ' dxH is the property that returns mdxH, so the bound is the one of the fresh copy.
            For i = 0 To UBound(dxH)
                mdxH(i) *= dScale
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same copy as CalcdxH without scaling, found through the pattern-info index of the given
    ''' channel; the private parameterless overload further down uses the pattern's own channel and
    ''' LinePosByAD instead.
    ''' </summary>
    Public Sub ResetdxH(ByVal nADChNo As Short)
        Dim nIdx As Integer
        nIdx = mrefWork.PtnInfoIdxByADCh(nADChNo)
        If (0 <= nIdx) Then
            mdxH = CType(mrefWork.LinePos(nIdx).Clone, Double())   'ADCh⇒PtnInfo⇒リニアエンコーダー
        End If
    End Sub
    '== クラスのコンストラクタとデストラクタ================================

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        'スレッショルドは補正値1～3の3組
        mfUpwardTh = New Single(2)() {}
        ' Only the outer arrays for the three correction sets are made here; their line arrays,
        ' mbitData and mdxH stay Nothing until MakeNewRecipe or ReadFrom, and ReadFrom, WriteTo
        ' and AdjustPatternDB use this outer length of 3 to decide whether to handle the third
        ' set.
        mfDwnwardTh = New Single(2)() {}
        ' Calls the overridable hook, whose body in this class does nothing beyond setting up its
        ' error handler.
        OnNew()
    End Sub

#Region " オーバーライダブル プロシージャ"

    '   機能: クラスの新規作成時にコンストラクタから呼び出される
    '   引数: None
    '   備考: None

    Protected Overrides Sub OnNew()

        '--- Error Handling -----------------------------------------------
        On Error GoTo ErrExit
        '------------------------------------------------------------------

        Exit Sub
ErrExit:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

#End Region

#Region " パブリック プロシージャ "

    ''' <summary>
    ''' Must run, or Work must be set, before MakeNewRecipe, ImportData, ReadFrom or
    ''' AdjustPatternDB; only the reference is stored.
    ''' </summary>
    Public Sub Initialize(ByRef objWork As clsWork)
        mrefWork = objWork
    End Sub

    '   機能:       １つのANGLEデータをPTN情報をコピーする
    '   引数:       refSrc	            変更元のPTNバッファ参照
    '               nCellNo             セル番号
    '               nADChNo             システムで一意のAD-ch#
    '   戻り値:     None
    '   機能説明:
    '               コピー先のセル#、ADCh#のパターン情報を
    '               refSrcのパターンの情報からコピーする

    Public Sub ImportData(ByRef refSrc As clsPattern, ByVal nCellNo As Short, ByVal nADChNo As Short, ByVal bCalcMask As Boolean, ByRef nMaskLen() As Integer)

        '--- Error Handling -----------------------------------------------
        On Error GoTo ErrExit
        '------------------------------------------------------------------

        '指定されたADCHNoのレシピにANGLE番号分メモリを確保し、セル#、ADCh#を設定する
        MakeNewRecipe(nADChNo, nCellNo, mrefWork.NoOfLinesByAD(nADChNo))
        'ANGLE情報を空の新しい単体レシピにコピー
        If refSrc IsNot Nothing Then
            ' MakeNewRecipe has just sized the pattern to the work's line count for nADChNo, so
            ' with refSrc Nothing the pattern keeps all bit words 0 and every threshold at
            ' cfDfltTh; ImportDataSub reads the same count again through mnADChNo.
            ImportDataSub(refSrc, bCalcMask, nMaskLen)
        End If

        Exit Sub
ErrExit:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ImportData[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)

    End Sub

    ''' <summary>
    ''' Resets the pattern to nNoOfLines lines: every bit word 0, every threshold in the three sets
    ''' cfDfltTh, and positions copied from the work or zero-filled, with all earlier data
    ''' discarded. A count below 1 makes the fill below raise because it reads element 0, and this
    ''' sub has no handler of its own.
    ''' </summary>
    Public Sub MakeNewRecipe(ByVal nADChNo As Short, ByVal nCellNo As Short, ByVal nNoOfLines As Integer)
        'ANGLE番号分メモリ確保
        Dim nPtnIdx As Integer   'PTN情報のインデックス

        mnADChNo = nADChNo
        mnCellNo = nCellNo

        'bit情報用
        ReDim mbitData(nNoOfLines - 1)

        Dim i As Integer
        'エッジ検出スレッショルド用
        For i = 0 To UBound(mfUpwardTh)
            '下降エッジ検出スレッショルド
            mfDwnwardTh(i) = New Single(nNoOfLines - 1) {}
            '上昇エッジ検出スレッショルド
            mfUpwardTh(i) = New Single(nNoOfLines - 1) {}

            'スレッショルド値を未登録を示す最大値で埋める
            MemorySetF32bit(mfDwnwardTh(i)(0), cfDfltTh, nNoOfLines)
            ' Each fill starts at element 0 of the new array and covers nNoOfLines values, so
            ' element 0 must exist.
            MemorySetF32bit(mfUpwardTh(i)(0), cfDfltTh, nNoOfLines)
        Next i

        'PTN行間位置
        nPtnIdx = mrefWork.PtnInfoIdxByADCh(nADChNo)
        ' Copied positions follow the length the work stores for that entry, not nNoOfLines; only
        ' the zero-filled fallback is sized from nNoOfLines.
        If 0 <= nPtnIdx Then
            mdxH = CType(mrefWork.LinePos(nPtnIdx).Clone(), Double())   'ADCh⇒PtnInfo⇒リニアエンコーダー
        Else
            ReDim mdxH(nNoOfLines - 1)
        End If

    End Sub


#End Region

#Region " プライベート プロシージャ"
    ''' <summary>
    ''' Merges a source pattern of any line count into this freshly sized one: the head of the
    ''' source fills the first lines, its tail fills the last lines, and the lines in between take
    ''' the source's middle thresholds.
    ''' </summary>
    Private Sub ImportDataSub(ByRef refSrc As clsPattern, ByVal bCalcMask As Boolean, ByRef nMaskLen() As Integer)
        Dim nNoOfAngle As Integer
        '--- Error Handling -----------------------------------------------
        On Error GoTo ErrExit
        '------------------------------------------------------------------
        '元データの前半を先頭から、後半を末尾からコピーし、
        'データの無い中央部分は元データの中央のスレッショルドで埋める。
        '再計算の場合は両端のマスクを位置情報から計算し直す。
        '------------------------------------------------------------
        nNoOfAngle = mrefWork.NoOfLinesByAD(mnADChNo)
        ' A channel with no lines leaves the defaults from MakeNewRecipe untouched.
        If nNoOfAngle < 1 Then
            Exit Sub
        End If
        Dim nSrcNoOfLines As Integer = refSrc.NoOfLines
        ' The source's middle line, 2 for 5 lines and 3 for 6; its thresholds fill every target
        ' line first, so the lines between the copied head and tail keep these values.
        Dim nHLenByNoOfAngle As Integer = nSrcNoOfLines \ 2
        Dim nNoOfAngleLast As Integer = nNoOfAngle
        ' Each side takes half the lines, the middle one of an odd count included.
        Dim nLimit As Integer = Math.Min((nSrcNoOfLines + 1) \ 2, (nNoOfAngleLast + 1) \ 2)
        ' The bit words are rewritten on each of the three passes with the same result; only the
        ' thresholds differ per set.
        For nThIdx As Integer = 0 To UBound(mfUpwardTh)
            Dim fUp0 As Single, fDwn0 As Single
            Dim i As Integer

            '元データの中央のスレッショルドで全ラインを埋める
            fUp0 = refSrc.UpwardTh(nThIdx)(nHLenByNoOfAngle)
            fDwn0 = refSrc.DwnwardTh(nThIdx)(nHLenByNoOfAngle)
            ' The fill covers the target line count, which matches the arrays MakeNewRecipe made
            ' for the same channel.
            MemorySetF32bit(mfDwnwardTh(nThIdx)(0), fDwn0, nNoOfAngleLast)
            MemorySetF32bit(mfUpwardTh(nThIdx)(0), fUp0, nNoOfAngleLast)

            '前半のANGLEデータをコピーする
            For i = 0 To nLimit - 1
                ' When recalculating, lines whose position is below nMaskLen(0) get 3 (mask plus
                ' NotATC) and all others get 0, which drops any NotPower or TMMask flag; otherwise
                ' the source bit word is copied unchanged. Positions must already be set, which
                ' MakeNewRecipe has done.
                If bCalcMask = True Then
                    '再計算の場合はマスクｴﾘｱを再計算する。
                    If mdxH(i) < nMaskLen(0) Then
                        mbitData(i) = 3
                    Else
                        mbitData(i) = 0
                    End If
                Else
                    mbitData(i) = refSrc.mbitData(i)
                End If

                ' The same line index is used in source and target, so the head of the source maps
                ' line for line.
                mfUpwardTh(nThIdx)(i) = refSrc.UpwardTh(nThIdx, i)
                mfDwnwardTh(nThIdx)(i) = refSrc.DwnwardTh(nThIdx, i)
            Next i
            '後半のANGLEデータを末尾からコピーする
            Dim dLongLen As Double = mdxH(UBound(mdxH))
            ' The source is walked backwards from its last line, so the target's last line pairs
            ' with the source's last line.
            Dim nLast As Integer = nSrcNoOfLines - 1
            For i = nNoOfAngleLast - 1 To nNoOfAngleLast - nLimit Step -1
                ' The second side measures back from the last position dLongLen: with the last
                ' line at 300 and nMaskLen(1) of 20, a line at 285 gets 3 and a line at 280 gets
                ' 0.
                If bCalcMask = True Then
                    '再計算の場合はマスクｴﾘｱを再計算する。
                    If dLongLen - mdxH(i) < nMaskLen(1) Then
                        mbitData(i) = 3
                    Else
                        mbitData(i) = 0
                    End If
                Else
                    mbitData(i) = refSrc.mbitData(nLast)
                End If
                mfUpwardTh(nThIdx)(i) = refSrc.UpwardTh(nThIdx, nLast)
                mfDwnwardTh(nThIdx)(i) = refSrc.DwnwardTh(nThIdx, nLast)
                nLast -= 1
            Next i
        Next nThIdx
        Exit Sub
ErrExit:
        ' An error partway leaves some sets or lines copied and the rest at the values
        ' MakeNewRecipe gave them.
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ImportDataSub[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

#End Region

#Region " Friend プロシージャ(メンバーからのみ参照可能)"

    'パターンバッファのデータファイル(画面表示テキストファイル)
    Public Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As Boolean
        '   機能:       パターンバッファのデータファイル(画面表示テキストファイル)
        '               から読み込む
        '   引数:       tfp	入出力先
        '   戻り値:     読込成功なら True、失敗なら False
        '   機能説明:
        '   依存関係:   ファイル入力機能のみ
        '   制限事項:

        Dim fTh0 As Single, fTh1 As Single
        Dim fTh2 As Single, fTh3 As Single
        Dim fTh4 As Single, fTh5 As Single
        Dim i As Integer, nLineNo As Integer
        Dim bit As Short
        Dim nDitto As Integer           '繰り返し数
        Dim nPtnIdx As Integer          'PTN情報のインデックス
        Dim nNoOfLines As Integer
        Dim nThIdx As Integer
        Dim strItems() As String        'CSV分割用
        ' The stream holds a title line, a line with AD channel, cell and line count, a second
        ' title line, then one row per line or a count line followed by one row shared by that
        ' many lines.
        Dim Msg As String
        '--- Error Handling -----------------------------------------------
        On Error GoTo ErrExit
        '------------------------------------------------------------------

        'データタイトルは読み捨て
        tfp.ReadLine()

        'ADCH#,CELL,ANGLE本数のロード
        strItems = Split(tfp.ReadLine(), ",")
        mnADChNo = CShort(strItems(0))   'AD-ch#
        mnCellNo = CShort(strItems(1))   'セル番号
        ' The line count sizes every array below and discards the earlier data; text that cannot
        ' convert raises and the function returns False.
        nNoOfLines = CInt(strItems(2))   'ANGLE本数

        'バッファ確保
        For nThIdx = 0 To UBound(mfUpwardTh)
            '下降エッジ検出スレッショルド
            mfDwnwardTh(nThIdx) = New Single(nNoOfLines - 1) {}
            '上昇エッジ検出スレッショルド
            mfUpwardTh(nThIdx) = New Single(nNoOfLines - 1) {}
        Next

        ' The positions are not in the text; they come from the work after the rows are read.
        ReDim mbitData(nNoOfLines - 1)

        'ANGLEデータタイトルは読み捨て
        tfp.ReadLine()
        ' Rows from version 1024 on carry the bit word and six thresholds (three sets); versions
        ' 1017 to 1023 carry four, with set 3 copied from set 2; older rows carry two, used for
        ' all three sets.
        If nVersion >= 1024 Then
            '補正値3まで読み込む
            For nThIdx = 0 To nNoOfLines - 1
                '繰返し数か1ライン分のデータかをチェック
                strItems = Split(tfp.ReadLine(), ",")

                ' A row with more than one field describes one line; a single field is a repeat
                ' count for the row that follows.
                If strItems.Length > 1 Then
                    'マスク情報などの取りこみ
                    mbitData(nThIdx) = CShort(strItems(0))           'bit単位の情報
                    mfUpwardTh(0)(nThIdx) = CSng(strItems(1))        '補正値1上昇時用
                    mfDwnwardTh(0)(nThIdx) = CSng(strItems(2))       '補正値1下降時用
                    mfUpwardTh(1)(nThIdx) = CSng(strItems(3))        '補正値2上昇時用
                    mfDwnwardTh(1)(nThIdx) = CSng(strItems(4))       '補正値2下降時用
                    '補正3がディムされているとき
                    If 3 <= mfUpwardTh.Length Then
                        ' With 6 or more fields the third pair is read from fields 5 and 6; a
                        ' shorter row copies set 2 into set 3.
                        If 6 <= strItems.Length Then
                            mfUpwardTh(2)(nThIdx) = CSng(strItems(5))    '補正値3上昇時用
                            mfDwnwardTh(2)(nThIdx) = CSng(strItems(6))   '補正値3下降時用
                        Else
                            mfUpwardTh(2)(nThIdx) = mfUpwardTh(1)(nThIdx)
                            mfDwnwardTh(2)(nThIdx) = mfDwnwardTh(1)(nThIdx)
                        End If
                    End If
                Else
                    '繰返し数
                    nDitto = CInt(strItems(0))

                    '繰り返すデータの読込
                    strItems = Split(tfp.ReadLine(), ",")
                    bit = CShort(strItems(0))   'bit単位の情報
                    fTh0 = CSng(strItems(1))    '補正値1上昇時用
                    fTh1 = CSng(strItems(2))    '補正値1下降時用
                    fTh2 = CSng(strItems(3))    '補正値2上昇時用
                    fTh3 = CSng(strItems(4))    '補正値2下降時用

                    For i = 0 To nDitto - 1
                        nLineNo = nThIdx + i
                        mbitData(nLineNo) = bit
                        mfUpwardTh(0)(nLineNo) = fTh0
                        mfDwnwardTh(0)(nLineNo) = fTh1
                        mfUpwardTh(1)(nLineNo) = fTh2
                        mfDwnwardTh(1)(nLineNo) = fTh3
                    Next
                    '補正3がディムされているとき
                    If 3 <= mfUpwardTh.Length Then
                        If 6 <= strItems.Length Then
                            fTh4 = CSng(strItems(5))    '補正値3上昇時用
                            fTh5 = CSng(strItems(6))    '補正値3下降時用
                        Else
                            fTh4 = fTh2
                            fTh5 = fTh3
                        End If
                        For i = 0 To nDitto - 1
                            nLineNo = nThIdx + i
                            mfUpwardTh(2)(nLineNo) = fTh4
                            mfDwnwardTh(2)(nLineNo) = fTh5
                        Next
                    End If

                    ' nThIdx is the line index in this loop, not a set index; moving it to the
                    ' last filled line lets the For step continue at the first line after the run,
                    ' 14 in the example above.
                    nThIdx += nDitto - 1      'NextのためのThIdx値調整
                End If
            Next
        ElseIf nVersion >= 1017 Then
            '補正値2まで読み込む
            For nThIdx = 0 To nNoOfLines - 1
                '繰返し数か1ライン分のデータかをチェック
                strItems = Split(tfp.ReadLine(), ",")

                If strItems.Length > 1 Then
                    'マスク情報などの取りこみ
                    mbitData(nThIdx) = CShort(strItems(0))           'bit単位の情報
                    mfUpwardTh(0)(nThIdx) = CSng(strItems(1))        '補正値1上昇時用
                    mfDwnwardTh(0)(nThIdx) = CSng(strItems(2))       '補正値1下降時用
                    mfUpwardTh(1)(nThIdx) = CSng(strItems(3))        '補正値2上昇時用
                    mfDwnwardTh(1)(nThIdx) = CSng(strItems(4))       '補正値2下降時用
                    '補正3がディムされているとき
                    If 3 <= mfUpwardTh.Length Then
                        mfUpwardTh(2)(nThIdx) = mfUpwardTh(1)(nThIdx)
                        mfDwnwardTh(2)(nThIdx) = mfDwnwardTh(1)(nThIdx)
                    End If
                Else
                    '繰返し数
                    nDitto = CInt(strItems(0))

                    '繰り返すデータの読込
                    strItems = Split(tfp.ReadLine(), ",")
                    bit = CShort(strItems(0))   'bit単位の情報
                    fTh0 = CSng(strItems(1))    '補正値1上昇時用
                    fTh1 = CSng(strItems(2))    '補正値1下降時用
                    fTh2 = CSng(strItems(3))    '補正値2上昇時用
                    fTh3 = CSng(strItems(4))    '補正値2下降時用

                    For i = 0 To nDitto - 1
                        nLineNo = nThIdx + i
                        mbitData(nLineNo) = bit
                        mfUpwardTh(0)(nLineNo) = fTh0
                        mfDwnwardTh(0)(nLineNo) = fTh1
                        mfUpwardTh(1)(nLineNo) = fTh2
                        mfDwnwardTh(1)(nLineNo) = fTh3
                    Next
                    '補正3がディムされているとき
                    If 3 <= mfUpwardTh.Length Then
                        For i = 0 To nDitto - 1
                            nLineNo = nThIdx + i
                            mfUpwardTh(2)(nLineNo) = fTh2
                            mfDwnwardTh(2)(nLineNo) = fTh3
                        Next
                    End If

                    nThIdx += nDitto - 1      'NextのためのThIdx値調整
                End If
            Next
        Else
            For nThIdx = 0 To nNoOfLines - 1
                '繰返し数か1ライン分のデータかをチェック
                strItems = Split(tfp.ReadLine(), ",")

                If strItems.Length > 1 Then
                    mbitData(nThIdx) = CShort(strItems(0))   'bit単位の情報
                    fTh0 = CSng(strItems(1))    '上昇エッジ検出スレッショルド
                    fTh1 = CSng(strItems(2))    '下降エッジ検出スレッショルド

                    ' Older files hold a single pair per line, which is copied into every set.
                    mfUpwardTh(0)(nThIdx) = fTh0
                    mfDwnwardTh(0)(nThIdx) = fTh1
                    mfUpwardTh(1)(nThIdx) = fTh0
                    mfDwnwardTh(1)(nThIdx) = fTh1
                    '補正3がディムされているとき
                    If 3 <= mfUpwardTh.Length Then
                        mfUpwardTh(2)(nThIdx) = fTh0
                        mfDwnwardTh(2)(nThIdx) = fTh1
                    End If
                Else
                    nDitto = CInt(strItems(0))  '繰り返し数

                    '繰り返すデータの読込
                    strItems = Split(tfp.ReadLine(), ",")

                    bit = CShort(strItems(0))   'bit単位の情報
                    fTh0 = CSng(strItems(1))    '上昇エッジ検出スレッショルド
                    fTh1 = CSng(strItems(2))    '下降エッジ検出スレッショルド

                    For i = 0 To nDitto - 1
                        nLineNo = nThIdx + i

                        mbitData(nLineNo) = bit
                        mfUpwardTh(0)(nLineNo) = fTh0
                        mfDwnwardTh(0)(nLineNo) = fTh1
                        mfUpwardTh(1)(nLineNo) = fTh0
                        mfDwnwardTh(1)(nLineNo) = fTh1
                    Next
                    '補正3がディムされているとき
                    If 3 <= mfUpwardTh.Length Then
                        For i = 0 To nDitto - 1
                            nLineNo = nThIdx + i
                            mfUpwardTh(2)(nLineNo) = fTh0
                            mfDwnwardTh(2)(nLineNo) = fTh1
                        Next
                    End If

                    nThIdx += nDitto - 1
                End If
            Next
        End If

        'PTN行間位置
        nPtnIdx = mrefWork.PtnInfoIdxByADCh(mnADChNo)
        ' Positions are fetched again from the work rather than read from the text, so the pattern
        ' needs its work reference before ReadFrom.
        If 0 <= nPtnIdx Then
            mdxH = CType(mrefWork.LinePos(nPtnIdx).Clone(), Double())   'ADCh⇒PtnInfo⇒リニアエンコーダー
        Else
            ReDim mdxH(nNoOfLines - 1)
        End If

        ' Reached only when every row converted.
        Return True     '読込成功

        Exit Function
ErrExit:
        ' On any error the result is False and the arrays may be only partly filled.
        ReadFrom = False
        ' Pads a short or missing split so the message below can name both fields.
        If strItems Is Nothing OrElse strItems.Length < 3 Then ReDim Preserve strItems(2)
        Msg = "{0}.ReadFrom[{1}]{2}{3}strItems(1)={4}, strItems(2)={5}"
        Msg = String.Format(Msg, Me.GetType.ToString, Err.Number, Err.Description, vbNewLine, strItems(1), strItems(2))
        MyMsgBox(LogPathAtNew, Msg, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    'パターンバッファのデータファイル(画面表示テキストファイル)へ
    Public Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        '   機能: パターンバッファのデータファイル(画面表示テキストファイル)へ
        '         書き出す
        '   引数: sw	入出力先
        '   戻り値: 書込成功なら True、失敗なら False
        '   機能説明:
        '   依存関係: ファイル出力機能のみ
        '   制限事項:
        '   備考: 繰返し対応
        Dim i As Integer
        Dim nDitto As Integer
        '--- Error Handling -----------------------------------------------
        On Error GoTo ErrExit
        '------------------------------------------------------------------
        'タイトルタグ、ADCH#,CELL,ANGLE本数の書き出し
        sw.WriteLine("=ADCh{0}-Cell{1}=", mnADChNo, mnCellNo)
        ' The third field is the line count, which ReadFrom reads back to size the arrays.
        sw.WriteLine("{0},{1},{2}", mnADChNo, mnCellNo, mbitData.Length)

        'ANGLEデータのタイトル
        sw.WriteLine("bitData, UpwardTh, DownwardTh")

        '補正3がディムされていないとき
        If mfUpwardTh.Length < 3 Then
            'PATTERN出力(1ANGLE分)
            For i = 0 To UBound(mbitData)
                '繰返しの長さを調べる
                nDitto = GetNoOfPatternRepeat(i)

                'bit,th0,th1,th2,th3の出力
                If 1 < nDitto Then
                    ' A run longer than 1 is written as a count line followed by one row; a run of
                    ' 1 is just the row, and ReadFrom tells the two apart by field count.
                    sw.WriteLine("{0}", nDitto)
                End If
                ' Five fields (two sets); this branch runs only when fewer than three sets exist.
                sw.WriteLine("{0},{1},{2},{3},{4}", mbitData(i), mfUpwardTh(0)(i), mfDwnwardTh(0)(i), mfUpwardTh(1)(i), mfDwnwardTh(1)(i))

                ' Skipping nDitto − 1 extra lines puts the For step on the first line after the
                ' run.
                i += nDitto - 1
            Next
        Else
            'PATTERN出力(1ANGLE分)
            For i = 0 To UBound(mbitData)
                '繰返しの長さを調べる
                nDitto = GetNoOfPatternRepeat3(i)

                'bit,th0,th1,th2,th3,th4,th5の出力
                If 1 < nDitto Then
                    sw.WriteLine("{0}", nDitto)
                End If
                sw.WriteLine("{0},{1},{2},{3},{4},{5},{6}", mbitData(i), mfUpwardTh(0)(i), mfDwnwardTh(0)(i), mfUpwardTh(1)(i), mfDwnwardTh(1)(i), mfUpwardTh(2)(i), mfDwnwardTh(2)(i))

                i += nDitto - 1
            Next
        End If
        Return True     '書込成功

        Exit Function
ErrExit:
        WriteTo = False
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    '	機能: 	繰り返し数を返すのみ
    '	引数: 	nLine	判断するラインNo
    '	戻り値: ダブっている数
    Private Function GetNoOfPatternRepeat(ByVal nLine As Integer) As Integer
        '--- Error Handling -----------------------------------------------
        On Error GoTo ErrExit
        '------------------------------------------------------------------

        Dim bit As Short
        Dim th0 As Single, th1 As Single
        Dim th2 As Single, th3 As Single
        Dim i As Integer
        Dim nRtn As Integer = 1

        ' Later lines are compared with line nLine by exact equality of the bit word and the first
        ' two sets only; WriteTo calls this only when fewer than three sets exist.
        bit = mbitData(nLine)       '現在の値を取得
        th0 = mfUpwardTh(0)(nLine)
        th1 = mfDwnwardTh(0)(nLine)
        th2 = mfUpwardTh(1)(nLine)
        th3 = mfDwnwardTh(1)(nLine)

        'bit情報と全てのスレッショルドが等しいラインが続く限り繰り返しとみなす
        For i = nLine + 1 To UBound(mbitData)
            If (mbitData(i)) = bit AndAlso _
                mfUpwardTh(0)(i) = th0 AndAlso _
                mfDwnwardTh(0)(i) = th1 AndAlso _
                mfUpwardTh(1)(i) = th2 AndAlso _
                mfDwnwardTh(1)(i) = th3 Then
                nRtn += 1
            Else
                Exit For
            End If

        Next i
        ' At least 1, and the run never passes the last line, so nLine + result − 1 stays within
        ' the arrays.
        Return (nRtn)        '繰り返し数を返す
        Exit Function
ErrExit:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".GetNoOfPatternRepeat[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    '	機能: 	繰り返し数を返すのみ
    '	引数: 	nLine	判断するラインNo
    '	戻り値: ダブっている数
    Private Function GetNoOfPatternRepeat3(ByVal nLine As Integer) As Integer
        '--- Error Handling -----------------------------------------------
        On Error GoTo ErrExit
        '------------------------------------------------------------------

        Dim bit As Short
        Dim th0 As Single, th1 As Single
        Dim th2 As Single, th3 As Single
        Dim th4 As Single, th5 As Single
        Dim i As Integer
        Dim nRtn As Integer = 1

        ' Same run counting as GetNoOfPatternRepeat, with the third set also required to match
        ' exactly.
        bit = mbitData(nLine)       '現在の値を取得
        th0 = mfUpwardTh(0)(nLine)
        th1 = mfDwnwardTh(0)(nLine)
        th2 = mfUpwardTh(1)(nLine)
        th3 = mfDwnwardTh(1)(nLine)
        th4 = mfUpwardTh(2)(nLine)
        th5 = mfDwnwardTh(2)(nLine)

        'bit情報と全てのスレッショルドが等しいラインが続く限り繰り返しとみなす
        For i = nLine + 1 To UBound(mbitData)
            If (mbitData(i)) = bit AndAlso _
                mfUpwardTh(0)(i) = th0 AndAlso _
                mfDwnwardTh(0)(i) = th1 AndAlso _
                mfUpwardTh(1)(i) = th2 AndAlso _
                mfDwnwardTh(1)(i) = th3 AndAlso _
                mfUpwardTh(2)(i) = th4 AndAlso _
                mfDwnwardTh(2)(i) = th5 Then
                nRtn += 1
            Else
                Exit For
            End If

        Next i
        Return (nRtn)        '繰り返し数を返す
        Exit Function
ErrExit:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".GetNoOfPatternRepeat3[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    '   機能:       パターンバッファのラインの増減に対応するための設定を行う
    '   引数:       nADChNo  変更対象のAD-ch#
    '   戻り値:     None
    '   機能説明:   増加したデータは最大値の未登録となり、位置情報は再取得される。
    '   制限事項:   この処理を呼び出す前に、すでにwork.no_of_linesは変更されていなければならない。
    Public Sub AdjustPatternDB(ByVal nADChNo As Short)
        '--- Error Handling -----------------------------------------------
        On Error GoTo ErrExit
        '------------------------------------------------------------------
        Dim nOldNoOfLines As Integer, i As Integer
        ' The new line count comes from nADChNo, but the positions fetched afterwards by the
        ' private ResetdxH use the pattern's own mnADChNo, so nADChNo has to name the pattern's
        ' own channel for the two to agree.
        Dim nNewNoOfLines As Integer        '新ANGLE数

        ' The new count comes from the work and the old one from the bit array; equal counts leave
        ' the arrays alone, but the positions are still fetched again.
        nNewNoOfLines = mrefWork.NoOfLinesByAD(nADChNo)
        nOldNoOfLines = mbitData.Length
        If nOldNoOfLines < nNewNoOfLines Then
            ReDim Preserve mbitData(nNewNoOfLines - 1)
            ReDim Preserve mfUpwardTh(0)(nNewNoOfLines - 1)
            ReDim Preserve mfDwnwardTh(0)(nNewNoOfLines - 1)
            ReDim Preserve mfUpwardTh(1)(nNewNoOfLines - 1)
            ReDim Preserve mfDwnwardTh(1)(nNewNoOfLines - 1)
            '増加したラインは未登録にする。
            For i = nOldNoOfLines To nNewNoOfLines - 1
                ' New lines get bit word 0 and cfDfltTh, the same as a fresh MakeNewRecipe.
                mbitData(i) = (0)
                mfDwnwardTh(0)(i) = cfDfltTh
                mfUpwardTh(0)(i) = cfDfltTh
                mfDwnwardTh(1)(i) = cfDfltTh
                mfUpwardTh(1)(i) = cfDfltTh
            Next i
        ElseIf nNewNoOfLines < nOldNoOfLines Then
            '減少したとき対応
            ReDim Preserve mbitData(nNewNoOfLines - 1)
            ReDim Preserve mfUpwardTh(0)(nNewNoOfLines - 1)
            ReDim Preserve mfDwnwardTh(0)(nNewNoOfLines - 1)
            ReDim Preserve mfUpwardTh(1)(nNewNoOfLines - 1)
            ReDim Preserve mfDwnwardTh(1)(nNewNoOfLines - 1)
        End If
        '補正3がディムされているとき
        If 3 <= mfUpwardTh.Length Then
            ' The third set is resized in a separate step, with its new lines also set to
            ' cfDfltTh.
            If nOldNoOfLines < nNewNoOfLines Then
                ReDim Preserve mfUpwardTh(2)(nNewNoOfLines - 1)
                ReDim Preserve mfDwnwardTh(2)(nNewNoOfLines - 1)
                For i = nOldNoOfLines To nNewNoOfLines - 1
                    mfDwnwardTh(2)(i) = cfDfltTh
                    mfUpwardTh(2)(i) = cfDfltTh
                Next
            ElseIf nNewNoOfLines < nOldNoOfLines Then
                ReDim Preserve mfUpwardTh(2)(nNewNoOfLines - 1)
                ReDim Preserve mfDwnwardTh(2)(nNewNoOfLines - 1)
            End If
        End If
        'データ行の増減に対応する。位置情報を再取得する
        ResetdxH()
        Exit Sub
ErrExit:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".AdjustPatternDB[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    '位置情報のみをパターンバッファに転送する
    Private Sub ResetdxH()
        '--- Error Handling -----------------------------------------------
        On Error GoTo ErrExit
        '------------------------------------------------------------------
        mdxH = CType(mrefWork.LinePosByAD(mnADChNo).Clone(), Double())
        Exit Sub
ErrExit:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ResetdxH[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    '機能: dOffset値によってNoOfLines中どのラインに該当するか調べる
    '戻り値 0　<=nRtn < NoOfLines
    Public Function CalcLineNoByOffset(ByVal dOffset As Double) As Integer
        '--- Error Handling -----------------------------------------------
        On Error GoTo ErrExit
        '------------------------------------------------------------------
        Dim objPtnInfo As clsWork.clsPatternInfoDB
        ' Maps an offset linearly onto 0 to GetNoOfPatterns − 1 over InspLen, rounding halves away
        ' from zero: with 11 patterns and InspLen 200, offset 55 gives 2.75 → 3, offset 25 gives
        ' 1.25 → 1, and offset 250 gives 12.5 → 13, clamped to 10; negative offsets clamp to 0.
        Dim nRtn As Integer
        '   該当するADのPTN情報を取得する
        objPtnInfo = mrefWork.GetDBByAD(mnADChNo)

        '   最大のライン番号
        Dim nMaxLines As Integer = objPtnInfo.GetNoOfPatterns - 1

        '   検査長に対する位置からライン番号を計算
        nRtn = CInt(Math.Round(nMaxLines * dOffset / objPtnInfo.InspLen, MidpointRounding.AwayFromZero))

        '   nMaxLinesを超えないように調整する
        If nMaxLines < nRtn Then
            ' The upper clamp keeps offsets past InspLen on the last line.
            nRtn = nMaxLines
        End If

        '   0よりは小さくないようにする。
        If nRtn < 0 Then
            nRtn = 0
        End If

        Return (nRtn)
        Exit Function
ErrExit:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".CalcLineNoByOffset[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
        ' On any error, such as a quotient CInt cannot convert, the result is nRtn as last set,
        ' which is 0 when the error came before the assignment.
        Return (nRtn)
    End Function

    Public Sub SetMask(ByRef objRcp As clsRecipe, ByVal bCalcMask As Boolean, ByRef nMaskLen() As Integer)
        '   機能: ANGLEバッファの両端にマスクを設定する。
        '   機能説明: 第1サイドはライン番号の小さいほうから、
        '             第2サイドはライン番号の大きいほうから、
        '             マスク幅の範囲までマスクを打ち、それ以外はクリアする
        '--- Error Handling -----------------------------------------------
        On Error GoTo ErrExit
        '------------------------------------------------------------------
        Dim i As Integer, nNoOfAngle As Integer, nNoOfLines2 As Integer
        Dim dMaskLenRange As Double, dLongLen As Double
        nNoOfAngle = Me.NoOfLines
        nNoOfLines2 = nNoOfAngle \ 2
        dLongLen = mdxH(UBound(mdxH))        '最終ラインの位置
        If bCalcMask Then
            ' The first-side width is nMaskLen(0) plus any overhang from CalcMaskRange; lines
            ' whose position is below it get 3 (mask and NotATC) and the rest get 0, which clears
            ' NotPower and TMMask on that half.
            dMaskLenRange = nMaskLen(0) + CalcMaskRange(objRcp, mnCellNo, mnADChNo, 0)                     '第１サイドのマスク幅
            For i = 0 To nNoOfLines2 - 1
                If mdxH(i) < dMaskLenRange Then
                    mbitData(i) = 3
                Else
                    mbitData(i) = 0
                End If
            Next i
            dMaskLenRange = nMaskLen(1) + CalcMaskRange(objRcp, mnCellNo, mnADChNo, 1)                     '第2サイドのマスク幅
            For i = nNoOfAngle - 1 To nNoOfAngle - nNoOfLines2 Step -1
                ' Measured back from the last position: with the last line at 500 and a width of
                ' 40, a line at 470 is masked and a line at 460 is cleared.
                If dLongLen - mdxH(i) < dMaskLenRange Then
                    mbitData(i) = 3
                Else
                    mbitData(i) = 0
                End If
            Next i
        End If
        Exit Sub
ErrExit:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".SetMask[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>
    ''' Each side scans about four fifths of the lines from its own end, so the two ranges overlap
    ''' in the middle; lines inside the width get 3 and lines outside keep their bit word, since
    ''' nothing is cleared. The widths add n1stSideMask and nLastSideMask directly to nMaskLen
    ''' instead of calling CalcMaskRange.
    ''' </summary>
    Public Sub SetMask4SameFreq(ByVal n1stSideMask As Integer, ByVal nLastSideMask As Integer, ByVal bCalcMask As Boolean, ByRef nMaskLen() As Integer)
        '--- Error Handling -----------------------------------------------
        On Error GoTo ErrExit
        '------------------------------------------------------------------
        Dim i As Integer, nNoOfAngle As Integer, nNoOfLine4by5 As Integer
        Dim dMaskLenRange As Double, dLongLen As Double
        nNoOfAngle = Me.NoOfLines
        ' CInt rounds halves to even: 10 lines give 8, 7 lines give 5.6 → 6, and 3 lines give 2.4
        ' → 2; with 10 lines the first side scans 0–7 and the last side scans 9 down to 2.
        nNoOfLine4by5 = CInt(nNoOfAngle * 4 / 5)
        dLongLen = mdxH(UBound(mdxH))        '最終ラインの位置

        If bCalcMask Then
            dMaskLenRange = nMaskLen(0) + n1stSideMask
            For i = 0 To nNoOfLine4by5 - 1
                If mdxH(i) < dMaskLenRange Then
                    mbitData(i) = 3
                End If
            Next i

            dMaskLenRange = nMaskLen(1) + nLastSideMask
            For i = nNoOfAngle - 1 To nNoOfAngle - nNoOfLine4by5 Step -1
                If dLongLen - mdxH(i) < dMaskLenRange Then
                    mbitData(i) = 3
                End If
            Next i
        End If
        Exit Sub
ErrExit:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".SetMask4SameFreq[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    '機能： セル枠からはみだしているラインがある場合、追加で必要なマスク幅を返す。
    '引数： objRcp  レシピオブジェクト
    '       nCellNo 画面に表示してあるセル#
    '       nADChNo 画面に表示してあるAD-ch#
    '       lSide  どちら側のマスクを計算するか指定する 0:第1サイド 1:第2サイド
    '戻り値： 追加のマスク幅。はみだしていなければ0を返す。
    Public Function CalcMaskRange(ByRef objRcp As clsRecipe, ByVal nCellNo As Short, ByVal nADChNo As Short, ByVal lSide As Integer) As Double
        '--- Error Handling -----------------------------------------------
        On Error GoTo ErrExit
        '------------------------------------------------------------------
        Dim dblMaskRange As Double          '追加のマスク幅
        Dim nRingSensorNo As Short          'nADChNoに対応するスキャン番号
        Dim dblEncLast As Double            '最終ラインの位置
        Dim nInspLen As Integer             'サンプリング長
        Dim FirstLinePos As Integer         '第１サイドのファーストライン位置
        Dim LastLinePos As Integer          '第２サイドのファーストライン位置

        ' 0 stands for no overhang, and also for no scan found for this channel and cell.
        dblMaskRange = 0
        nRingSensorNo = objRcp.Scan.GetScanNoByADChCell(nCellNo, nADChNo)
        If nRingSensorNo < 0 Then
            Return (dblMaskRange)
        End If
        nInspLen = objRcp.SamplingLength(nRingSensorNo)

        ' The channel's maximum difference span, rounded half away from zero, is added twice to
        ' every non-zero result.
        Dim wDfrnc As Integer = CInt(Math.Round(objRcp.Judgment.Dfrnc.MaxSpan(nADChNo), MidpointRounding.AwayFromZero))
        dblEncLast = mdxH(UBound(mdxH))
        FirstLinePos = objRcp.FirstLinePos(nRingSensorNo, nADChNo, nCellNo, False)
        LastLinePos = objRcp.LastLinePos(nRingSensorNo, nADChNo, nCellNo, False)
        Select Case lSide
            Case 0                                  '第1サイドのみ
                ' First < Last means the lines run forward across the cell; otherwise they run
                ' backwards and each side checks the opposite limit. With First −30, Last 500,
                ' InspLen 480 and span 5, side 0 returns 30 + 10 = 40 and side 1 returns 500 − 480
                ' + 10 = 30.
                If FirstLinePos < LastLinePos Then
                    If FirstLinePos < 0 Then      'セル枠線より第1サイドにはみだしている場合
                        'マスク幅を計算して返す
                        '   はみだし量 + ディフランス領域Ｗ * 2
                        Return (0 - FirstLinePos + wDfrnc * 2)
                    End If
                Else
                    ' In the reversed order the first-side line sits at the high end, so its
                    ' overhang is measured past InspLen: First 520, Last 10, InspLen 480 and span
                    ' 5 give 40 + 10 = 50.
                    If FirstLinePos > nInspLen Then    'セル枠線より第2サイドにはみだしている場合
                        'マスク幅を計算して返す
                        '   (第1サイドのライン位置 - サンプリング長 + ディフランス領域Ｗ * 2)
                        Return (FirstLinePos - nInspLen + wDfrnc * 2)
                    End If
                End If
            Case 1                                  '第2サイドのみ
                If FirstLinePos < LastLinePos Then
                    If LastLinePos > nInspLen Then    'セル枠線より第2サイドにはみだしている場合
                        ' (第２サイドのライン位置 - サンプリング長 + ディフランス領域Ｗ * 2)
                        Return (LastLinePos - nInspLen + wDfrnc * 2)
                    End If
                Else
                    ' In the reversed order side 1 checks whether the last-side line fell below 0;
                    ' an lSide other than 0 or 1 falls through to 0.
                    If LastLinePos < 0 Then      'セル枠線より第1サイドにはみだしている場合
                        ' はみだし量 + ディフランス領域Ｗ * 2
                        Return (0 - LastLinePos + wDfrnc * 2)
                    End If
                End If
        End Select
        Return (dblMaskRange)
        Exit Function
ErrExit:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".CalcMaskRange[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
        ' On error the 0 it started with is returned.
        Return (dblMaskRange)
    End Function

#End Region

#Region " オーバーライド プロシージャ"

    Protected Overrides Sub OnDispose()
        MyBase.OnDispose()
        ' Only the reference is cleared after the base cleanup; the work object is not disposed
        ' here, so clones that share it keep using it.
        mrefWork = Nothing
    End Sub


#End Region
#Region " System.ICloneable 実装"
    ''' <summary>
    ''' Explicit interface member that forwards to the typed Clone, so both paths give the same deep
    ''' copy.
    ''' </summary>
    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function

    ''' <summary>
    ''' MemberwiseClone copies fields shallowly, so the arrays are replaced below with copies; the
    ''' work reference stays shared with the original.
    ''' </summary>
    Public Function Clone() As clsPattern
        Dim objNew As clsPattern = Nothing
        Dim nThIdx As Integer
        Try
            'シャローコピーの後、配列を複製する
            objNew = DirectCast(Me.MemberwiseClone(), clsPattern)

            objNew.mbitData = DirectCast(mbitData.Clone(), Short())

            ' The outer jagged array is copied first and then each set's line array, because
            ' copying only the outer array would leave both objects using the same line arrays.
            objNew.mfUpwardTh = DirectCast(mfUpwardTh.Clone(), Single()())
            For nThIdx = 0 To UBound(mfUpwardTh)
                objNew.mfUpwardTh(nThIdx) = DirectCast(mfUpwardTh(nThIdx).Clone(), Single())
            Next nThIdx
            objNew.mfDwnwardTh = DirectCast(mfDwnwardTh.Clone(), Single()())
            For nThIdx = 0 To UBound(mfDwnwardTh)
                objNew.mfDwnwardTh(nThIdx) = DirectCast(mfDwnwardTh(nThIdx).Clone(), Single())
            Next nThIdx
            ' Positions are copied too, so CalcdxH or UpdateNearestdxH on the clone leaves the
            ' original untouched.
            objNew.mdxH = DirectCast(mdxH.Clone(), Double())

        Catch ex As Exception
            ' After the message, objNew is returned as far as it got: Nothing if MemberwiseClone
            ' failed, otherwise an object that may still share some arrays with the original.
            mMsg.MyMsgBox(LogPathAtNew, String.Format("{0}.Clone. Message is '{1}', Source is '{2}'.", Me.GetType.ToString, ex.Message, ex.Source), "Error", MsgBoxStyle.OkOnly)

        End Try
        Return (objNew)
    End Function

#End Region

#Region " IComparable実装 "
    Friend Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim objAngle As clsPattern = DirectCast(obj, clsPattern)
        Dim Result As Integer

        ' Sorts by AD channel and then cell, the reverse priority of clsSortByCellNo; the argument
        ' must be a clsPattern or the DirectCast above raises.
        Result = Me.mnADChNo.CompareTo(objAngle.ADChNo)
        If Result = 0 Then
            Result = Me.mnCellNo.CompareTo(objAngle.CellNo)
        End If

        Return (Result)
    End Function

#End Region

End Class
