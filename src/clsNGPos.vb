' Holds the NG-position part of an inspection recipe. It has a fixed array of per-sensor detection
' entries, a list of defect types kept sorted by ID, a list of line-range masks kept sorted with
' overlaps merged, and a two-row table of per-cell start offsets. ReadFrom and WriteTo extend the
' base recipe's text format with these sections in one fixed order, so the two must change
' together. Lookups by type ID and MaskON use BinarySearch, which relies on each list staying
' sorted through AddPDSType, MaskON, MaskOFF and file order. Only the first NoOfPosDB entries take
' part in sensor lookups, but every array slot is read, written, cloned and reset.
Imports Environment
Imports Foundation

<Serializable()> _
Partial Public Class clsNGPos : Inherits clsRecipeBase : Implements ICloneable

#Region "Member Class clsNGPosDB"
    ' Kind of judgment of an entry, stored as an Integer.
    Public Enum enuKindOfJdg
        ''' <summary>
        ''' The only named kind; entries store it in the file as its Integer value, 0.
        ''' </summary>
        OpenShort
    End Enum

    ''' <summary>
    ''' One NG-position entry for one sensor: two-stage difference spans, thresholds and mask
    ''' lengths, a sensor offset, a defect type ID, power-processing settings and moving-average
    ''' settings. ReadFrom and WriteTo handle it as two comma-separated lines plus a MvAv line.
    ''' Clone copies the arrays so that copies can be edited independently.
    ''' </summary>
    Public Class clsNGPosDB : Implements ICloneable
        Private menmKind As enuKindOfJdg
        Private mnSenNo As Short               ' センサ番号
        ''' <summary>
        ''' Index 0 is the first stage and index 1 the second. The constructor gives this array and
        ''' the two below two slots each, because TH_IDX_NO is 1.
        ''' </summary>
        Private mnDfrncSpan() As Integer      ' 初段・２段差分スパン
        Private mnThresh() As Integer         ' 初段・２段差分スレッショルド

        Private mnMaskLen() As Integer    ' 補正後のマスク長

        ''' <summary>
        ''' Matched against clsPDSType.ID. DelPDSType refuses to remove a type while an active entry
        ''' still holds its ID.
        ''' </summary>
        Private mnPDSTypeID As Integer         ' 欠陥タイプID

        ' Power関連パラメータ
        Private Structure typPower
            Dim bUsed As Boolean
            Dim l2nPower As Integer
            Dim dGain As Double
            Dim bNoiseLevelCtrl As Boolean
            Dim fNoiseLevel As Single
        End Structure
        ''' <summary>
        ''' A value-type structure, so MemberwiseClone in Clone copies these settings along with the
        ''' object.
        ''' </summary>
        Private mudtPower As typPower          ' DBLパワー
        ' 移動平均関連
        Private mudtMvAvg As clsMvAvg.typMvAvg

        ''' <summary>
        ''' Set by the constructor and replaced by ReadFrom from the first field of the entry's
        ''' first line. IdxBySenNo and IsNGPosSensor search on this value.
        ''' </summary>
        Public Property SenNo() As Short    ' センサの絶対位置
            Get
                Return mnSenNo
            End Get
            Set(ByVal Value As Short)
                mnSenNo = Value
            End Set
        End Property

        Private mnSensorOffset As Integer      ' 欠陥を見つけてから校正までの時間

        Public Property SensorOffset() As Integer
            Get
                Return mnSensorOffset
            End Get
            Set(ByVal Value As Integer)
                mnSensorOffset = Value
            End Set
        End Property

        ''' <summary>
        ''' Default property over the span array. Any index other than 0 or 1 raises an index error,
        ''' as it does for Thresh and MaskLen.
        ''' </summary>
        Default Public Property DfrncSpan(ByVal nIdx As Integer) As Integer    ' 0:初段 1:2段
            Get
                Return mnDfrncSpan(nIdx)
            End Get
            Set(ByVal Value As Integer)
                mnDfrncSpan(nIdx) = Value
            End Set
        End Property

        Public Property Thresh(ByVal nIdx As Integer) As Integer    ' 0:初段 1:2段
            Get
                Return mnThresh(nIdx)
            End Get
            Set(ByVal Value As Integer)
                mnThresh(nIdx) = Value
            End Set
        End Property

        Public Property MaskLen(ByVal nIdx As Integer) As Integer    ' 0:初段 1:2段
            Get
                Return mnMaskLen(nIdx)
            End Get
            Set(ByVal Value As Integer)
                mnMaskLen(nIdx) = Value
            End Set
        End Property

        Public Property KindOfJdg() As enuKindOfJdg
            Get
                Return menmKind
            End Get
            Set(ByVal Value As enuKindOfJdg)
                menmKind = Value
            End Set
        End Property


        Public Property PDSTypeID() As Integer  ' 欠陥タイプID
            Get
                Return mnPDSTypeID
            End Get
            Set(ByVal Value As Integer)
                mnPDSTypeID = Value
            End Set
        End Property

        Public Property PowerUsed() As Boolean
            Get
                Return mudtPower.bUsed
            End Get
            Set(ByVal Value As Boolean)
                mudtPower.bUsed = Value
            End Set
        End Property

        Public Property DblPower() As Integer
            Get
                Return mudtPower.l2nPower
            End Get
            Set(ByVal Value As Integer)
                mudtPower.l2nPower = Value
            End Set
        End Property

        Public Property GainForPower() As Double
            Get
                Return mudtPower.dGain
            End Get
            Set(ByVal Value As Double)
                mudtPower.dGain = Value
            End Set
        End Property

        ' Power処理がノイズレベル以下をノーマル判定する機能を使用/未使用
        Public Property NoiseLevelCtrl() As Boolean
            Get
                Return mudtPower.bNoiseLevelCtrl
            End Get
            Set(ByVal Value As Boolean)
                mudtPower.bNoiseLevelCtrl = Value
            End Set
        End Property
        ' boolean処理がノーマル判定するノイズレベル
        Public Property NoiseLevel() As Single
            Get
                Return mudtPower.fNoiseLevel
            End Get
            Set(ByVal Value As Single)
                mudtPower.fNoiseLevel = Value
            End Set
        End Property

        ''' <summary>
        ''' Largest span among the first nNoOfTh stages, starting from 0. With spans 400 and 2500,
        ''' nNoOfTh = 2 gives 2500, 1 gives 400 and 0 gives 0. Values above 2 run past the two-slot
        ''' array. Negative spans never raise the result above 0.
        ''' </summary>
        Public ReadOnly Property MaxSpan(ByVal nNoOfTh As Integer) As Integer ' データを取り込む長さ
            Get
                Dim nSpanMax As Integer = 0
                Dim nTh As Integer
                For nTh = 0 To nNoOfTh - 1
                    If nSpanMax < mnDfrncSpan(nTh) Then
                        nSpanMax = mnDfrncSpan(nTh)
                    End If
                Next
                Return nSpanMax
            End Get
        End Property

        Public Property MvAvUsed() As Boolean
            Get
                Return mudtMvAvg.bUsed
            End Get
            Set(ByVal Value As Boolean)
                mudtMvAvg.bUsed = Value
            End Set
        End Property

        ''' <summary>
        ''' Divides the averaging span by nSP and rounds half away from zero: span 10 with nSP 4
        ''' gives 2.5, which becomes 3. nSP must be nonzero, because CInt cannot convert the
        ''' infinity or NaN that division by zero produces.
        ''' </summary>
        Public ReadOnly Property NoOfAvrg(ByVal nSP As Integer) As Integer
            Get
                Return CInt(Math.Round(mudtMvAvg.fAvrgSpan / nSP, MidpointRounding.AwayFromZero))
            End Get
        End Property

        ''' <summary>
        ''' Divisors for NoOfAvrg2, one for each order from 0 to 2.
        ''' </summary>
        Private mfDiv() As Single = {1, 1.5, 2.5}
        ''' <summary>
        ''' Averaging count for order nOrder, forced odd: an even rounded result is raised by one.
        ''' With span 10 and nSP 1, order 0 gives 10, raised to 11. Order 1 gives 10 / 1.5 = 6.67,
        ''' rounded to 7. Order 2 gives 10 / 2.5 = 4, raised to 5. An order outside 0 to 2 returns
        ''' 1.
        ''' </summary>
        Public ReadOnly Property NoOfAvrg2(ByVal nOrder As Integer, ByVal nSP As Integer) As Integer
            Get
                Dim nNum As Integer = 1
                If 0 <= nOrder AndAlso UBound(mfDiv) >= nOrder Then
                    nNum = CInt(Math.Round((mudtMvAvg.fAvrgSpan / nSP) / mfDiv(nOrder), MidpointRounding.AwayFromZero))
                    If nNum Mod 2 = 0 Then
                        nNum = nNum + 1
                    End If
                End If
                Return nNum
            End Get
        End Property
        Public Property AvrgSpan() As Single
            Get
                Return mudtMvAvg.fAvrgSpan
            End Get
            Set(ByVal Value As Single)
                mudtMvAvg.fAvrgSpan = Value
            End Set
        End Property
        Public Property NoOfTimes() As Integer
            Get
                Return mudtMvAvg.nNoOfTimes
            End Get
            Set(ByVal Value As Integer)
                mudtMvAvg.nNoOfTimes = Value
            End Set
        End Property

        ''' <summary>
        ''' Allocates the three two-stage arrays. The power and moving-average settings stay at
        ''' their type defaults until MakeNewRecipe or ReadFrom fills them.
        ''' </summary>
        Public Sub New(ByVal nSenNo As Short)
            mnSenNo = nSenNo
            ReDim mnDfrncSpan(TH_IDX_NO)
            ReDim mnThresh(TH_IDX_NO)   ' 0:初段 1:2段
            ReDim mnMaskLen(TH_IDX_NO)
        End Sub

        ''' <summary>
        ''' Parses one entry from the current reader position. It reads a ten-field line, a
        ''' five-field power line and, for nVersion 1025 or above, a moving-average line whose first
        ''' field is a tag. Any conversion or missing-field error jumps to ErrorHandler, shows a
        ''' message and returns False, and fields already read stay changed. For lower versions
        ''' ClearMvAv resets the moving-average settings, and CopyOldVal can fill them afterwards.
        ''' </summary>
        Public Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As Boolean
            On Error GoTo ErrorHandler
            ' 1行目
            Dim strWk() As String = Split(tfp.ReadLine(), ",")
            mnSenNo = CShort(strWk(0))              ' センサ番号
            mnDfrncSpan(0) = CInt(strWk(1))   ' 初段スパン
            mnDfrncSpan(1) = CInt(strWk(2))   ' ２段スパン
            mnThresh(0) = CInt(strWk(3))      ' 初段スレッショルド
            mnThresh(1) = CInt(strWk(4))      ' ２段スレッショルド
            mnSensorOffset = CInt(strWk(5))         ' センサオフセット
            mnMaskLen(0) = CInt(strWk(6))     ' 初段マスク長
            mnMaskLen(1) = CInt(strWk(7))     ' ２段マスク長
            menmKind = CType(CInt(strWk(8)), enuKindOfJdg)
            mnPDSTypeID = CInt(strWk(9))            ' パルステクタタイプID
            ' Set before the remaining lines are read; a later error still overrides it through
            ' ErrorHandler.
            ReadFrom = True

            ' 2行目
            strWk = Split(tfp.ReadLine(), ",")
            ' The file holds 0 or 1 here, because WriteTo negates CInt(True), which is -1. Any
            ' nonzero integer converts to True.
            mudtPower.bUsed = CInt(strWk(0))    ' DBLパワーを採用するか？
            mudtPower.l2nPower = CInt(strWk(1))    ' DBLパワー
            mudtPower.dGain = CDbl(strWk(2))    ' ゲイン
            mudtPower.bNoiseLevelCtrl = CInt(strWk(3))
            mudtPower.fNoiseLevel = CSng(strWk(4))

            ' v1.25.0以降
            If 1025 <= nVersion Then
                ' 3行目 移動平均関連
                strWk = Split(tfp.ReadLine(), ",")
                ' Field 0 is the MvAv tag written by WriteTo and is not checked.
                mudtMvAvg.bUsed = CInt(strWk(1))    ' 移動平均を採用するか？
                mudtMvAvg.fAvrgSpan = CSng(strWk(2))    ' 移動平均スパン
                mudtMvAvg.nNoOfTimes = CShort(strWk(3))    ' 移動平均回数
                Exit Function
            Else
                ' Versions below 1025 have no moving-average line, so nothing is consumed and the
                ' settings take the ClearMvAv defaults.
                ClearMvAv()
            End If
            Exit Function


ErrorHandler:
            ReadFrom = False
            MsgBox(Me.GetType.ToString & ".ReadFrom[" & Err.Number & "]" & _
                Err.Description, , My.Application.Info.Title)
        End Function

        ''' <summary>
        ''' Writes the entry in the layout ReadFrom parses, so the field order here and there must
        ''' stay identical. Booleans are written as 1 or 0 by negating CInt, because CInt(True) is
        ''' -1.
        ''' </summary>
        Public Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
            On Error GoTo ErrorHandler

            sw.WriteLine("{0},{1},{2},{3},{4},{5},{6},{7},{8},{9}", _
                         mnSenNo, _
                         mnDfrncSpan(0), _
                         mnDfrncSpan(1), _
                         mnThresh(0), _
                         mnThresh(1), _
                         mnSensorOffset, _
                         mnMaskLen(0), _
                         mnMaskLen(1), _
                         CInt(menmKind), _
                         mnPDSTypeID)

            sw.WriteLine("{0},{1},{2},{3},{4}", _
                         -CInt(mudtPower.bUsed), _
                         mudtPower.l2nPower, _
                         mudtPower.dGain, _
                         -CInt(mudtPower.bNoiseLevelCtrl), _
                         mudtPower.fNoiseLevel)


            ' Written every time, whatever the version. ReadFrom consumes it only when the version
            ' passed in is 1025 or above, so writing and reading must agree on that version.
            sw.WriteLine("MvAv,{0},{1},{2}", _
                            -CInt(mudtMvAvg.bUsed), _
                            mudtMvAvg.fAvrgSpan, _
                            mudtMvAvg.nNoOfTimes)

            Return True

