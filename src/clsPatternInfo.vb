' Keeps a recipe's scan patterns. There is one clsPattern per AD channel and cell pair in
' malPatternDB, a separate list malPatternDBSum for entries whose ADChNo is 999, and a threshold
' type per AD channel. Both lists are kept in clsPattern's own comparison order by inserting at
' the point BinarySearch reports, and every BinarySearch lookup here depends on that order.
' Patterns are built by MakeNewRecipe, ImportData or ReadFrom, fetched or created on demand by
' GetItem, and saved by WriteTo in the section order ReadFrom reads back. A line-count change on
' the linked clsWork re-runs AdjustPatternDB.
Imports Foundation.clsUtility
Imports Environment

<Serializable()> Public Class clsPatternInfo : Inherits clsRecipeBase : Implements ICloneable
    ''' <summary>
    ''' Members take the implicit values Off = 0, On = 1 and Both = 2; ReadFrom converts file text
    ''' straight into this type.
    ''' </summary>
    Public Enum enuThType
        Off = 0
        [On]
        Both
    End Enum
    Public Structure typPtnDB
        Dim enmThType As enuThType
    End Structure
    ''' <summary>
    ''' Shape of the threshold-type block in the recipe file: 6 lines of 64 values, so 384 channel
    ''' entries are read and written in channel order.
    ''' </summary>
    Private Const CN_ROW_NUM As Integer = 6
    Private Const CN_COL_NUM As Integer = 64
#Region "Variables"
    ''' <summary>
    ''' WithEvents lets mrefWork_OnNoOfLinesChanged handle the work's event; assigning a new object
    ''' moves that subscription to it.
    ''' </summary>
    Private WithEvents mrefWork As clsWork

    ''' <summary>
    ''' Sorted by clsPattern's default comparison, so inserts must go at the BinarySearch insertion
    ''' point, or later lookups miss entries.
    ''' </summary>
    Private malPatternDB As ArrayList
    ''' <summary>
    ''' Indexed by AD channel number and sized to clsEnvVars.cnADChsMax in the constructor, before
    ''' OnNew runs.
    ''' </summary>
    Private mudtPtnDB() As typPtnDB
    ''' <summary>
    ''' Holds the ADChNo 999 patterns, with the same sorted-insert rule as malPatternDB.
    ''' </summary>
    Private malPatternDBSum As ArrayList
#End Region

#Region "Properties"
    ''' <summary>
    ''' Declared Default, so an instance can be indexed directly by channel. Reads give Both and
    ''' writes are dropped while mbValid is False. A channel outside mudtPtnDB raises an error here,
    ''' because no handler is set.
    ''' </summary>
    Default Public Property ThreshType(ByVal nADCh As Integer) As enuThType
        Get
            ThreshType = enuThType.Both
            If Not mbValid Then Exit Property

            ThreshType = mudtPtnDB(nADCh).enmThType
        End Get
        Set(ByVal enmThType As enuThType)
            If Not mbValid Then Exit Property

            mudtPtnDB(nADCh).enmThType = enmThType

            mbModified = True
        End Set
    End Property

    Public Property Work() As clsWork
        Get
            Work = mrefWork
        End Get
        Set(ByVal objValue As clsWork)
            Dim objItem As clsPattern

            ' The same clsWork is pushed into every pattern of both lists, so patterns and
            ' container never point at different works.
            mrefWork = objValue
            For Each objItem In malPatternDB
                objItem.Work = objValue
            Next
            For Each objItem In malPatternDBSum
                objItem.Work = objValue
            Next
        End Set
    End Property

    ''' <summary>
    ''' Resolves 999 to the channel of the first main-list pattern GetItemByCell finds for the cell,
    ''' falling back to 0. Any other number is returned as given.
    ''' </summary>
    Public ReadOnly Property ADChNo2(ByVal nADChNo As Short, ByVal nCellNo As Short) As Short
        Get
            If nADChNo <> 999 Then
                ADChNo2 = nADChNo
            Else
                Dim objPtn As clsPattern
                objPtn = Me.GetItemByCell(nCellNo)
                If Not objPtn Is Nothing Then
                    ADChNo2 = objPtn.ADChNo
                Else
                    ADChNo2 = 0
                End If
            End If
        End Get
    End Property
#End Region

#Region "Functions"
    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        ReDim mudtPtnDB(clsEnvVars.cnADChsMax - 1)
        OnNew()
    End Sub

    Protected Overrides Sub OnNew()
        On Error GoTo ErrorHandler

        ' Both lists are wrapped with ArrayList.Synchronized; DelUnnecessaryOne rebuilds
        ' malPatternDB with the same wrapping.
        malPatternDB = New ArrayList(383616)
        malPatternDB = ArrayList.Synchronized(malPatternDB)
        malPatternDBSum = New ArrayList(999)
        malPatternDBSum = ArrayList.Synchronized(malPatternDBSum)
        Exit Sub

