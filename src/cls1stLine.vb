' Keeps a table of first-line positions, one record per scan, AD channel and cell, in a
' synchronized ArrayList sorted by that key so BinarySearch can find records. The Work reference
' supplies each channel's inspection length, line count and line positions. LineNoFromWavePos and
' WavePosFromLineNo combine those values with a record's position to convert between a wave
' position and a line number inside a cell. MakeNewRecipe and ReadFrom rebuild the table, and
' WriteTo saves it together with the search settings. Work must be assigned before the conversion
' methods or MakeNewRecipe run.
Imports System.IO
Imports Foundation
Imports Foundation.clsUtility
Imports System.Drawing

<Serializable()> Public Class cls1stLine
    Inherits clsRecipeBase
    Implements ICloneable

    ''' <summary>
    ''' WriteTo stores this as an integer and ReadFrom converts it back; MakeNewRecipe and recipe
    ''' files without a search line default to Fixed.
    ''' </summary>
    Public Enum enuSearchWay
        Fixed
        Dynamic
    End Enum

    ''' <summary>
    ''' Returns the list object held by the class, and the setter replaces it outright, so a list
    ''' assigned here must already be sorted by scan, channel and cell for the lookups to work.
    ''' </summary>
    Public Property FirstLines() As ArrayList
        Get
            Return (mal1stLineDB)
        End Get
        Set(value As ArrayList)
            mal1stLineDB = value
        End Set
    End Property

    Private menmSearchWay As enuSearchWay
    Private mnSearchRange As Integer
    ''' <summary>
    ''' This constant and cnMaxInterval are the defaults applied by MakeNewRecipe and by ReadFrom
    ''' when the file carries no stored range and interval.
    ''' </summary>
    Private Const cnSearchRange As Integer = 15000
    Private mnMaxInterval As Integer
    Private Const cnMaxInterval As Integer = 15000

    Public Property SearchWay() As enuSearchWay
        Get
            Return (menmSearchWay)
        End Get
        Set(value As enuSearchWay)
            menmSearchWay = value
        End Set
    End Property

    Public Property SearchRange() As Integer
        Get
            Return (mnSearchRange)
        End Get
        Set(value As Integer)
            mnSearchRange = value
        End Set
    End Property

    ''' <summary>
    ''' Must stay sorted ascending by ScanNo, then ADChNo, then CellNo, as defined by
    ''' cls1stLineDB.CompareTo, because every BinarySearch here depends on it; AddItem and the
    ''' FirstLines setter can break the order until SortItems runs.
    ''' </summary>
    Private mal1stLineDB As ArrayList

    Public Property MaxInterval() As Integer
        Get
            Return (mnMaxInterval)
        End Get
        Set(value As Integer)
            mnMaxInterval = value
        End Set
    End Property

    ''' <summary>
    ''' Clone copies this reference rather than the object, so clones share the same Work; OnDispose
    ''' releases it.
    ''' </summary>
    Private mrefWork As clsWork

    Public Property Work() As clsWork
        Get
            Return (mrefWork)
        End Get
        Set(value As clsWork)
            mrefWork = value
        End Set
    End Property


    ''' <summary>
    ''' Returns the line index inside the cell whose span holds nWavePos, or -1, and sets nCellNo to
    ''' that record's cell. Example, Ascending: Crrcted1stPos 30000, InspLenByAD 10000,
    ''' NoOfLinesByAD 101, nWavePos 32500 gives 100 * 2500 / 10000 = 25; a raw value of 25.5 rounds
    ''' away from zero to 26.
    ''' </summary>
    Public Function LineNoFromWavePos(ByVal nScanNo As Short, ByVal nADChNo As Short, ByVal enmDir As clsScan.enuLineDir, _
                                      ByVal nWavePos As Integer, ByRef nCellNo As Short) As Integer
        Try
            ' The probe uses cell 0 and position 0; only scan, channel and cell take part in the
            ' comparison.
            Dim o1stLineDBSerc As New cls1stLineDB(nScanNo, nADChNo, 0, 0)

            Dim bFound As Boolean = False


            LineNoFromWavePos = -1 'Initial Value = Not Found.

            Dim nIdx As Integer = mal1stLineDB.BinarySearch(o1stLineDBSerc)

            If nIdx < 0 Then
                ' When there is no cell-0 record, the complement is the insertion point, which is
                ' the first record after (scan, channel, 0); if that lies past the end, the
                ' function returns -1.
                nIdx = Not nIdx
                If mal1stLineDB.Count <= nIdx Then
                    Exit Function
                End If
            End If

            ' The walk starts at the first record of this channel, found by searching with cell 0.
            ' It stops at the first record whose scan or ADChNo differs and returns -1 there. If no
            ' cell range holds the position, nCellNo is left unchanged.
            For nIdx = nIdx To mal1stLineDB.Count - 1 Step 1
                Dim o1stLineDB As cls1stLineDB = mal1stLineDB(nIdx) '2009-06-30

                With o1stLineDB

                    If (.ScanNo = nScanNo AndAlso .ADChNo = nADChNo) Then

                        ' This is the span of one cell in wave-position units for the channel, and
                        ' it also serves as the divisor that scales distance into line numbers.
                        Dim dLenByAD As Double = mrefWork.InspLenByAD(nADChNo)

                        Select Case enmDir

                            Case clsScan.enuLineDir.Ascending
                                ' Both ends are inclusive, so a position on a shared boundary goes
                                ' to whichever record is met first in list order.
                                If .Crrcted1stPos <= nWavePos AndAlso _
                                   nWavePos <= (.Crrcted1stPos + dLenByAD) Then '见つかる
                                    Dim dCellMovedByWaveSpeed As Double '2011.10.15 double化に伴い変数の型をintからdoubleに変更する。
                                    dCellMovedByWaveSpeed = (nWavePos - .Crrcted1stPos)

                                    LineNoFromWavePos = _
                                            Math.Round(((mrefWork.NoOfLinesByAD(nADChNo) - 1) * _
                                                        dCellMovedByWaveSpeed / dLenByAD), MidpointRounding.AwayFromZero)

                                    nCellNo = .CellNo
                                    bFound = True

                                End If
                            Case clsScan.enuLineDir.Descending
                                ' In the descending direction the span runs down from
                                ' Crrcted1stPos, so the distance is measured downward and the same
                                ' scaling formula applies.
                                If (.Crrcted1stPos - dLenByAD) <= nWavePos AndAlso _
                                                                  nWavePos <= .Crrcted1stPos Then '见つかる

                                    Dim dCellMovedByWaveSpeed As Double '2011.10.15 double化に伴い変数の型をintからdoubleに変更する。
                                    dCellMovedByWaveSpeed = (.Crrcted1stPos - nWavePos)
                                    LineNoFromWavePos = _
                                            Math.Round(((mrefWork.NoOfLinesByAD(nADChNo) - 1) * _
                                                        dCellMovedByWaveSpeed / dLenByAD), MidpointRounding.AwayFromZero)

                                    nCellNo = .CellNo
                                    bFound = True

                                End If
                        End Select
                    Else
                        bFound = True
                    End If

                End With
                If bFound = True Then Exit Function '===
            Next
        Catch ex As Exception
            ' Errors are reported in a message box, and the function returns the value it held at
            ' that point, normally -1.
            mMsg.MyMsgBox(LogPathAtNew, String.Format("{0}.LineNoFromWavePos. Message is {1}, Source is {2}.", _
                    Me.GetType.ToString, ex.Message, ex.Source), "Error", MsgBoxStyle.OkOnly)
        End Try

    End Function

    Public Function WavePosFromLineNo(ByVal nScanNo As Short, ByVal nADChNo As Short, ByVal enmDir As clsScan.enuLineDir, _
                    ByVal nCellLineNo As Integer, ByVal nCellNo As Short, _
                    ByRef n1stLine As Integer, ByRef nLastLine As Integer, ByRef nOffset As Integer) As Integer
        Try
            Dim o1stLineDBSerc As New cls1stLineDB(nScanNo, nADChNo, nCellNo, 0)

            ' Indexed by nCellLineNo; an index outside this array raises an error, which the Catch
            ' reports.
            Dim dLinePosByAD() As Double = mrefWork.LinePosByAD(nADChNo)
            Dim dLenByAD As Double = mrefWork.InspLenByAD(nADChNo)

            WavePosFromLineNo = -1

            Dim nIdx As Integer = mal1stLineDB.BinarySearch(o1stLineDBSerc)

            If nIdx >= 0 Then

                Dim o1stLineDB As cls1stLineDB = mal1stLineDB(nIdx)
                With o1stLineDB


                    '2013.10.02
                    '第１ラインから基準セルのサイクル数を加えるように改造する。()
                    nOffset = CType(Math.Round(dLinePosByAD(nCellLineNo)), Integer)

                    '2013.10.02
                    n1stLine = .Crrcted1stPos

                    Select Case enmDir

                            'ここではＤＢ上の方向として読み出す。

                        Case clsScan.enuLineDir.Ascending
                            nLastLine = CType(.Crrcted1stPos + dLenByAD, Integer)

                            '2013.10.02
                            '第１ラインから基準セルのサイクル数を加えるように改造する。()
                            WavePosFromLineNo = CType(.Crrcted1stPos + dLinePosByAD(nCellLineNo), Integer)

                        ' Double-to-Integer conversion with CType rounds half to even, unlike the
                        ' away-from-zero rounding in LineNoFromWavePos.
                        Case clsScan.enuLineDir.Descending

                            '2013.10.02
                            '第１ラインから基準セルのサイクル数を加えるように改造する。()
                            WavePosFromLineNo = CType(.Crrcted1stPos - dLinePosByAD(nCellLineNo), Integer)

                            nLastLine = CType(.Crrcted1stPos - dLenByAD, Integer)
                    End Select
                End With
            End If

        Catch ex As Exception
            mMsg.MyMsgBox(LogPathAtNew, String.Format("{0}.WavePosFromLineNo. Message is {1}, Source is {2}.", _
                               Me.GetType.ToString, ex.Message, ex.Source), "Error", MsgBoxStyle.OkOnly)
        End Try
    End Function

    ''' <summary>
    ''' The base constructor runs first, then OnNew creates the empty record list.
    ''' </summary>
    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        OnNew()
    End Sub

    ''' <summary>
    ''' Preallocates capacity so large tables do not regrow, then replaces the list with a
    ''' synchronized wrapper; every later list replacement in this class wraps the new list the same
    ''' way, except the FirstLines setter.
    ''' </summary>
    Protected Overrides Sub OnNew()
        On Error GoTo ErrorExit
        '===2010.07.05
        mal1stLineDB = New ArrayList(383616)

        '===2009.05.21
        mal1stLineDB = ArrayList.Synchronized(mal1stLineDB)

        Exit Sub
ErrorExit:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description, _
                My.Application.Info.Title, MsgBoxStyle.OkOnly)

    End Sub

    ''' <summary>
    ''' Rebuilds the table from scratch for scan 0, giving each sensor a record for every cell in
    ''' its row, and then resets the search settings to their defaults.
    ''' </summary>
    Public Overrides Sub MakeNewRecipe(ByRef strWorkName As String, ByVal nCells As Short, ByVal nRows As Short, _
                        ByVal nSensors As Short, ByVal nLines As Integer, ByVal nCrossLines As Integer, _
                        ByVal dPitch As Double, ByVal dCrossPitch As Double)

        On Error GoTo ErrorExit

        mal1stLineDB.Clear()

        ' Integer division drops any remainder: 10 sensors over 3 rows gives 3 per row, so sensor
        ' 9 gets no records. Zero rows causes a division error, which goes to ErrorExit.
        Dim nSensorsByRow As Short = nSensors \ nRows
        Dim nCellsByRow As Short = nCells \ nRows

        For nRow As Integer = 0 To nRows - 1                                                                             'Modified 2008.08.29
            For nSensor As Integer = nRow * nSensorsByRow To (nRow + 1) * nSensorsByRow - 1                              'Modified 2008.08.29
                For nCellNo As Integer = nRow * nCellsByRow To (nRow + 1) * nCellsByRow - 1                              'Modified 2008.08.29

                    Dim nLine As New Integer()

                    '===2010.04.20
                    Dim nMagicNo As Integer = 30000 '2011.06.15

                    Dim rcCell As Rectangle = mrefWork.CellRect(nCellNo)
                    ' Initial position is 30000 plus one cell height plus 15000 for each earlier
                    ' cell in the row. Example: cell height 20000 and 4 cells per row make cell 5,
                    ' which is index 1 in its row, start at 30000 + 35000 = 65000.
                    nLine = (nMagicNo + (rcCell.Height + 15000) * (nCellNo Mod nCellsByRow)) * 1


                    Dim o1stLineDB As New cls1stLineDB(0, nSensor, nCellNo, nLine)
                    Dim nIdx As Integer = mal1stLineDB.BinarySearch(o1stLineDB)
                    If nIdx < 0 Then nIdx = Not nIdx
                    ' Inserting at the BinarySearch point keeps the list sorted, whatever order
                    ' the loops produce.
                    mal1stLineDB.Insert(nIdx, o1stLineDB)
                Next
            Next
        Next

        '===2011.03.31
        menmSearchWay = enuSearchWay.Fixed

        mnSearchRange = cnSearchRange
        mnMaxInterval = cnMaxInterval

        ' The base recipe is set up after this table has been built.
        MyBase.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)

        Exit Sub
ErrorExit:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".MakeNewRecipe[" & Err.Number & "]" & Err.Description, _
                My.Application.Info.Title, MsgBoxStyle.OkOnly)

    End Sub

#Region "Input/Output"
    ''' <summary>
    ''' Reads the section WriteTo produces; the column layout depends on nVersion. The base result
    ''' becomes the return value, and only an error here turns it to False.
    ''' </summary>
    Friend Overloads Overrides Function ReadFrom(ByRef tfp As StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo ErrorExit
        ReadFrom = MyBase.ReadFrom(tfp, nVersion)

        Dim i As Integer
        ' Skips the "=1stLine=" header line.
        tfp.ReadLine()

        mal1stLineDB.Clear()

        Dim strLine As String()
        strLine = Split(tfp.ReadLine(), ",")
        ' The record count is the second field of the "NoOfData" line; the first field of each
        ' record line is a label and is ignored.
        Dim nData As Integer = strLine(1)
        If 1017 <= nVersion Then

            For i = 0 To nData - 1     'Modified 2009.10.22

                strLine = Split(tfp.ReadLine(), ",")
                Dim o1stLineDB As New cls1stLineDB(strLine(1), _
                                                   strLine(2), _
                                                   strLine(3), _
                                                   strLine(4))
                With o1stLineDB
                    .Offset(0) = strLine(5)
                    .Offset(1) = strLine(6)
                    ' Any nonzero number reads as True; WriteTo writes True as -1, so a save and
                    ' reload round-trips.
                    .Compen = CType(CInt(strLine(7)), Boolean)
                    .StdLen = strLine(8)
                    .Tolerance = strLine(9)
                    .StartPos(0) = strLine(10)
                    .StartPos(1) = strLine(11)
                    .EndPos(0) = strLine(12)
                    .EndPos(1) = strLine(13)
                    .VltLevel(0) = strLine(14)
                    .VltLevel(1) = strLine(15)
                End With
                ' Each record is placed at its sorted position, so file order does not matter. A
                ' duplicate key is inserted beside the existing record, not merged with it.
                Dim nIdx As Integer = mal1stLineDB.BinarySearch(o1stLineDB)
                If nIdx < 0 Then nIdx = Not nIdx
                mal1stLineDB.Insert(nIdx, o1stLineDB)
            Next
        ElseIf 1001 <= nVersion Then

            For i = 0 To nData - 1     'Modified 2008.08.29

                strLine = Split(tfp.ReadLine(), ",")
                ' Versions from 1001 up to 1017 store only the key and position, so the extra
                ' fields keep their defaults.
                Dim o1stLineDB As New cls1stLineDB(strLine(1), strLine(2), strLine(3), strLine(4))
                Dim nIdx As Integer = mal1stLineDB.BinarySearch(o1stLineDB)
                If nIdx < 0 Then nIdx = Not nIdx
                mal1stLineDB.Insert(nIdx, o1stLineDB)
            Next
        Else

            For i = 0 To nData - 1     'Modified 2008.08.29

                strLine = Split(tfp.ReadLine(), ",")
                ' The oldest layout has no scan column, so every record goes to scan 0 and the
                ' remaining columns shift left by one.
                Dim o1stLineDB As New cls1stLineDB(0, strLine(1), strLine(2), strLine(3))
                Dim nIdx As Integer = mal1stLineDB.BinarySearch(o1stLineDB)
                If nIdx < 0 Then nIdx = Not nIdx
                mal1stLineDB.Insert(nIdx, o1stLineDB)
            Next
        End If

        If 1017 <= nVersion Then

            strLine = Split(tfp.ReadLine(), ",")
            ' The stored integer is converted implicitly to enuSearchWay.
            menmSearchWay = strLine(1)

            If 1021 <= nVersion Then

                ' Range and interval follow the search way on the same line only from version 1021
                ' onward.
                mnSearchRange = strLine(2)
                mnMaxInterval = strLine(3)

            Else
                mnSearchRange = cnSearchRange
                mnMaxInterval = cnMaxInterval
            End If
        Else

            '===2011.03.31
            menmSearchWay = enuSearchWay.Fixed

            mnSearchRange = cnSearchRange
            mnMaxInterval = cnMaxInterval
        End If
        Exit Function
ErrorExit:
        ReadFrom = False
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description, _
                         My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    ''' <summary>
    ''' Always writes the full layout: 15 values per record after a label, then one search line with
    ''' three values. This matches the newest branch of ReadFrom.
    ''' </summary>
    Friend Overloads Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        On Error GoTo ErrorExit

        WriteTo = MyBase.WriteTo(sw)

        sw.WriteLine("=1stLine=")
        sw.WriteLine("NoOfData,{0}", mal1stLineDB.Count)

        For i As Integer = 0 To mal1stLineDB.Count - 1             'Modified 2009.10.22
            Dim o1stLineDB As cls1stLineDB = mal1stLineDB(i) 'Modified 2009.10.22
            With o1stLineDB
                ' The first field repeats scan and channel as a readable label, then the same
                ' values follow as separate columns. FirstLinePos is written, which holds the same
                ' value Crrcted1stPos returns.
                sw.WriteLine("Scan{0}Sen{1},{0},{1},{2},{3},{4},{5},{6},{7},{8},{9},{10},{11},{12},{13},{14}", _
                             .ScanNo, _
                             .ADChNo, _
                             .CellNo, _
                             .FirstLinePos, _
                             .Offset(0), _
                             .Offset(1), _
                             CType(.Compen, Integer), _
                             .StdLen, _
                             .Tolerance, _
                             .StartPos(0), _
                             .StartPos(1), _
                             .EndPos(0), _
                             .EndPos(1), _
                             .VltLevel(0), _
                             .VltLevel(1))
            End With
        Next

        sw.WriteLine("SearchWay,{0},{1},{2}", CInt(menmSearchWay), mnSearchRange, mnMaxInterval)

        Exit Function
ErrorExit:
        WriteTo = False
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, _
                         My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function
#End Region

#Region "1stLineDB Manupiration"
    ''' <summary>
    ''' Returns the existing record, or inserts a new one with position 0 at its sorted place and
    ''' returns that. Calling it therefore changes the table when the key is missing.
    ''' </summary>
    Public Function GetItem(ByVal nScanNo As Short, ByVal nADChNo As Short, ByVal nCellNo As Short) As cls1stLineDB
        Dim o1stLineDB As New cls1stLineDB(nScanNo, nADChNo, nCellNo, 0)
        Dim nIdx As Integer = mal1stLineDB.BinarySearch(o1stLineDB)
        If 0 <= nIdx Then 'Found
            GetItem = mal1stLineDB(nIdx)
        Else
            mal1stLineDB.Insert(Not nIdx, o1stLineDB)
            GetItem = o1stLineDB
        End If
    End Function

    ''' <summary>
    ''' Same lookup as GetItem, but a missing key returns Nothing and leaves the table unchanged.
    ''' </summary>
    Public Function SearchItem(ByVal nScanNo As Short, ByVal nADChNo As Short, ByVal nCellNo As Short) As cls1stLineDB
        Dim o1stLineDB As New cls1stLineDB(nScanNo, nADChNo, nCellNo, 0)
        Dim nIdx As Integer = mal1stLineDB.BinarySearch(o1stLineDB)
        If 0 <= nIdx Then
            SearchItem = mal1stLineDB(nIdx)
        Else
            SearchItem = Nothing
        End If
    End Function

    ''' <summary>
    ''' Removes the records of nCellNo across all scans and channels. Filtering keeps the remaining
    ''' records in their original order, so the list stays sorted.
    ''' </summary>
    Public Sub DelCells(ByVal nCellNo As Short)
        On Error GoTo ErrorExit

        Dim ao1stLineDB As New ArrayList(383616) '2009-05-21 new に変更する。(理由:遅いため。)
        ao1stLineDB = ArrayList.Synchronized(ao1stLineDB)

        Dim obj1stLineDB As cls1stLineDB

        For Each obj1stLineDB In mal1stLineDB

            If obj1stLineDB.CellNo <> nCellNo Then
                ao1stLineDB.Add(obj1stLineDB)
            End If
        Next
        ' Swaps in the new list, so a reference obtained earlier from FirstLines still points to
        ' the old list.
        mal1stLineDB = ao1stLineDB

        Exit Sub