ErrorHandler:
            WriteTo = False
            MsgBox(Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & _
                Err.Description, , My.Application.Info.Title)

        End Function

        ''' <summary>
        ''' Resets every setting to fixed defaults tied to type nTypeID. The sensor number is left
        ''' unchanged, so an entry keeps the number the outer OnNew gave it.
        ''' </summary>
        Public Sub MakeNewRecipe(ByVal nTypeID As Integer)
            On Error GoTo ErrorHandler
            mnPDSTypeID = nTypeID


            mnDfrncSpan(0) = 400
            mnDfrncSpan(1) = 2500

            mnThresh(0) = 400
            mnThresh(1) = 600
            mnSensorOffset = 0
            mnMaskLen(0) = 2000
            mnMaskLen(1) = 2000
            menmKind = enuKindOfJdg.OpenShort
            mudtPower.bUsed = False
            mudtPower.l2nPower = 2
            mudtPower.dGain = 100
            mudtPower.bNoiseLevelCtrl = False
            mudtPower.fNoiseLevel = 0.1
            ClearMvAv()   ' 移動平均処理
            Exit Sub

ErrorHandler:
            MsgBox(Me.GetType.ToString & ".MakeNewRecipe[" & Err.Number & "]" & _
                Err.Description, , _
                My.Application.Info.Title)
        End Sub

        ''' <summary>
        ''' Acts only for nVersion below 1025. It takes the entry's moving-average settings from
        ''' refMvAv, looked up by this entry's sensor number, in place of the ClearMvAv defaults
        ''' that ReadFrom set for such versions.
        ''' </summary>
        Public Sub CopyOldVal(ByVal nVersion As Integer, ByVal refMvAv As clsMvAvg)
            If 1025 > nVersion Then
                ' refMvAv's default property, indexed by sensor number, supplies the used flag.
                mudtMvAvg.bUsed = refMvAv(mnSenNo)
                mudtMvAvg.fAvrgSpan = refMvAv.AvrgSpan(mnSenNo)
                mudtMvAvg.nNoOfTimes = refMvAv.NoOfTimes(mnSenNo)
            End If
        End Sub

        Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
            Return Clone()
        End Function

        ''' <summary>
        ''' MemberwiseClone copies value fields and the power and moving-average structures, but the
        ''' three arrays would still be shared, so each is reallocated and copied. mfDiv stays
        ''' shared; nothing here writes to it.
        ''' </summary>
        Public Shadows Function Clone() As clsNGPosDB
            Dim objCln As clsNGPosDB = _
                CType(MemberwiseClone(), clsNGPosDB)
            With objCln
                ReDim .mnDfrncSpan(UBound(mnDfrncSpan))
                Array.Copy(mnDfrncSpan, .mnDfrncSpan, mnDfrncSpan.Length)
                ReDim .mnThresh(UBound(mnThresh))
                Array.Copy(mnThresh, .mnThresh, mnThresh.Length)
                ReDim .mnMaskLen(UBound(mnMaskLen))
                Array.Copy(mnMaskLen, .mnMaskLen, mnMaskLen.Length)
            End With
            Return objCln
        End Function