ErrorHandler:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    Public Sub Initialize(ByRef objWork As clsWork)
        mrefWork = objWork

        ' Clearing disposes every held pattern, so callers must not keep references to them after
        ' re-initialising.
        Call ClearalPtnDB()
    End Sub

    Public Sub ImportData(ByRef refSrc As clsPatternInfo, ByVal objEnvVars As clsEnvVars, ByVal bSetMask As Boolean, _
                            ByRef nMaskLength() As Integer, ByRef objScan As clsScan)
        Dim nDummy As Short
        On Error GoTo ErrorHandler

        Dim nCellNo As Short
        Dim nADChNo As Short
        Dim nIndex As Integer
        Dim objPtn As clsPattern
        Dim refSrcPtn As clsPattern

        ' Patterns are cloned from the source's cell-0 template. If the source has none, the
        ' method returns before clearing, so the current patterns survive.
        refSrcPtn = refSrc.GetItemByCell(0)
        If refSrcPtn Is Nothing Then Exit Sub

        Call ClearalPtnDB()

        '// Make PtnDB
        For nCellNo = 0 To mrefWork.NoOfCells - 1
            For nADChNo = 0 To objEnvVars.NoOfADChs - 1
                ' Only cell and channel pairs the scan reports as existing get a pattern, so this
                ' list can be sparser than the one MakeNewRecipe builds.
                If objScan.ExistCombination(nCellNo, nADChNo, nDummy) Then
                    objPtn = New clsPattern(AppPath, LogPathAtNew)
                    objPtn.Initialize(mrefWork)
                    objPtn.ImportData(refSrcPtn, nCellNo, nADChNo, bSetMask, nMaskLength)

                    nIndex = malPatternDB.BinarySearch(objPtn)
                    ' Not turns BinarySearch's negative miss result into the insertion index; a
                    ' miss of -3 gives Not -3 = 2.
                    malPatternDB.Insert(Not nIndex, objPtn)
                End If
            Next
        Next
        Exit Sub

