' Holds a per-cell list of correction entries plus an averaging range for a recipe, on top of the
' base recipe's creation, text reading and text writing. The list is kept sorted ascending by cell
' number, so lookups and insertions can binary-search through the nested entry type's CompareTo.
' Creating a new recipe, importing, reading a file or changing the cell count each rebuilds or
' resizes the list. WriteTo and ReadFrom share one line format that follows the base class's own
' section. OnNew and Clone wrap the list they create with ArrayList.Synchronized, and most methods
' report errors through clsUtility.MyMsgBox instead of throwing.
Option Strict On
Option Explicit On
Imports Foundation

<Serializable()> _
Partial Public Class clsAdjst1st
    Inherits clsRecipeBase
    Implements ICloneable

#Region "変数"
    Private mnRange As Integer                                  '吸光度平均管理
    ''' <summary>
    ''' Sorted ascending by CellNo; MakeNewRecipe, ReadFrom, GetItem and ModifyNoOfCells rely on
    ''' that order for BinarySearch.
    ''' </summary>
    Private malAdjustDB As ArrayList                            '補正データ(CellNo順)
#End Region

#Region "プロパティ"
    Public Property Range() As Integer                          '吸光度平均管理
        Get
            Range = mnRange
        End Get
        Set(ByVal value As Integer)
            mnRange = value
        End Set
    End Property
    ''' <summary>
    ''' Scans the entries one by one instead of binary searching, and returns Nothing when no entry
    ''' has that cell number.
    ''' </summary>
    Default Public ReadOnly Property AdjstDB(ByVal nCellNo As Integer) As clsAdjstDB
        Get
            For Each d As clsAdjstDB In malAdjustDB
                If d.CellNo = nCellNo Then
                    Return d
                End If
            Next
            Return Nothing
        End Get
    End Property
    Public Property AdjustDBs() As ArrayList
        Get
            Return malAdjustDB
        End Get
        Set(ByVal value As ArrayList)
            malAdjustDB = value
        End Set
    End Property
    ''' <summary>
    ''' Builds a new synchronized list holding a copy of each entry, so edits to the result do not
    ''' reach this recipe's entries.
    ''' </summary>
    Public ReadOnly Property AdjustDBsClone() As ArrayList
        Get
            Dim a As New ArrayList
            'マルチタスク対応
            a = ArrayList.Synchronized(a)
            Dim d As clsAdjstDB
            For Each d In malAdjustDB
                a.Add(d.Clone)
            Next
            Return a
        End Get
    End Property
#End Region

#Region "メソッド"
    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        OnNew()
    End Sub
    ''' <summary>
    ''' 999 is only the starting capacity and the list still grows past it. The synchronized wrapper
    ''' covers single calls on the list but not enumeration with For Each.
    ''' </summary>
    Protected Overrides Sub OnNew()
        On Error GoTo ErrHandler
        'マルチタスク対応
        malAdjustDB = New ArrayList(999)
        malAdjustDB = ArrayList.Synchronized(malAdjustDB)
        Exit Sub
' The error is shown and logged instead of raised, so the caller carries on.
ErrHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub
    Public Overloads Overrides Sub MakeNewRecipe(ByRef strWorkName As String, ByVal nCells As Short, ByVal nRows As Short, ByVal nSensors As Short, ByVal nLines As Integer, ByVal nCrossLines As Integer, ByVal dPitch As Double, ByVal dCrossPitch As Double)
        On Error GoTo ErrHandler
        Dim i As Integer
        Dim d As clsAdjstDB
        Dim nIdx As Integer
        malAdjustDB.Clear()
        ' Creates one unused entry with RefLineNo 0 for each cell from 0 to nCells-1, before the
        ' base class builds its own part.
        For i = 0 To nCells - 1
            d = New clsAdjstDB(CShort(i), False, 0)
            nIdx = malAdjustDB.BinarySearch(d)
            ' A negative result is the complement of the insertion point: with cells 0 and 1
            ' present, searching for 2 returns -3, and Not -3 is 2, the end of the list.
            If nIdx < 0 Then nIdx = Not nIdx
            malAdjustDB.Insert(nIdx, d)
        Next
        MyBase.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        Exit Sub
ErrHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".MakeNewRecipe[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub
    Public Sub ImportData(ByRef refSrc As clsAdjst1st, ByVal nNoOfCells As Short)
        On Error GoTo ErrHandler
        Dim i As Integer
        Dim d As clsAdjstDB
        Dim b As clsAdjstDB
        ' The template is looked up by cell number 0 through GetItem, not by list position. If the
        ' source has no entry for cell 0, b is Nothing.
        If 0 < refSrc.AdjustDBs.Count Then
            b = refSrc.GetItem(0)
        Else
            b = Nothing
        End If
        mnRange = refSrc.Range
        malAdjustDB.Clear()
        If b IsNot Nothing Then
            ' Every cell copies the template's Used and RefLineNo. Cells are added in ascending
            ' order, so the sort holds without searching.
            For i = 0 To nNoOfCells - 1
                d = New clsAdjstDB(CShort(i), b.Used, b.RefLineNo)
                malAdjustDB.Add(d)
            Next
        Else
            For i = 0 To nNoOfCells - 1
                d = New clsAdjstDB(CShort(i), False, 0)
                malAdjustDB.Add(d)
            Next
        End If

        Exit Sub
ErrHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ImportData[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub
    Friend Overrides Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo ErrHandler
        Dim i As Integer
        Dim nNoOfData As Integer
        Dim nIdx As Integer
        Dim d As clsAdjstDB
        Dim strBuffs() As String

        ' The base class reads its section first, so this part starts exactly where the base left
        ' the reader; WriteTo writes in the same order.
        ReadFrom = MyBase.ReadFrom(tfp, nVersion)

        'ラインメモリメモ
        tfp.ReadLine()
        '最大補正ポイント数　使い方がイマイチ不明
        '補正ポイントデータ
        malAdjustDB.Clear()
        ' The header written by WriteTo has fields 1 and 3 holding the count and the range, e.g.
        ' "NoOfData,3,Range,5" gives 3 entries and Range 5.
        strBuffs = Split(tfp.ReadLine, ",")
        nNoOfData = CInt(strBuffs(1))
        mnRange = CInt(strBuffs(3))
        For i = 0 To nNoOfData - 1
            strBuffs = Split(tfp.ReadLine, ",")
            ' WriteTo stores Used as CInt of a Boolean, which is -1 for True and 0 for False, and
            ' CBool("-1") reads back True. Lines that arrive out of order are still inserted in
            ' sorted position.
            d = New clsAdjstDB(CShort(strBuffs(0)), CBool(strBuffs(1)), CInt(strBuffs(2)))
            nIdx = malAdjustDB.BinarySearch(d)
            If nIdx < 0 Then nIdx = Not nIdx
            malAdjustDB.Insert(nIdx, d)
        Next
        Exit Function
ErrHandler:
        ' A short line or a field that fails to convert lands here and returns False, keeping the
        ' entries read so far.
        ReadFrom = False
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function
    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        On Error GoTo ErrHandler
        Dim i As Integer
        Dim d As clsAdjstDB

        WriteTo = MyBase.WriteTo(sw)

        'ラインメモリメモ
        sw.WriteLine("=Adjust1stLine=")
        '最大補正ポイント数　使い方がイマイチ不明
        '補正ポイントデータ
        sw.WriteLine("NoOfData,{0},Range,{1}", malAdjustDB.Count, mnRange)
        ' Writes one line per entry as "CellNo,Used,RefLineNo" in list order, which is ascending
        ' cell number.
        For i = 0 To malAdjustDB.Count - 1
            d = DirectCast(malAdjustDB(i), clsAdjstDB)
            sw.WriteLine("{0},{1},{2}", d.CellNo, CInt(d.Used), d.RefLineNo)
            d = Nothing
        Next
        Exit Function
ErrHandler:
        WriteTo = False
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function
    Public Function GetItem(ByVal nCellNo As Short) As clsAdjstDB
        Dim idx As Integer
        ' The probe carries only the cell number that matters, since CompareTo looks at nothing
        ' else.
        Dim d As New clsAdjstDB(nCellNo, False, 0)
        idx = malAdjustDB.BinarySearch(d)
        If 0 <= idx Then
            Return DirectCast(malAdjustDB(idx), clsAdjstDB)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Trims or extends the list so it covers cells 0 to nCells-1, and keeps the settings of cells
    ''' that remain. With 5 entries and nCells 3, cells 3 and 4 are removed. With 3 entries and
    ''' nCells 5, cells 3 and 4 are added unused with RefLineNo 0. The nIdx checks skip a cell that
    ''' is already absent or already present.
    ''' </summary>
    Public Sub ModifyNoOfCells(ByVal nCells As Short)
        On Error GoTo ErrHandler
        Dim nIdx As Integer
        Dim c As Short
        Dim d As clsAdjstDB
        Dim n As Short

        '可能なケースは以下3通り
        'ケース１：ポイントの追加　n<nPt
        'ケース２：ポイントの削除　nPt<n
        'ケース３：熱対策で自動エンコーダ後が辻褄あわずにUNDO 0<=n<=nPtAndUnused　省略
        n = CShort(malAdjustDB.Count)
        If nCells < n Then
            For c = nCells To n - 1S
                d = New clsAdjstDB(c, False, 0)
                nIdx = malAdjustDB.BinarySearch(d)
                If 0 <= nIdx Then malAdjustDB.RemoveAt(nIdx)
            Next
        ElseIf n < nCells Then
            For c = n To nCells - 1S
                d = New clsAdjstDB(c, False, 0)
                nIdx = malAdjustDB.BinarySearch(d)
                If nIdx < 0 Then malAdjustDB.Insert(Not nIdx, d)
            Next
        End If
        Exit Sub
ErrHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ModifyNoOfCells[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub
#End Region

#Region "IClonable"
    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function
    Public Function Clone() As clsAdjst1st
        Dim cln As clsAdjst1st
        ' MemberwiseClone copies mnRange but shares the list reference, so the list is replaced
        ' next.
        cln = DirectCast(Me.MemberwiseClone, clsAdjst1st)
        'Array
        cln.malAdjustDB = DirectCast(Me.malAdjustDB.Clone, ArrayList)
        'マルチタスク対応
        cln.malAdjustDB = ArrayList.Synchronized(cln.malAdjustDB)
        ' The cloned list still holds the original entries, so it is emptied and refilled with
        ' copies, which keeps the clone's entries separate from this recipe's.
        cln.malAdjustDB.Clear()
        Dim d As clsAdjstDB
        For Each d In malAdjustDB
            cln.malAdjustDB.Add(d.Clone)
        Next
        Return cln

    End Function
#End Region

#Region "内部設定値"
    Partial Public Class clsAdjstDB
        Implements IComparable
        Implements ICloneable
        Private mnCellNo As Short
        Private mbUsed As Boolean
        Private mnRefLineNo As Integer
        Public ReadOnly Property CellNo() As Short
            Get
                Return mnCellNo
            End Get
        End Property
        Public Property Used() As Boolean
            Get
                Return mbUsed
            End Get
            Set(ByVal value As Boolean)
                mbUsed = value
            End Set
        End Property
        Public Property RefLineNo() As Integer
            Get
                Return mnRefLineNo
            End Get
            Set(ByVal value As Integer)
                mnRefLineNo = value
            End Set
        End Property
        Public Sub New(ByVal nCellNo As Short, ByVal bUsed As Boolean, ByVal nRefLineNo As Integer)
            mnCellNo = nCellNo
            mbUsed = bUsed
            mnRefLineNo = nRefLineNo
        End Sub
        ''' <summary>
        ''' Orders by CellNo only; Used and RefLineNo play no part, so two entries for the same cell
        ''' compare equal. Passing an object of another type raises InvalidCastException.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim d As clsAdjstDB = DirectCast(obj, clsAdjstDB)
            Return mnCellNo.CompareTo(d.CellNo)
        End Function
        Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
            Return Clone()
        End Function
        Public Function Clone() As clsAdjstDB
            ' A shallow copy is a full copy here because all three fields are value types.
            Return DirectCast(Me.MemberwiseClone, clsAdjstDB)
        End Function

    End Class
#End Region

End Class