#Region "移動平均処理"

        ''' <summary>
        ''' Turns the moving average off with a span of 1 and one pass.
        ''' </summary>
        Protected Sub ClearMvAv()  ' 移動平均処理
            On Error GoTo ErrorHandler
            mudtMvAvg.bUsed = False
            mudtMvAvg.fAvrgSpan = 1
            mudtMvAvg.nNoOfTimes = 1
            Exit Sub
ErrorHandler:
            MsgBox(Me.GetType.ToString & ".ClearMvAv[" & Err.Number & "]" & _
                Err.Description, , My.Application.Info.Title)
        End Sub

#End Region

    End Class
#End Region

#Region "Member Class clsPDSType"
    Partial Public Class clsPDSType : Implements IComparable, ICloneable
        Private mstrName As String
        Private mnNoOfDetect As Short  ' 1ラインあたりの欠陥数
        ''' <summary>
        ''' Fixed at construction. CompareTo orders types by ID alone, so a probe carrying only the
        ''' wanted ID is enough for BinarySearch to find a type.
        ''' </summary>
        Public ReadOnly ID As Integer  ' 欠陥タイプID

        Public Property Name() As String
            Get
                Return mstrName
            End Get
            Set(ByVal Value As String)
                mstrName = Value
            End Set
        End Property

        Public Property NoOfDetect() As Short
            Get
                Return mnNoOfDetect
            End Get
            Set(ByVal Value As Short)
                mnNoOfDetect = Value
            End Set
        End Property

        Public Sub New(ByVal nID As Integer, ByRef strName As String, ByVal nNoOfDetect As Short)
            ID = nID
            mstrName = strName
            mnNoOfDetect = nNoOfDetect
        End Sub

        ''' <summary>
        ''' Compares IDs only; obj must be a clsPDSType or the CType raises an error. Two types with
        ''' the same ID compare equal whatever their names, which is how AddPDSType detects
        ''' duplicates.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer _
            Implements IComparable.CompareTo

            Return ID.CompareTo(CType(obj, clsPDSType).ID)
        End Function

        Public Overloads Shared Function ReadFrom _
            (ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As clsPDSType
            On Error GoTo ErrorHandler
            Dim strWk() As String = Split(tfp.ReadLine(), ",")
            ' Fields are ID, name and detections per line. WriteTo writes the name unquoted, so
            ' the name is every field between the first and the last.
            Dim objType As New clsPDSType(CInt(strWk(0)), String.Join(",", strWk, 1, UBound(strWk) - 1), CShort(strWk(UBound(strWk))))
            Return objType

ErrorHandler:
            MsgBox("clsNGPos.ReadFrom[" & Err.Number & "]" & Err.Description, _
                , My.Application.Info.Title)
            Return Nothing
        End Function

        Public Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean

            On Error GoTo ErrorHandler
            ' The name is written as is, commas included; ReadFrom's join of the middle fields
            ' restores it.
            sw.WriteLine("{0},{1},{2}", ID, mstrName, mnNoOfDetect)

            Return True

ErrorHandler:
            WriteTo = False
            MsgBox(Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & _
                Err.Description, , My.Application.Info.Title)
        End Function

        Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
            Return Clone()
        End Function

        ''' <summary>
        ''' A shallow copy is enough because the fields are an Integer, a Short and an immutable
        ''' String.
        ''' </summary>
        Public Shadows Function Clone() As clsPDSType
            Dim objCln As clsPDSType = _
                CType(MemberwiseClone(), clsPDSType)
            Return objCln
        End Function
    End Class

#End Region

#Region "clsPDSMask"
    ''' <summary>
    ''' An inclusive range of line numbers to mask. The constructor orders the two ends, and
    ''' CompareTo sorts by start, then end. The outer MaskON, DoMerge, MaskOFF and IsInMask work on
    ''' lists of these.
    ''' </summary>
    Public Class clsPDSMask : Implements IComparable, ICloneable

        Private mnBgnLine As Integer    ' Mask対象のラインNo（始点）
        Private mnEndLine As Integer    ' Mask対象のラインNo（終点）

        ''' <summary>
        ''' The setters do not reorder the ends. MaskOFF uses them to trim a range and then drops
        ''' any result whose start passes its end.
        ''' </summary>
        Public Property BgnLine() As Integer
            Get
                Return mnBgnLine
            End Get
            Set(ByVal Value As Integer)
                mnBgnLine = Value
            End Set
        End Property

        Public Property EndLine() As Integer
            Get
                Return mnEndLine
            End Get
            Set(ByVal Value As Integer)
                mnEndLine = Value
            End Set
        End Property

        ''' <summary>
        ''' Swaps the arguments when they come in reverse, so New clsPDSMask(40, 10) holds 10 to 40.
        ''' </summary>
        Sub New(ByVal nBgnLine As Integer, ByVal nEndLine As Integer)
            If nBgnLine <= nEndLine Then
                mnBgnLine = nBgnLine
                mnEndLine = nEndLine
            Else
                mnBgnLine = nEndLine
                mnEndLine = nBgnLine
            End If
        End Sub

        Public Overloads Shared Function ReadFrom _
                (ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As clsPDSMask
            On Error GoTo ErrorHandler
            Dim strWk() As String = Split(tfp.ReadLine(), ",")
            ' Two fields, start and end; the constructor reorders them if needed. A short or
            ' non-numeric line goes to the handler and returns Nothing.
            Return New clsPDSMask(CInt(strWk(0)), CInt(strWk(1)))
ErrorHandler:
            MsgBox("clsPDSMask.ReadFrom[" & Err.Number & "]" & Err.Description, , My.Application.Info.Title)
            Return Nothing
        End Function

        Public Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
            On Error GoTo ErrorHandler
            sw.WriteLine("{0},{1}", mnBgnLine, mnEndLine)
            Return True
ErrorHandler:
            WriteTo = False
            MsgBox(Me.GetType.ToString & "clsPDSMask.WriteTo[" & Err.Number & "]" & Err.Description, , My.Application.Info.Title)
        End Function

        ''' <summary>
        ''' Orders by start line, then by end line, so [10-20] precedes [10-30] and both precede
        ''' [15-18]. It returns 0 only when both ends match, which is when MaskON replaces an entry
        ''' instead of inserting one.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer _
                Implements System.IComparable.CompareTo
            Dim objPDSMask As clsPDSMask = CType(obj, clsPDSMask)
            CompareTo = mnBgnLine.CompareTo(objPDSMask.BgnLine)
            If 0 = CompareTo Then
                CompareTo = mnEndLine.CompareTo(objPDSMask.EndLine)
            End If
        End Function

        Private Function ICloneable_Clone() As Object Implements _
            System.ICloneable.Clone
            Return Clone()
        End Function

        ''' <summary>
        ''' A shallow copy, since both fields are Integers.
        ''' </summary>
        Public Shadows Function Clone() As clsPDSMask
            Dim objCln As clsPDSMask = _
                CType(MemberwiseClone(), clsPDSMask)
            Return objCln
        End Function

    End Class