ErrorExit:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".DelCells[" & Err.Number & "]" & Err.Description, _
                My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    Public Sub ClearItems()
        mal1stLineDB.Clear()
    End Sub

    ''' <summary>
    ''' Appends at the end without sorting; SortItems must run before any lookup.
    ''' </summary>
    Public Sub AddItem(ByRef obj1stDB As cls1stLineDB)
        mal1stLineDB.Add(obj1stDB)
    End Sub

    ''' <summary>
    ''' Sorts with cls1stLineDB.CompareTo, restoring the order that the BinarySearch calls need.
    ''' </summary>
    Public Sub SortItems()
        mal1stLineDB.Sort()
    End Sub
#End Region

    Protected Overrides Sub OnDispose()
        MyBase.OnDispose()
        mrefWork = Nothing
    End Sub

    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        ICloneable_Clone = Me.Clone
    End Function

    ''' <summary>
    ''' Makes a copy whose record list and records are separate from this one, while Work and the
    ''' scalar settings are shared or copied by MemberwiseClone.
    ''' </summary>
    Public Overloads Function Clone() As cls1stLine

        Dim o1stLine As cls1stLine
        o1stLine = MemberwiseClone()

        ' The cloned list is wrapped and then emptied so that it can be refilled with record
        ' copies; after that, edits to one table's records do not affect the other.
        o1stLine.mal1stLineDB = mal1stLineDB.Clone()
        o1stLine.mal1stLineDB = ArrayList.Synchronized(o1stLine.mal1stLineDB)
        o1stLine.mal1stLineDB.Clear()

        Dim o1stLineDB As cls1stLineDB

        For Each o1stLineDB In mal1stLineDB
            o1stLine.mal1stLineDB.Add(o1stLineDB.Clone)
        Next

        Clone = o1stLine

    End Function

    ''' <summary>
    ''' One record of the table: the key (scan, AD channel, cell), which cannot change after
    ''' construction, a first-line position, and two-slot arrays for start, end, voltage level and
    ''' offset.
    ''' </summary>
    Public Class cls1stLineDB
        Implements IComparable,
            ICloneable

        Private mnScanNo As Short
        Private mnADChNo As Short
        Private mnCellNo As Short
        Private mn1stLinePos As Integer

        Public ReadOnly Property ScanNo() As Short
            Get
                Return (mnScanNo)
            End Get
        End Property

        Public ReadOnly Property ADChNo() As Short
            Get
                Return (mnADChNo)
            End Get
        End Property

        Public ReadOnly Property CellNo() As Short
            Get
                Return (mnCellNo)
            End Get
        End Property

        Public Property FirstLinePos() As Integer
            Get
                Return (mn1stLinePos)
            End Get
            Set(value As Integer)
                mn1stLinePos = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the same stored value as FirstLinePos, so the conversions and WriteTo see
        ''' identical positions.
        ''' </summary>
        Public ReadOnly Property Crrcted1stPos() As Integer '2011.12.14 1stLinePosの補正要求に伴い追加する。
            Get
                Return (mn1stLinePos)
            End Get
        End Property
        Private mnStart() As Integer = New Integer(1) {}
        Private mnEnd() As Integer = New Integer(1) {}
        Private mfVltLevel() As Single = New Single(1) {}


        '================================================================================
        'Default 1stLineの位置に加算するOffset値である。
        'Top/Bottomの初期位置を変更する場合に使用すする。
        '３０．０１．０１以降、１stLineの位置に直接加算するように変更する。()
        ''================================================================================
        Private mnOffset() As Integer = New Integer(1) {}

        ''' <summary>
        ''' The two-slot arrays start as zeros; lookup probes create records this way with position
        ''' 0.
        ''' </summary>
        Public Sub New(ByVal nScanNo As Short, ByVal nADChNo As Short, ByVal nCellNo As Short, ByVal n1stLinePos As Integer)
            mnScanNo = nScanNo
            mnADChNo = nADChNo
            mnCellNo = nCellNo
            mn1stLinePos = n1stLinePos
            mbCompen = False

        End Sub

#Region "IComparable"
        ''' <summary>
        ''' Orders by scan, then channel, then cell; the position and other fields are ignored, so
        ''' two records with the same key compare equal.
        ''' </summary>
        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo

            Dim obj1stLineDB As cls1stLineDB = obj

            CompareTo = mnScanNo.CompareTo(obj1stLineDB.ScanNo)

            If CompareTo = 0 Then
                CompareTo = mnADChNo.CompareTo(obj1stLineDB.ADChNo)
                If CompareTo = 0 Then
                    CompareTo = mnCellNo.CompareTo(obj1stLineDB.CellNo)
                End If
            End If
        End Function
#End Region

        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
            ICloneable_Clone = Me.Clone
        End Function

        ''' <summary>
        ''' MemberwiseClone copies the scalar fields, and each array is cloned so the copy does not
        ''' share slots with the source.
        ''' </summary>
        Public Overloads Function Clone() As cls1stLineDB

            Dim o1stLineDB As cls1stLineDB
            o1stLineDB = MemberwiseClone()

            o1stLineDB.mnStart = mnStart.Clone()
            o1stLineDB.mnEnd = mnEnd.Clone()
            o1stLineDB.mfVltLevel = mfVltLevel.Clone()
            o1stLineDB.mnOffset = mnOffset.Clone()
            Clone = o1stLineDB

        End Function

        ''' <summary>
        ''' Default indexed property; valid indices are 0 and 1, and any other index raises an
        ''' error.
        ''' </summary>
        Default Property StartPos(ByVal nIdx As Integer) As Integer
            Get
                Return (mnStart(nIdx))
            End Get
            Set(value As Integer)
                mnStart(nIdx) = value
            End Set
        End Property

        Property EndPos(ByVal nIdx As Integer) As Integer
            Get
                Return (mnEnd(nIdx))
            End Get
            Set(value As Integer)
                mnEnd(nIdx) = value
            End Set
        End Property

        ''' <summary>
        ''' Slot 0 is measured from the first line and any other slot from the far end of the cell.
        ''' Example, Ascending with position 30000, range 15000 and length 10000: slot 0 gives 45000
        ''' and slot 1 gives 25000; Descending gives 15000 and 35000. A direction outside the two
        ''' cases returns 0.
        ''' </summary>
        ReadOnly Property StartPos4LastEdge(ByVal nIdx As Integer, _
                            ByVal enmDir As clsScan.enuLineDir, ByVal nSearchRange As Integer, ByVal nCellLen As Integer) As Integer
            Get
                Select Case enmDir
                    Case clsScan.enuLineDir.Ascending
                        If nIdx = 0 Then
                            StartPos4LastEdge = mn1stLinePos + nSearchRange
                        Else
                            StartPos4LastEdge = mn1stLinePos + nCellLen - nSearchRange
                        End If
                    Case clsScan.enuLineDir.Descending
                        If nIdx = 0 Then
                            StartPos4LastEdge = mn1stLinePos - nSearchRange
                        Else
                            StartPos4LastEdge = mn1stLinePos - nCellLen + nSearchRange
                        End If
                End Select
            End Get

        End Property

        ''' <summary>
        ''' This mirrors StartPos4LastEdge on the other side of each edge. With the same numbers,
        ''' Ascending gives 15000 for slot 0 and 55000 for slot 1, and Descending gives 45000 and
        ''' 5000.
        ''' </summary>
        ReadOnly Property EndPos4LastEdge(ByVal nIdx As Integer, _
                            ByVal enmDir As clsScan.enuLineDir, ByVal nSearchRange As Integer, ByVal nCellLen As Integer) As Integer
            Get
                Select Case enmDir
                    Case clsScan.enuLineDir.Ascending
                        If nIdx = 0 Then
                            EndPos4LastEdge = mn1stLinePos - nSearchRange
                        Else
                            EndPos4LastEdge = mn1stLinePos + nCellLen + nSearchRange
                        End If
                    Case clsScan.enuLineDir.Descending
                        If nIdx = 0 Then
                            EndPos4LastEdge = mn1stLinePos + nSearchRange
                        Else
                            EndPos4LastEdge = mn1stLinePos - nCellLen - nSearchRange
                        End If
                End Select
            End Get

        End Property

        Property VltLevel(ByVal nIdx As Integer) As Single
            Get
                Return (mfVltLevel(nIdx))
            End Get
            Set(value As Single)
                mfVltLevel(nIdx) = value
            End Set
        End Property

        Property Offset(ByVal nIdx As Integer) As Integer
            Get
                Return (mnOffset(nIdx))
            End Get
            Set(value As Integer)
                mnOffset(nIdx) = value
            End Set
        End Property

        Private mbCompen As Boolean

        Public Property Compen() As Boolean
            Get
                Return (mbCompen)
            End Get
            Set(value As Boolean)
                mbCompen = value
            End Set
        End Property

        Private mdStdLen As Double
        Public Property StdLen() As Double
            Get
                Return (mdStdLen)
            End Get
            Set(value As Double)
                mdStdLen = value
            End Set
        End Property

        Private mnTolerance As Integer

        Public Property Tolerance() As Integer
            Get
                Return (mnTolerance)
            End Get
            Set(value As Integer)
                mnTolerance = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the largest of the two start and two end values; if nothing has been set, the
        ''' result is 0.
        ''' </summary>
        Public ReadOnly Property CellMaxPos() As Integer
            Get
                Dim nMax As Integer = mnStart(0)
                If nMax < mnStart(1) Then nMax = mnStart(1)
                If nMax < mnEnd(0) Then nMax = mnEnd(0)
                If nMax < mnEnd(1) Then nMax = mnEnd(1)

                Return (nMax)
            End Get
        End Property

    End Class 'cls1stLineDB
End Class