ErrorHandler:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ImportData[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    Public Overrides Sub MakeNewRecipe(ByRef strWorkName As String, ByVal nCells As Short, ByVal nRows As Short, ByVal nSensors As Short, ByVal nLines As Integer, ByVal nCrossLines As Integer, ByVal dPitch As Double, ByVal dCrossPitch As Double)
        On Error GoTo ErrorHandler

        Dim r As Integer
        Dim c As Integer
        Dim s As Integer
        Dim objPtn As clsPattern
        Dim nIndex As Integer

        Call ClearalPtnDB()

        Dim nCellsInPhs As Short
        Dim nSnssInRow As Short
        ' Integer division splits sensors and cells evenly across rows. With nSensors 8, nCells 4
        ' and nRows 2, there are 4 sensors and 2 cells per row, and row 0 pairs sensors 0-3 with
        ' cells 0-1 for 8 patterns, 16 in all. A remainder is dropped: 7 sensors over 2 rows
        ' covers only sensors 0-5. nRows 0 divides by zero and lands in the handler.
        nSnssInRow = nSensors \ nRows
        nCellsInPhs = nCells \ nRows

        '// Make PtnDB
        For r = 0 To nRows - 1
            For s = r * nSnssInRow To (r + 1) * nSnssInRow - 1
                For c = r * nCellsInPhs To (r + 1) * nCellsInPhs - 1
                    objPtn = New clsPattern(AppPath, LogPathAtNew)
                    objPtn.Initialize(mrefWork)

                    objPtn.MakeNewRecipe(s, c, nLines)
                    nIndex = malPatternDB.BinarySearch(objPtn)
                    ' When an equal key already exists, the new pattern is inserted beside it, so
                    ' duplicates can sit next to each other here.
                    If nIndex < 0 Then nIndex = Not nIndex

                    malPatternDB.Insert(nIndex, objPtn)
                Next
            Next
        Next

        'Set ThresholdType
        For r = 0 To UBound(mudtPtnDB)
            mudtPtnDB(r).enmThType = enuThType.Both
        Next

        MyBase.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        Exit Sub

ErrorHandler:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".MakeNewRecipe[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    Friend Overrides Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo ErrorHandler

        Dim r As Integer
        Dim c As Integer
        Dim n As Integer
        Dim nNoOfData As Integer
        Dim objPtn As clsPattern
        Dim nIndex As Integer
        Dim strDat() As String

        ' The base class consumes its own section first; the result returned is the base's,
        ' changed only to False if an error reaches the handler.
        ReadFrom = MyBase.ReadFrom(tfp, nVersion)

        Call ClearalPtnDB()

        ' Skips the "=PatternInfo=" marker that WriteTo emits.
        tfp.ReadLine()

        '// ThreshType
        n = 0
        For r = 0 To clsPatternInfo.CN_ROW_NUM - 1
            strDat = Split(tfp.ReadLine, ",")
            For c = 0 To CN_COL_NUM - 1
                ' Field 0 is the "ThType{r}" label, so values start at c + 1. Channels fill in
                ' order, line r holding channels r*64 to r*64+63.
                mudtPtnDB(n).enmThType = strDat(c + 1)
                n += 1
            Next
        Next

        '// Make PtnDB
        strDat = Split(tfp.ReadLine, ",")
        ' The "NoOfData,n" line gives how many patterns follow; each pattern then reads its own
        ' lines from tfp.
        nNoOfData = strDat(1)
        For n = 0 To nNoOfData - 1
            objPtn = New clsPattern(AppPath, LogPathAtNew)
            objPtn.Initialize(mrefWork)

            objPtn.ReadFrom(tfp, nVersion)
            nIndex = malPatternDB.BinarySearch(objPtn)
            If nIndex < 0 Then nIndex = Not nIndex

            malPatternDB.Insert(nIndex, objPtn)
        Next

        '// Make PtnDBSum
        If 1025 <= nVersion Then
            strDat = Split(tfp.ReadLine, ",")
            nNoOfData = strDat(1)
            For n = 0 To nNoOfData - 1
                objPtn = New clsPattern(AppPath, LogPathAtNew)
                objPtn.Initialize(mrefWork)

                objPtn.ReadFrom(tfp, nVersion)
                nIndex = malPatternDBSum.BinarySearch(objPtn)
                If nIndex < 0 Then nIndex = Not nIndex

                malPatternDBSum.Insert(nIndex, objPtn)
            Next
        End If
        Exit Function

ErrorHandler:
        ReadFrom = False
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        On Error GoTo ErrorHandler

        Dim r As Integer
        Dim c As Integer
        Dim nCh As Integer
        Dim sb As New System.Text.StringBuilder

        ' Sections are written in the order ReadFrom reads them: base data, marker, 6 threshold
        ' lines, main patterns, then sum patterns.
        WriteTo = MyBase.WriteTo(sw)

        sw.WriteLine("=PatternInfo=")

        '// ThreshType
        nCh = 0
        For r = 0 To CN_ROW_NUM - 1
            sb.Clear()
            sb.Append(String.Format("ThType{0},", r))
            For c = 0 To CN_COL_NUM - 1
                sb.Append(mudtPtnDB(nCh).enmThType)
                sb.Append(",")
                nCh += 1
            Next
            ' Drops the trailing comma left after the last of the 64 values.
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString)
        Next

        '// PtnDB
        sw.WriteLine("NoOfData,{0}", malPatternDB.Count)
        For r = 0 To malPatternDB.Count - 1
            CType(malPatternDB(r), clsPattern).WriteTo(sw)
        Next

        '// PtnDBSum
        sw.WriteLine("NoOfDataOfSum,{0}", malPatternDBSum.Count)
        For r = 0 To malPatternDBSum.Count - 1
            CType(malPatternDBSum(r), clsPattern).WriteTo(sw)
        Next
        Exit Function