#End Region

    ''' <summary>
    ''' Highest stage index. clsNGPosDB arrays are sized 0 to this value, which gives two stages.
    ''' </summary>
    Const TH_IDX_NO As Integer = 1

    ''' <summary>
    ''' Stored by Initialize and released in OnDispose. Clone leaves it shared with the copy.
    ''' </summary>
    Private mrefEnvVars As clsEnvVars

    ''' <summary>
    ''' The constructor fixes this at four slots. Only the first mnNoOfPosDB are searched by sensor
    ''' number, but ReadFrom, WriteTo, MakeNewRecipe and Clone handle every slot.
    ''' </summary>
    Private mobjNGPosDB() As clsNGPosDB
    Private mnNoOfPosDB As Short  ' DBの数
    ''' <summary>
    ''' Kept sorted by ID so that BinarySearch lookups work. OnNew and Clone wrap it with
    ''' ArrayList.Synchronized.
    ''' </summary>
    Private malPDSType As ArrayList
    ''' <summary>
    ''' Dimension 0 has two rows and dimension 1 has one column per cell. StartOffset takes the cell
    ''' first but indexes the row first.
    ''' </summary>
    Private mnStartOffset(,) As Integer  ' [y, x] y:0 初段スタートOffset, y:1 終了段スタート位置

    ''' <summary>
    ''' Kept in CompareTo order; MaskON merges overlapping ranges after each insertion.
    ''' </summary>
    Private malPDSMask As ArrayList ' Mask処理

    ''' <summary>
    ''' Default property: True when any of the first mnNoOfPosDB entries has this sensor number. It
    ''' does not check mbValid.
    ''' </summary>
    Default Public ReadOnly Property IsNGPosSensor(ByVal nSenNo As Short) As Boolean
        Get
            Dim nIdx As Integer
            Dim bFound As Boolean = False
            For nIdx = 0 To mnNoOfPosDB - 1
                If nSenNo = mobjNGPosDB(nIdx).SenNo Then
                    bFound = True
                    Exit For
                End If
            Next
            Return bFound
        End Get
    End Property

    ''' <summary>
    ''' Reads as 0 and ignores writes while mbValid is False; a write marks the recipe modified.
    ''' Values must stay within the four array slots, because the setter does not resize mobjNGPosDB
    ''' and the searches walk up to this count.
    ''' </summary>
    Public Property NoOfPosDB() As Short
        Get
            If Not mbValid Then
                Return 0
            End If
            Return mnNoOfPosDB
        End Get
        Set(ByVal Value As Short)
            If Not mbValid Then
                Exit Property
            End If
            mnNoOfPosDB = Value
            mbModified = True
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing when mbValid is False or nIdx is outside 0 to NoOfPosDB - 1, and the setter
    ''' ignores such indexes. The returned entry is the stored object, not a copy.
    ''' </summary>
    Public Property NGPosDB(ByVal nIdx As Integer) As clsNGPosDB
        Get
            If Not mbValid Then
                Return Nothing
            End If
            If (0 <= nIdx) AndAlso (mnNoOfPosDB > nIdx) Then
                Return (mobjNGPosDB(nIdx))
            End If
        End Get
        Set(ByVal Value As clsNGPosDB)
            If Not mbValid Then
                Exit Property
            End If
            If (0 <= nIdx) AndAlso (mnNoOfPosDB > nIdx) Then
                mobjNGPosDB(nIdx) = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' IdxBySenNo returns -1 for an unknown sensor, and that value is used directly as the array
    ''' index, so nSenNo must belong to an active entry.
    ''' </summary>
    Public ReadOnly Property NGPosDBBySenNo(ByVal nSenNo As Short) As clsNGPos.clsNGPosDB
        Get
            If Not mbValid Then
                Return Nothing
            End If
            Dim nIdx As Integer = IdxBySenNo(nSenNo)
            Return (mobjNGPosDB(nIdx))
        End Get
    End Property

    ''' <summary>
    ''' Sensor number of the first active entry whose SensorOffset is 0. Example: sensors 5, 6 and 7
    ''' with offsets 3, 0 and 0 give 6. If no entry has offset 0, entry 0's sensor number is
    ''' returned, even when NoOfPosDB is 0.
    ''' </summary>
    Public ReadOnly Property MainSenNo() As Short ' スレーブの場合、オフセット０のセンサの絶対位置を返す
        Get
            Dim nNgDbIdx As Integer
            For nNgDbIdx = 0 To mnNoOfPosDB - 1
                If 0 = mobjNGPosDB(nNgDbIdx).SensorOffset Then
                    Return mobjNGPosDB(nNgDbIdx).SenNo
                End If
            Next
            Return mobjNGPosDB(0).SenNo
        End Get
    End Property
    ' NGPosDBのIndexをセンサ番号から求める
    ' Remarks : -1が返された場合はIndexがみつかっていないので、データを無視する
    ' 　　　　　 NGPosDBを全てログを取れればNGPosDBは全てのセンサ分用意できるのであるが
    ' 　　　　　 リソースなどの問題で隙間だらけである。
    Public ReadOnly Property IdxBySenNo(ByVal nSenNo As Short) As Short
        Get
            Dim nIdx As Integer
            ' Linear scan of the first mnNoOfPosDB entries; if two entries share a number, the
            ' first match wins.
            Dim nFoundIdx As Short = -1
            For nIdx = 0 To mnNoOfPosDB - 1
                If mobjNGPosDB(nIdx).SenNo = nSenNo Then
                    nFoundIdx = nIdx
                    Exit For
                End If
            Next
            Return nFoundIdx
        End Get
    End Property

    Public ReadOnly Property PDSTypeNameByID(ByVal nID As Integer) As String  ' 欠陥タイプID
        Get
            With malPDSType
                ' The probe carries only the ID, because CompareTo ignores the name and count.
                ' This needs malPDSType sorted by ID. An unknown ID returns an empty string.
                Dim nIdx As Integer = .BinarySearch(New clsPDSType(nID, "", 1))
                If 0 <= nIdx Then
                    Return (CType(malPDSType(nIdx), clsPDSType).Name)
                Else
                    Return ""
                End If
            End With
        End Get
    End Property

    Public ReadOnly Property PDSTypeNameList() As String()
        Get
            ' An empty list returns Nothing rather than an empty array, so callers must test for
            ' Nothing. Names come in list order, which is ascending ID.
            If 0 >= malPDSType.Count Then
                Return Nothing
            End If

            Dim nIdx As Integer
            Dim objType As clsPDSType
            Dim arrWk(malPDSType.Count - 1) As String

            nIdx = 0
            For Each objType In malPDSType
                arrWk(nIdx) = objType.Name
                nIdx = nIdx + 1
            Next
            Return arrWk
        End Get
    End Property

    ''' <summary>
    ''' Works like PDSTypeNameList but returns IDs, so element i here matches element i there.
    ''' </summary>
    Public ReadOnly Property PDSTypeIDList() As Integer()
        Get
            If 0 >= malPDSType.Count Then
                Return Nothing
            End If

            Dim nIdx As Integer
            Dim objType As clsPDSType
            Dim arrWk(malPDSType.Count - 1) As Integer

            nIdx = 0
            For Each objType In malPDSType
                arrWk(nIdx) = objType.ID
                nIdx = nIdx + 1
            Next
            Return arrWk
        End Get
    End Property


    ''' <summary>
    ''' Returns the live list, not a copy. A list assigned here replaces it without checks and must
    ''' be sorted by ID for the BinarySearch lookups.
    ''' </summary>
    Public Property PDSTypes() As ArrayList
        Get
            Return malPDSType
        End Get
        Set(ByVal values As ArrayList)
            malPDSType = values
        End Set
    End Property

    ''' <summary>
    ''' A new synchronized list of cloned types. Changes to it do not reach this recipe unless the
    ''' list is assigned back through PDSTypes.
    ''' </summary>
    Public ReadOnly Property PDSTypesClone() As System.Collections.ArrayList
        Get
            Dim objType As clsPDSType
            Dim alWk As New ArrayList
            ' 新規アイテムの暫定追加
            alWk = ArrayList.Synchronized(alWk)
            For Each objType In malPDSType
                alWk.Add(objType.Clone)
            Next
            Return alWk
        End Get
    End Property

    ''' <summary>
    ''' Looks up by list position, not by ID; position 0 holds the lowest ID.
    ''' </summary>
    Public ReadOnly Property PDSTypeIDByIdx(ByVal nIdx As Integer) As Integer ' 欠陥タイプID
        Get
            Return CType(malPDSType(nIdx), clsPDSType).ID
        End Get
    End Property

    ''' <summary>
    ''' Finds the type by BinarySearch on its ID and returns its detections per line. An unknown ID
    ''' gives 0.
    ''' </summary>
    Public ReadOnly Property NoOfDetect(ByVal nID As Integer) As Short
        Get
            With malPDSType
                Dim nIdx As Integer = .BinarySearch(New clsPDSType(nID, "", 1))
                If 0 <= nIdx Then
                    Return (CType(malPDSType(nIdx), clsPDSType).NoOfDetect)
                Else
                    Return 0
                End If
            End With
        End Get
    End Property

    ''' <summary>
    ''' Looks up by list position; NoOfDetect above takes an ID instead.
    ''' </summary>
    Public ReadOnly Property NoOfDtctByIdx(ByVal nIdx As Integer) As Integer  ' 欠陥タイプID
        Get
            Return CType(malPDSType(nIdx), clsPDSType).NoOfDetect
        End Get
    End Property

    ''' <summary>
    ''' Looks up by list position; PDSTypeNameByID takes an ID.
    ''' </summary>
    Public ReadOnly Property PDSTypeNameByIdx(ByVal nIdx As Integer) As String  ' 欠陥タイプID
        Get
            Return CType(malPDSType(nIdx), clsPDSType).Name
        End Get
    End Property

    ' PDSTypeのプロパティ
    Public ReadOnly Property PDSType(ByVal nIdx As Integer) As clsPDSType  ' 欠陥タイプ
        Get
            ' Returns the stored object, so edits to it change this recipe directly.
            Return CType(malPDSType(nIdx), clsPDSType)
        End Get
    End Property

    ' PDSTypeの数
    Public ReadOnly Property NoOfPDSType() As Short
        Get
            ' CShort overflows once the list holds more than 32767 types.
            Return CShort(malPDSType.Count)
        End Get
    End Property

    ' ArrayListへの登録番号 = ID
    Public ReadOnly Property NewTypeID() As Integer  ' 新規種類のID
        Get
            ' One more than the largest ID in the list, or 0 when the list is empty. Example: IDs
            ' 0, 2 and 5 give 6. IDs below the maximum that DelPDSType freed are not reused.
            Dim nIdx As Integer
            Dim nMax As Integer = -1
            Dim nWk As Integer
            For nIdx = 0 To malPDSType.Count - 1
                nWk = CType(malPDSType(nIdx), clsPDSType).ID
                If nMax < nWk Then
                    nMax = nWk
                End If
            Next
            Return nMax + 1
        End Get
    End Property

    ''' <summary>
    ''' nCellNo picks the column and nIdx the row (0 or 1), and the array is indexed row first.
    ''' Reads 0 and ignores writes while mbValid is False, and writes mark the recipe modified.
    ''' MakeNewRecipe or ReadFrom must already have sized the array.
    ''' </summary>
    Public Property StartOffset(ByVal nCellNo As Short, ByVal nIdx As Short) As Integer
        Get
            If Not mbValid Then
                Return 0
            End If
            Return mnStartOffset(nIdx, nCellNo)
        End Get
        Set(ByVal value As Integer)
            If Not mbValid Then
                Exit Property
            End If
            mnStartOffset(nIdx, nCellNo) = value
            mbModified = True
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored array itself, so changes made through it do not set mbModified. The
    ''' setter takes the array as given, without checking its shape.
    ''' </summary>
    Public Property StartOffsetArray() As Integer(,)
        Get
            If Not mbValid Then
                Return Nothing
            End If
            Return mnStartOffset
        End Get
        Set(ByVal values As Integer(,))
            If Not mbValid Then
                Exit Property
            End If
            mnStartOffset = values
            mbModified = True
        End Set
    End Property

    '====================
    ' PDSMask処理
    '====================
    Public Property PDSMasks() As ArrayList
        Get
            ' Returns the live list. An assigned list must be in CompareTo order for MaskON's
            ' BinarySearch.
            Return malPDSMask
        End Get
        Set(ByVal values As ArrayList)
            malPDSMask = values
        End Set
    End Property

    ''' <summary>
    ''' A synchronized list of cloned masks, detached from this recipe.
    ''' </summary>
    Public ReadOnly Property PDSMasksClone() As System.Collections.ArrayList
        Get
            Dim objMask As clsPDSMask
            Dim alWk As New ArrayList
            ' 新規アイテムの暫定追加
            alWk = ArrayList.Synchronized(alWk)
            For Each objMask In malPDSMask
                alWk.Add(objMask.Clone)
            Next
            Return alWk
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 for a sensor with no active entry, and otherwise that entry's MaxSpan over its
    ''' first nNoOfTh stages.
    ''' </summary>
    Public ReadOnly Property MaxSpan(ByVal nSenNo As Short, _
            ByVal nNoOfTh As Integer) As Integer ' データを取り込む長さ
        Get
            Dim nSpanMax As Integer = 0
            Dim nIdx As Integer = IdxBySenNo(nSenNo)
            If 0 <= nIdx Then
                nSpanMax = mobjNGPosDB(nIdx).MaxSpan(nNoOfTh)
            End If
            Return nSpanMax
        End Get
    End Property

    ''' <summary>
    ''' Adds a range and merges overlaps. BinarySearch either finds an exact match (same start and
    ''' end) to replace, or returns the bitwise complement of the insertion point. Example: with
    ''' [10-20] and [30-40], adding [15-35] inserts at 1, then merges to [10-35], [30-40] and next
    ''' to [10-40]. The object itself is stored, so MaskOFF may later trim it in place.
    ''' </summary>
    Public Sub MaskON(ByRef objMask As clsPDSMask)
        On Error GoTo ErrorHandler
        Dim nIdx As Integer = malPDSMask.BinarySearch(objMask)
        If 0 <= nIdx Then   ' すでに登録されている場合
            malPDSMask(nIdx) = objMask
        Else            ' 登録されていない場合
            malPDSMask.Insert(Not nIdx, objMask)
        End If
        ' Each DoMerge pass joins separate neighbour pairs only, so passes repeat until one makes
        ' no change.
        Do While DoMerge()
        Loop
        Exit Sub

ErrorHandler:
        clsUtility.MyMsgBox(LogPathAtNew, _
            Me.GetType.ToString & ".MaskON[" & Err.Number & "]" & Err.Description, _
            My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub


    ''' <summary>
    ''' One merge pass over the sorted list. A pair whose second range starts at or before the first
    ''' one's end becomes one range, and the pair is then skipped, so a chain of three overlapping
    ''' ranges needs two passes. Ranges that only touch, such as [10-20] and [21-30], are not
    ''' merged. Returns True if any pair merged. A merged range keeps the first start, so the list
    ''' stays sorted.
    ''' </summary>
    Private Function DoMerge() As Boolean
        On Error GoTo ErrorHandler
        DoMerge = False
        If 1 >= malPDSMask.Count Then
            Exit Function
        End If
        Dim alWk As New ArrayList
        alWk = ArrayList.Synchronized(alWk)
        Dim idx As Integer
        Dim objP As clsPDSMask
        Dim objN As clsPDSMask
        For idx = 0 To malPDSMask.Count - 1
            ' The last element has no neighbour, so it is copied as it is unless the previous
            ' iteration merged it.
            If idx < malPDSMask.Count - 1 Then
                objP = CType(malPDSMask(idx), clsPDSMask)
                objN = CType(malPDSMask(idx + 1), clsPDSMask)
                If objN.BgnLine <= objP.EndLine Then   ' 連続、もしくは重なっていれば
                    ' Keeps the further end: [10-40] followed by [15-20] stays [10-40], and the
                    ' inner range is dropped.
                    If objP.EndLine <= objN.EndLine Then
                        alWk.Add(New clsPDSMask(objP.BgnLine, objN.EndLine))
                    Else
                        alWk.Add(objP)
                    End If
                    idx = idx + 1
                    DoMerge = True
                Else
                    alWk.Add(objP)
                End If
            Else
                alWk.Add(malPDSMask(idx))
            End If
        Next
        ' Replaces the list rather than editing it; the new list is synchronized like the old one.
        malPDSMask = alWk
        Exit Function

ErrorHandler:
        clsUtility.MyMsgBox(LogPathAtNew, _
            Me.GetType.ToString & ".DoMerge[" & Err.Number & "]" & Err.Description, _
            My.Application.Info.Title, MsgBoxStyle.OkOnly)

    End Function

    ''' <summary>
    ''' Removes the inclusive range objMask from every mask. Each mask is dropped when covered,
    ''' trimmed at the end or start when overlapped on one side, split in two when it strictly
    ''' contains objMask, or kept. Example: [10-40] less [20-30] gives [10-19] and [31-40]. Trimmed
    ''' masks are the stored objects changed in place, so references held elsewhere see the change,
    ''' but clones from PDSMasksClone do not. The result keeps the sorted order.
    ''' </summary>
    Public Sub MaskOFF(ByRef objMask As clsPDSMask)

        On Error GoTo ErrorHandler

        If malPDSMask.Count <= 0 Then
            Exit Sub
        End If
        Dim alWk As New ArrayList
        alWk = ArrayList.Synchronized(alWk)
        Dim idx As Integer
        Dim objP As clsPDSMask
        Dim objC As clsPDSMask
        For idx = 0 To malPDSMask.Count - 1
            objP = CType(malPDSMask(idx), clsPDSMask)
            If objMask.BgnLine <= objP.BgnLine AndAlso _
                objP.EndLine <= objMask.EndLine Then
                ' objPはobjMaskに吸収される
            ElseIf objMask.BgnLine <= objP.EndLine AndAlso _
                objP.EndLine <= objMask.EndLine Then
                ' Overlap on the tail only: [10-25] less [20-30] becomes [10-19].
                objP.EndLine = objMask.BgnLine - 1
                If objP.BgnLine <= objP.EndLine Then
                    alWk.Add(objP)
                End If
            ElseIf objP.BgnLine <= objMask.EndLine AndAlso _
                objMask.BgnLine <= objP.BgnLine Then
                ' Overlap on the head only: [25-40] less [20-30] becomes [31-40].
                objP.BgnLine = objMask.EndLine + 1
                If objP.BgnLine <= objP.EndLine Then
                    alWk.Add(objP)
                End If
            ElseIf objP.BgnLine < objMask.BgnLine AndAlso _
                 objMask.EndLine < objP.EndLine Then
                ' objMask lies strictly inside this mask, so two new pieces replace the original,
                ' which is dropped.
                objC = New clsPDSMask(objP.BgnLine, objMask.BgnLine - 1)
                If objC.BgnLine <= objC.EndLine Then
                    alWk.Add(objC)
                End If
                objC = New clsPDSMask(objMask.EndLine + 1, objP.EndLine)
                If objC.BgnLine <= objC.EndLine Then
                    alWk.Add(objC)
                End If
            Else
                ' No overlap, so the mask is kept unchanged.
                alWk.Add(objP)
            End If
        Next
        malPDSMask = alWk
        Exit Sub

ErrorHandler:
        clsUtility.MyMsgBox(LogPathAtNew, _
            Me.GetType.ToString & ".MaskOFF[" & Err.Number & "]" & Err.Description, _
            My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>
    ''' True when any mask covers nXLineNo, ends included; an empty list gives False. The scan is
    ''' linear, so it does not depend on sort order.
    ''' </summary>
    Public Function IsInMask(ByVal nXLineNo As Integer) As Boolean

        On Error GoTo ErrorHandler
        Dim objMask As clsPDSMask
        IsInMask = False
        For Each objMask In malPDSMask
            With objMask
                If .BgnLine <= nXLineNo AndAlso nXLineNo <= .EndLine Then
                    IsInMask = True
                    Exit For
                End If
            End With
        Next
        Exit Function