ErrorHandler:
        WriteTo = False

        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    Public Function GetItem(ByVal nADChNo As Short, ByVal nCellNo As Short) As clsPattern
        If nADChNo <> 999 Then
            ' Creates the pattern on first request, sized by the work's line count for that
            ' channel. Every call for a real channel therefore returns an object, and the list
            ' grows.
            GetItem = GetItemSub(nADChNo, nCellNo, mrefWork.NoOfLinesByAD(nADChNo), malPatternDB)
        Else
            Dim objPtnSum As clsPattern
            ' The 999 entry takes its line count from the cell's first main-list pattern. The cell
            ' must already have one, or the NoOfLines read fails with no handler in this method.
            objPtnSum = Me.GetItemByCell(nCellNo)
            GetItem = GetItemSub(nADChNo, nCellNo, objPtnSum.NoOfLines, malPatternDBSum)
        End If
    End Function

    Private Function GetItemSub(ByVal nADChNo As Short, ByVal nCellNo As Short, ByVal nNoOfLines As Integer, ByVal al As ArrayList) As clsPattern
        ' This object first serves as the search key, carrying only ADChNo and CellNo; on a miss
        ' it is initialised and becomes the stored pattern.
        Dim objPtn As New clsPattern(AppPath, LogPathAtNew)
        Dim nIndex As Integer
        objPtn.ADChNo = nADChNo
        objPtn.CellNo = nCellNo

        nIndex = al.BinarySearch(objPtn)
        If 0 <= nIndex Then
            'Found
            GetItemSub = al(nIndex)
        Else
            'New
            objPtn.Initialize(mrefWork)
            objPtn.MakeNewRecipe(nADChNo, nCellNo, nNoOfLines)
            ' Inserting at the complemented miss index keeps the list sorted for the next search.
            al.Insert(Not nIndex, objPtn)

            GetItemSub = objPtn
        End If
    End Function

    Public Function SearchItem(ByVal nADChNo As Short, ByVal nCellNo As Short) As clsPattern
        If nADChNo <> 999 Then
            SearchItem = SearchItemSub(nADChNo, nCellNo, Me.malPatternDB)
        Else
            SearchItem = SearchItemSub(nADChNo, nCellNo, Me.malPatternDBSum)
        End If
    End Function

    ''' <summary>
    ''' Same search as GetItemSub but never creates, so Nothing means the pair is absent.
    ''' </summary>
    Private Function SearchItemSub(ByVal nADChNo As Short, ByVal nCellNo As Short, ByVal al As ArrayList) As clsPattern
        Dim objPtn As New clsPattern(AppPath, LogPathAtNew)
        Dim nIndex As Integer
        objPtn.ADChNo = nADChNo
        objPtn.CellNo = nCellNo

        nIndex = al.BinarySearch(objPtn)
        If 0 <= nIndex Then
            'Found
            SearchItemSub = al(nIndex)
        Else
            SearchItemSub = Nothing
        End If
    End Function

    Public Function GetItemByCell(ByVal nCellNo As Short) As clsPattern
        Dim objPtn As New clsPattern(AppPath, LogPathAtNew)
        Dim alDat As ArrayList
        Dim objComparer As New clsPattern.clsSortByCellNo
        Dim nIndex As Integer
        Dim objPtnNext As clsPattern

        ' Searches a shallow copy re-sorted by clsSortByCellNo so malPatternDB keeps its own
        ' order. Each call copies and sorts the whole list.
        alDat = CType(malPatternDB.Clone, ArrayList)
        GetItemByCell = Nothing

        alDat.Sort(objComparer)
        ' The probe uses ADChNo 0. On a miss, the element at the insertion point is accepted only
        ' if its CellNo equals the requested cell, otherwise Nothing is returned.
        objPtn.ADChNo = 0
        objPtn.CellNo = nCellNo
        nIndex = alDat.BinarySearch(objPtn, objComparer)
        If 0 <= nIndex Then
            'Found
            GetItemByCell = alDat(nIndex)
        Else
            'Not Found
            nIndex = Not nIndex
            If nIndex < alDat.Count Then
                objPtnNext = alDat(nIndex)
                If objPtnNext.CellNo = nCellNo Then GetItemByCell = objPtnNext
            End If

        End If

    End Function

    Private Sub ClearalPtnDB()
        Dim n As Integer
        Dim al As ArrayList

        If Not malPatternDB Is Nothing Then
            al = malPatternDB
            For n = 0 To al.Count - 1
                CType(al(n), clsPattern).Dispose()
            Next
            al = Nothing
        End If
        ' Clear runs outside the Nothing checks, so OnNew must have created both lists first.
        malPatternDB.Clear()

        If Not malPatternDBSum Is Nothing Then
            al = malPatternDBSum
            For n = 0 To al.Count - 1
                CType(al(n), clsPattern).Dispose()
            Next
            al = Nothing
        End If
        malPatternDBSum.Clear()
    End Sub

    Public Sub ReplaceItems(ByRef alPtn As ArrayList)
        Dim objPtnR As clsPattern
        Dim nIndex As Integer

        ' Each incoming pattern replaces the stored one with an equal key, in the list chosen by
        ' its ADChNo. Patterns with no match are ignored, not added.
        For Each objPtnR In alPtn
            If objPtnR.ADChNo <> 999 Then
                nIndex = malPatternDB.BinarySearch(objPtnR)
                If 0 <= nIndex Then malPatternDB(nIndex) = objPtnR
            Else
                nIndex = malPatternDBSum.BinarySearch(objPtnR)
                If 0 <= nIndex Then malPatternDBSum(nIndex) = objPtnR
            End If
        Next
    End Sub

    Public Sub DelUnnecessaryOne(ByRef objScan As clsScan)
        Dim nDummy As Short
        On Error GoTo ErrorHandler

        Dim alData As New ArrayList(383616)
        Dim objPtnR As clsPattern

        alData = ArrayList.Synchronized(alData)
        ' Filtering keeps the original order, so the new list stays sorted; only malPatternDB is
        ' filtered, and the sum list is left as is.
        For Each objPtnR In malPatternDB
            If objScan.ExistCombination(objPtnR.CellNo, objPtnR.ADChNo, nDummy) = True Then
                alData.Add(objPtnR)
            End If
        Next

        malPatternDB.Clear()
        malPatternDB = alData

        Exit Sub

ErrorHandler:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".DelUnnecessaryOne[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    Public Sub SetMask(ByRef objRcp As clsRecipe, ByVal bSetMask As Boolean, ByRef nMaskLength() As Integer)
        On Error GoTo ErrorHandler

        Dim objPtn As clsPattern

        For Each objPtn In malPatternDB
            objPtn.SetMask(objRcp, bSetMask, nMaskLength)
        Next
        Exit Sub

ErrorHandler:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".SetMask[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    Public Sub ResetdxH()
        On Error GoTo ErrorHandler

        Dim objPtn As clsPattern

        For Each objPtn In malPatternDB
            ' Each pattern is passed its own channel number.
            objPtn.ResetdxH(objPtn.ADChNo)
        Next
        Exit Sub

ErrorHandler:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ResetdxH[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    Public Sub SetMask4SameFreq(ByVal nADCh As Short, ByVal n1stSideMask As Integer, ByVal nLastSideMask As Integer, ByVal bSetMask As Boolean, ByRef nMaskLength() As Integer)
        On Error GoTo ErrorHandler

        Dim objPtn As clsPattern

        For Each objPtn In malPatternDB
            ' Only patterns on channel nADCh get the mask; the sum list is untouched.
            If objPtn.ADChNo = nADCh Then
                objPtn.SetMask4SameFreq(n1stSideMask, nLastSideMask, bSetMask, nMaskLength)
            End If
        Next
        Exit Sub

ErrorHandler:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".SetMask4SameFreq[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    Public Sub AdjustPatternDB()
        On Error GoTo ErrorHandler

        Dim objPtn As clsPattern
        Dim objPtnSum As clsPattern

        For Each objPtn In malPatternDB
            objPtn.AdjustPatternDB(objPtn.ADChNo)
        Next

        For Each objPtn In malPatternDBSum
            ' A sum pattern is adjusted with the channel of its cell's first main-list pattern and
            ' is skipped when the cell has none.
            objPtnSum = Me.GetItemByCell(objPtn.CellNo)
            If Not objPtnSum Is Nothing Then
                objPtn.AdjustPatternDB(objPtnSum.ADChNo)
            End If
        Next
        Exit Sub

ErrorHandler:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".AdjustPatternDB[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    Protected Overrides Sub OnDispose()
        MyBase.OnDispose()

        ' Disposes all patterns and drops the work reference after the base class has cleaned up.
        Call ClearalPtnDB()

        mrefWork = Nothing
    End Sub
#End Region

#Region "Implements"
    Private Function Implements_Clone() As Object Implements System.ICloneable.Clone
        ' Returns the strongly typed copy from Clone.
        Return Clone()
    End Function

    Public Function Clone() As clsPatternInfo
        Dim objRet As clsPatternInfo

        ' MemberwiseClone shares the field references, so mrefWork still points at the same work;
        ' each collection is replaced below so the copy owns its own patterns.
        objRet = CType(Me.MemberwiseClone, clsPatternInfo)
        '// malPatternDB
        objRet.malPatternDB = CType(malPatternDB.Clone, ArrayList)
        objRet.malPatternDB.Clear()

        Dim objPtn As clsPattern
        For Each objPtn In malPatternDB
            objRet.malPatternDB.Add(objPtn.Clone)
        Next

        '// mudtPtnDB
        objRet.mudtPtnDB = CType(mudtPtnDB.Clone, typPtnDB())

        '// malPatternDBSum
        objRet.malPatternDBSum = CType(malPatternDBSum.Clone, ArrayList)
        objRet.malPatternDBSum.Clear()

        For Each objPtn In malPatternDBSum
            objRet.malPatternDBSum.Add(objPtn.Clone)
        Next

        Return objRet
    End Function

    Private Sub mrefWork_OnNoOfLinesChanged() Handles mrefWork.OnNoOfLinesChanged
        ' Any change to the work's line count re-runs AdjustPatternDB over both lists.
        Call Me.AdjustPatternDB()
    End Sub
#End Region

End Class