ErrorHandler:
        clsUtility.MyMsgBox(LogPathAtNew, _
            Me.GetType.ToString & ".IsInMask[" & Err.Number & "]" & Err.Description, _
            My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    ''' <summary>
    ''' Inserts a new type at its sorted place. If the ID already exists, it returns False and
    ''' leaves the list unchanged. Example: with IDs 0 and 3, adding 2 makes BinarySearch return -2,
    ''' and Not -2 is 1, so the type goes between them. An error also returns False.
    ''' </summary>
    Public Function AddPDSType(ByVal nID As Integer, ByRef strName As String, _
                       ByVal nNoOfDetect As Short) As Boolean
        On Error GoTo ErrorHandler
        Dim objNew As New clsPDSType(nID, strName, nNoOfDetect)

        With malPDSType
            Dim nIdx As Integer = .BinarySearch(objNew)
            If 0 > nIdx Then
                nIdx = Not nIdx
                .Insert(nIdx, objNew)
                Return True
            End If
            Return False
        End With

ErrorHandler:
        clsUtility.MyMsgBox(LogPathAtNew, _
            Me.GetType.ToString & ".AddPDSType[" & Err.Number & "]" & Err.Description, _
            My.Application.Info.Title, MsgBoxStyle.OkOnly)

    End Function

    ''' <summary>
    ''' Returns False without deleting while any active entry uses the ID, and also for an ID not in
    ''' the list. Entries beyond NoOfPosDB are not checked.
    ''' </summary>
    Public Function DelPDSType(ByVal nID As Integer) As Boolean
        On Error GoTo ErrorHandler

        Dim nNgDbIdx As Integer
        Dim objPDSType As New clsPDSType(nID, "", 1)
        DelPDSType = False
        With malPDSType

            ' NGポジションDBで使用しているかチェック
            For nNgDbIdx = 0 To mnNoOfPosDB - 1
                If nID = mobjNGPosDB(nNgDbIdx).PDSTypeID Then
                    Exit Function   ' 使用中はDelしない
                End If
            Next

            ' DBのタイプ情報から削除
            Dim nIdx As Integer = .BinarySearch(objPDSType)
            If 0 <= nIdx Then
                .RemoveAt(nIdx)
                Return True
            End If
            Exit Function
        End With

ErrorHandler:
        clsUtility.MyMsgBox(LogPathAtNew, _
            Me.GetType.ToString & ".DelPDSType[" & Err.Number & "]" & Err.Description, _
            My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    ''' <summary>
    ''' The array is sized before OnNew, because OnNew fills every slot.
    ''' </summary>
    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        ReDim mobjNGPosDB(3)    ' MakeNewRecipeで4つ使用
        OnNew()
    End Sub

    ''' <summary>
    ''' Resets to an empty state: no active entries, four entries numbered 0 to 3 with
    ''' default-valued settings, and empty synchronized type and mask lists. mnStartOffset is not
    ''' allocated here; MakeNewRecipe or ReadFrom sizes it.
    ''' </summary>
    Protected Overrides Sub OnNew()
        On Error GoTo ErrorHandler
        mnNoOfPosDB = 0         ' DBの数
        Dim nIdx As Integer
        For nIdx = 0 To UBound(mobjNGPosDB)
            mobjNGPosDB(nIdx) = New clsNGPosDB(CShort(nIdx))
        Next
        malPDSType = New ArrayList
        malPDSType = ArrayList.Synchronized(malPDSType)
        malPDSMask = New ArrayList  ' Maskクラス
        malPDSMask = ArrayList.Synchronized(malPDSMask)
        Exit Sub
ErrorHandler:
        clsUtility.MyMsgBox(LogPathAtNew, _
             Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description, _
             My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>
    ''' Stores the caller's environment object by reference; OnDispose clears it.
    ''' </summary>
    Public Sub Initialize(ByRef objEnvVars As clsEnvVars)
        mrefEnvVars = objEnvVars
    End Sub

    ''' <summary>
    ''' Builds a default recipe. It has one type, Standard, with ID 0 and one detection per line,
    ''' and no masks. All four entries are active with default settings and type 0, and start
    ''' offsets are zeroed for nCells cells. The base recipe is set up last.
    ''' </summary>
    Public Overrides Sub MakeNewRecipe(ByRef strWorkName As String, _
        ByVal nCells As Short, ByVal nRows As Short, ByVal nSensors As Short, _
        ByVal nLines As Integer, ByVal nCrossLines As Integer, _
        ByVal dPitch As Double, ByVal dCrossPitch As Double)
        On Error GoTo ErrorHandler
        malPDSType.Clear()
        malPDSType.Add(New clsPDSType(0, "Standard", 1))
        malPDSMask.Clear()
        ' Four active entries, matching the four array slots.
        mnNoOfPosDB = 4
        Dim nIdx As Integer
        For nIdx = 0 To UBound(mobjNGPosDB)
            ' Entries keep their sensor numbers; only their settings are reset.
            mobjNGPosDB(nIdx).MakeNewRecipe(0)
        Next
        ' ReDim allocates fresh zeros, two rows by nCells columns.
        ReDim mnStartOffset(1, nCells - 1)
        MyBase.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        Exit Sub
ErrorHandler:
        clsUtility.MyMsgBox(LogPathAtNew, _
            Me.GetType.ToString & ".MakeNewRecipe[" & Err.Number & "]" & Err.Description, _
            My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    ' Cell数の変更
    Public Sub ModifyNoOfCells(ByVal nNoOfCells As Short)
        ' ReDim Preserve may change only the last dimension, which here is the cell count.
        ' Existing cells keep their offsets and added cells start at 0.
        ReDim Preserve mnStartOffset(1, nNoOfCells - 1)
    End Sub

    ''' <summary>
    ''' Reads the NG-position sections after the base recipe in this order: a header line that is
    ''' skipped, the active entry count, every entry slot, then the type count and types. For
    ''' nVersion 1007 or above the mask count and masks follow, and the cell start offsets come
    ''' last. Reading is purely positional, so the sections must match WriteTo's order exactly.
    ''' </summary>
    Friend Overrides Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As Boolean
        ' The value from MyBase.ReadFrom is returned unless a later step raises an error or an
        ' entry, type or mask cannot be read, which returns False.
        On Error GoTo ErrorHandler
        Dim nIdx As Integer
        Dim i As Integer
        Dim nElem As Integer
        Dim nCell As Integer
        Dim nCells As Integer
        Dim objType As clsPDSType
        Dim objMask As clsPDSMask
        '==========================================================================
        ReadFrom = MyBase.ReadFrom(tfp, nVersion)
        '=============================
        ' NGポジション・仕様
        tfp.ReadLine()
        Dim strWk() As String = Split(tfp.ReadLine(), ",")
        ' Only the count is taken; field 0 is the NoOfPosDB tag.
        mnNoOfPosDB = CShort(strWk(1))         ' DBの数
        ' NGポジションの入力値読み込み
        For nIdx = 0 To UBound(mobjNGPosDB)
            ' All four slots are read even when fewer are active, which matches WriteTo.
            If Not mobjNGPosDB(nIdx).ReadFrom(tfp, nVersion) Then ReadFrom = False
        Next

        '=============================
        ' NGポジション・欠陥タイプの登録値読み込み
        strWk = Split(tfp.ReadLine(), ",")
        ' Field 1 of the NoOfTypes line.
        nElem = CInt(strWk(1))         ' PDSの種類の数
        malPDSType.Clear()
        For nIdx = 0 To nElem - 1
            objType = clsPDSType.ReadFrom(tfp, nVersion)
            ' Types are added in the order read. Lookups by ID use BinarySearch, so the types
            ' must appear sorted by ID, as WriteTo writes them from the list AddPDSType keeps
            ' sorted. A type that cannot be read is left out and fails the read.
            If objType Is Nothing Then ReadFrom = False Else malPDSType.Add(objType)
        Next

        '=============================
        ' NGポジション・マスク 登録値読み込み
        malPDSMask.Clear()

        ' Below 1007 the file has no mask section, so the list stays empty.
        If 1007 <= nVersion Then
            strWk = Split(tfp.ReadLine(), ",")
            nElem = CInt(strWk(1))         ' マスクの数
            For nIdx = 0 To nElem - 1
                objMask = clsPDSMask.ReadFrom(tfp, nVersion)
                ' Masks are added in the order read, without merging. WriteTo writes them in
                ' sorted list order, which preserves the sort MaskON and DoMerge rely on. A mask
                ' that cannot be read is left out and fails the read.
                If objMask Is Nothing Then ReadFrom = False Else malPDSMask.Add(objMask)
            Next
        End If

        '=============================
        ' NGポジション・スタートポジション
        strWk = Split(tfp.ReadLine(), ",")
        nCells = CInt(strWk(1))         ' cell 数
        ' Allocated fresh from the stored count, replacing any previous size.
        ReDim mnStartOffset(1, nCells - 1)
        nCell = 0
        ' Ten cells per line, each a pair of a row-0 value and a row-1 value. Example: 23 cells
        ' read two full lines of 20 numbers and one line of 6. A line with too few fields raises
        ' an error and fails the read.
        For nIdx = 0 To nCells \ 10 - 1
            strWk = Split(tfp.ReadLine(), ",")
            For i = 0 To 9
                mnStartOffset(0, nCell) = CInt(strWk(i * 2))
                mnStartOffset(1, nCell) = CInt(strWk(i * 2 + 1))
                nCell = nCell + 1
            Next
        Next
        ' The partial line exists only when the count is not a multiple of 10, which is how
        ' WriteTo writes it.
        If 0 < nCells Mod 10 Then
            strWk = Split(tfp.ReadLine(), ",")
            For i = 0 To nCells Mod 10 - 1
                mnStartOffset(0, nCell) = CInt(strWk(i * 2))
                mnStartOffset(1, nCell) = CInt(strWk(i * 2 + 1))
                nCell = nCell + 1
            Next
        End If
        '==========================================================================
        Exit Function
ErrorHandler:
        ReadFrom = False
        clsUtility.MyMsgBox(LogPathAtNew, _
            Me.GetType.ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description, _
            My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    ''' <summary>
    ''' Writes the base recipe, then the sections ReadFrom expects, in the same order. It returns
    ''' the base result unless an error reaches this method's handler. The Boolean results of the
    ''' entry, type and mask writers are not checked.
    ''' </summary>
    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        On Error GoTo ErrorHandler
        Dim nNgDbIdx As Integer
        Dim nPDSTypeIdx As Integer
        Dim nMskIdx As Integer
        Dim nLine As Integer
        Dim nElem As Integer
        Dim nCell As Integer
        Dim i As Integer
        Dim sb As New System.Text.StringBuilder
        '==========================================================================
        WriteTo = MyBase.WriteTo(sw)
        sw.WriteLine("=NGPos=")
        sw.WriteLine("NoOfPosDB,{0}", mnNoOfPosDB)
        ' Every slot is written, active or not.
        For nNgDbIdx = 0 To UBound(mobjNGPosDB)
            mobjNGPosDB(nNgDbIdx).WriteTo(sw)
        Next

        '==========================================================================
        sw.WriteLine("NoOfTypes,{0}", malPDSType.Count)
        ' 種類数,種類
        ' 種類:名前,NoOfDetect
        For nPDSTypeIdx = 0 To malPDSType.Count - 1
            With CType(malPDSType(nPDSTypeIdx), clsPDSType)
                .WriteTo(sw)
            End With
        Next

        '==========================================================================
        sw.WriteLine("NoOfMasks,{0}", malPDSMask.Count)
        For nMskIdx = 0 To malPDSMask.Count - 1
            With CType(malPDSMask(nMskIdx), clsPDSMask)
                .WriteTo(sw)
            End With
        Next

        '==========================================================================
        nElem = UBound(mnStartOffset, 2) + 1
        ' The cell count comes from the array's second dimension, so mnStartOffset must be
        ' allocated.
        sw.WriteLine("NoOfCellOffset,{0}", nElem)
        ' Cell数
        ' cell1ch0,cell1ch1,cell2ch0,cell3ch1...
        nCell = 0
        ' Writes full lines of ten cell pairs, removing the trailing comma before each line is
        ' written.
        For nLine = 0 To nElem \ 10 - 1
            sb.Clear()
            For i = 0 To 9
                sb.Append(mnStartOffset(0, nCell))
                sb.Append(",")
                sb.Append(mnStartOffset(1, nCell))
                sb.Append(",")
                nCell = nCell + 1
            Next
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString)
        Next
        ' Remainder line: with 23 cells it holds three pairs. When the count is a multiple of 10
        ' the builder stays empty and no line is written, which is what ReadFrom expects.
        sb.Clear()
        For i = 0 To nElem Mod 10 - 1
            sb.Append(mnStartOffset(0, nCell))
            sb.Append(",")
            sb.Append(mnStartOffset(1, nCell))
            sb.Append(",")
            nCell = nCell + 1
        Next
        If 0 < sb.Length Then
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString)
        End If

        '==========================================================================
        Exit Function
ErrorHandler:
        WriteTo = False
        clsUtility.MyMsgBox(LogPathAtNew, _
            Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, _
            My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    ''' <summary>
    ''' For nVersion below 1025 only, passes the old settings to all four entries, active or not.
    ''' </summary>
    Public Sub CopyOldVal(ByVal nVersion As Integer, ByVal refMvAv As clsMvAvg)
        If 1025 > nVersion Then
            Dim nNgDbIdx As Integer
            For nNgDbIdx = 0 To UBound(mobjNGPosDB)
                mobjNGPosDB(nNgDbIdx).CopyOldVal(nVersion, refMvAv)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Drops the environment reference after the base cleanup.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        MyBase.OnDispose()
        mrefEnvVars = Nothing
    End Sub

#Region " IClonable の実装 "

    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function

    ''' <summary>
    ''' MemberwiseClone shares every reference field, so the entry array, both lists and the offset
    ''' array are replaced with copies whose elements are cloned too. mrefEnvVars stays shared with
    ''' the original.
    ''' </summary>
    Public Shadows Function Clone() As clsNGPos
        Dim objCln As clsNGPos = _
            CType(MemberwiseClone(), clsNGPos)
        With objCln
            ' Array.Clone copies only references, so each slot is then replaced by its own Clone.
            .mobjNGPosDB = CType(mobjNGPosDB.Clone, clsNGPosDB())
            Dim nNgDbIdx As Integer
            For nNgDbIdx = 0 To UBound(mobjNGPosDB)
                .mobjNGPosDB(nNgDbIdx) = mobjNGPosDB(nNgDbIdx).Clone
            Next
            ' The copy is cleared after wrapping and refilled with cloned types in the same order,
            ' so the sort by ID is kept.
            .malPDSType = CType(malPDSType.Clone, ArrayList)
            .malPDSType = ArrayList.Synchronized(objCln.malPDSType)
            .malPDSType.Clear()
            Dim objType As clsPDSType
            For Each objType In malPDSType
                .malPDSType.Add(objType.Clone)
            Next

            .malPDSMask = CType(malPDSMask.Clone, ArrayList)
            .malPDSMask = ArrayList.Synchronized(.malPDSMask)
            .malPDSMask.Clear()
            Dim objMask As clsPDSMask
            For Each objMask In malPDSMask
                .malPDSMask.Add(objMask.Clone)
            Next
            ' Cloning an Integer array gives a full copy, since its elements are values.
            .mnStartOffset = CType(mnStartOffset.Clone, Integer(,))
        End With
        Return objCln
    End Function

#End Region

End Class
