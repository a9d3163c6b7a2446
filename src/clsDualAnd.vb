' Keeps a sorted list of sensor-number pairs, each with a use flag, as one section of a recipe
' that the base class reads and writes. Each pair is stored with its lower sensor number first,
' and the list is ordered by first then second number. That order lets AddNewItem, DelItem and
' ReadFrom find positions with BinarySearch. WriteTo emits a count line and then one line per
' pair, and ReadFrom consumes the same layout after the base section. Clone gives the copy its own
' list and its own pair objects.
Option Strict On

Imports System.IO
Imports Foundation

<Serializable()> Public Class clsDualAnd : Inherits clsRecipeBase : Implements ICloneable
    ''' <summary>
    ''' One pair entry. Ordering and equality for BinarySearch depend only on the two sensor
    ''' numbers, never on Used.
    ''' </summary>
    Private Class clsAndDB : Implements IComparable, ICloneable
        Private mbUsed As Boolean
        Private mnSensorNo(1) As Int16
        Friend Property Used() As Boolean
            Get
                Return mbUsed
            End Get
            Set(ByVal value As Boolean)
                mbUsed = value
            End Set
        End Property
        Friend Property SensorNo(ByVal nIdx As Integer) As Int16
            Get
                Return mnSensorNo(nIdx)
            End Get
            Set(ByVal sSen As Int16)
                mnSensorNo(nIdx) = sSen
            End Set
        End Property
        ''' <summary>
        ''' Swaps the arguments when needed so slot 0 holds the smaller number. For example,
        ''' New(True, 7, 3) stores 3 then 7, so a pair is found whichever order callers pass it in.
        ''' </summary>
        Friend Sub New(ByVal bUsed As Boolean, ByVal nSensorNo1 As Int16, ByVal nSensorNo2 As Int16)
            mbUsed = bUsed
            If (nSensorNo2 < nSensorNo1) Then
                Dim sTmp As Int16 = nSensorNo1
                nSensorNo1 = nSensorNo2
                nSensorNo2 = sTmp
            End If
            mnSensorNo(0) = nSensorNo1
            mnSensorNo(1) = nSensorNo2
        End Sub
        ''' <summary>
        ''' Orders by first sensor number, then by second, so (2,4) sorts before (2,5), which sorts
        ''' before (3,4). A result of 0 means the same pair, whatever the Used flags are.
        ''' </summary>
        Friend Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim nResult As Integer
            Dim oAnd As clsAndDB = CType(obj, clsAndDB)
            nResult = Me.SensorNo(0).CompareTo(oAnd.SensorNo(0))
            If nResult = 0 Then
                nResult = Me.SensorNo(1).CompareTo(oAnd.SensorNo(1))
            End If
            Return nResult
        End Function
        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
            Return Clone()
        End Function
        Public Function Clone() As clsAndDB
            ' MemberwiseClone would leave both objects on one Int16 array, so the array is copied
            ' to keep SensorNo writes on the clone from reaching the original.
            Dim oAndDB As clsAndDB = CType(Me.MemberwiseClone(), clsAndDB)
            oAndDB.mnSensorNo = CType(mnSensorNo.Clone(), Int16())
            Return oAndDB
        End Function
    End Class

    ''' <summary>
    ''' Sorted list of clsAndDB entries, created in OnNew and replaced in Clone.
    ''' </summary>
    Private malAndDB As ArrayList

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        OnNew()
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Dim nCount As Integer = malAndDB.Count
            Return nCount
        End Get
    End Property

    ''' <summary>
    ''' An index at or beyond Count reads as False, and a write to it is dropped without error.
    ''' </summary>
    Public Property Used(ByVal nIdx As Integer) As Boolean
        Get
            Dim bUse As Boolean = False
            If (Me.malAndDB.Count > nIdx) Then
                bUse = CType(malAndDB.Item(nIdx), clsAndDB).Used
            End If
            Return bUse
        End Get
        Set(ByVal value As Boolean)
            If (Me.malAndDB.Count <= nIdx) Then
                Exit Property
            End If
            CType(malAndDB.Item(nIdx), clsAndDB).Used = value
        End Set
    End Property
    ''' <summary>
    ''' nSen selects slot 0 or 1 of the pair. A slot above 1, or an index at or beyond Count, reads
    ''' as 0 and is ignored on write.
    ''' </summary>
    Public Property SensorNo(ByVal nIdx As Integer, ByVal nSen As Integer) As Int16
        Get
            Dim nSensorNo As Int16 = 0S
            If (Me.malAndDB.Count > nIdx) Then
                If (1 < nSen) Then
                Else
                    nSensorNo = CType(malAndDB.Item(nIdx), clsAndDB).SensorNo(nSen)
                End If
            End If
            Return nSensorNo
        End Get
        Set(ByVal sSen As Int16)
            If (Me.malAndDB.Count <= nIdx) Then
                Exit Property
            End If
            If (1 < nSen) Then
                Exit Property
            End If
            Dim oAndDB As clsAndDB = CType(malAndDB.Item(nIdx), clsAndDB)
            oAndDB.SensorNo(nSen) = sSen
            ' Rebuilt so the lower number is stored first again, as AddNewItem and DelItem
            ' expect. Changing a sensor number can move the pair in the order. Re-sorting keeps
            ' BinarySearch valid, but the pair's index may differ afterwards.
            malAndDB.Item(nIdx) = New clsAndDB(oAndDB.Used, oAndDB.SensorNo(0), oAndDB.SensorNo(1))
            malAndDB.Sort()
        End Set
    End Property

    ''' <summary>
    ''' Reserves room for 384 pairs and wraps the list so each individual list call is synchronized.
    ''' An error is reported through clsUtility.MyMsgBox instead of being raised.
    ''' </summary>
    Protected Overrides Sub OnNew()
        On Error GoTo L0
        malAndDB = New ArrayList(384)
        malAndDB = ArrayList.Synchronized(malAndDB)
        Exit Sub
L0:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub
    ''' <summary>
    ''' Clears the pairs before the base reset, so a new recipe starts with none.
    ''' </summary>
    Public Overrides Sub MakeNewRecipe(ByRef strWorkName As String, ByVal nCells As Short, ByVal nRows As Short, ByVal nSensors As Short, ByVal nLines As Integer, ByVal nCrossLines As Integer, ByVal dPitch As Double, ByVal dCrossPitch As Double)
        On Error GoTo L0
        Me.malAndDB.Clear()

        MyBase.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)

        Exit Sub
L0:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".MakeNewRecipe[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub
    ''' <summary>
    ''' Reads the base section, skips the section header, and takes the count from field 1 of the
    ''' "NoOfData,N" line. Each following "used,sensor1,sensor2" line is inserted where BinarySearch
    ''' points (complemented when negative), so the list ends sorted even if the file is not.
    ''' Example: with (1,3) and (2,5) stored, reading (2,4) gives -2, whose complement 1 places it
    ''' between them. A pair already present is inserted again beside it. A parse error sets the
    ''' result to False and reports it.
    ''' </summary>
    Friend Overrides Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo L0
        ReadFrom = MyBase.ReadFrom(tfp, nVersion)

        tfp.ReadLine()

        Me.malAndDB.Clear()
        Dim Wk() As String = Split(tfp.ReadLine(), ",")
        Dim nCount As Integer = CInt(Wk(1))
        For nCtr As Integer = 0 To (nCount - 1)
            Wk = Split(tfp.ReadLine(), ",")
            Dim oAndDB As New clsAndDB(CBool(Wk(0)), CShort(Wk(1)), CShort(Wk(2)))
            Dim nIdx As Integer = Me.malAndDB.BinarySearch(oAndDB)
            If (nIdx < 0) Then
                nIdx = Not (nIdx)
            End If
            Me.malAndDB.Insert(nIdx, oAndDB)
        Next nCtr

        Exit Function
L0:
        ReadFrom = False

        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function
    ''' <summary>
    ''' Writes the base section, a header, the count, and then the pairs in list order. CInt turns
    ''' True into -1 and False into 0, and ReadFrom's CBool turns these back into the same flag.
    ''' </summary>
    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        On Error GoTo L0
        WriteTo = MyBase.WriteTo(sw)

        sw.WriteLine("=DualAnd=")

        sw.WriteLine("NoOfData,{0}", Me.malAndDB.Count)
        For nCtr As Integer = 0 To (Me.malAndDB.Count - 1)
            Dim oAndDB As clsAndDB = CType(Me.malAndDB.Item(nCtr), clsAndDB)
            sw.WriteLine("{0},{1},{2}", CInt(oAndDB.Used), oAndDB.SensorNo(0), oAndDB.SensorNo(1))
            oAndDB = Nothing
        Next nCtr

        Exit Function
L0:
        WriteTo = False

        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    ''' <summary>
    ''' Copies the pair at nIdx into the ByRef arguments and returns True. For an index at or beyond
    ''' Count it returns False and leaves the arguments untouched.
    ''' </summary>
    Public Function GetItem(ByVal nIdx As Integer, ByRef bUsed As Boolean, ByRef nSensorNo1 As Int16, ByRef nSensorNo2 As Int16) As Boolean
        Dim bKey As Boolean = False
        If (Me.malAndDB.Count > nIdx) Then
            Dim oAndDB As clsAndDB = CType(Me.malAndDB.Item(nIdx), clsAndDB)
            bUsed = oAndDB.Used
            nSensorNo1 = oAndDB.SensorNo(0)
            nSensorNo2 = oAndDB.SensorNo(1)
            oAndDB = Nothing
            bKey = True
        End If
        Return bKey
    End Function
    ''' <summary>
    ''' A pair already stored, in either argument order and whatever its Used flag, gives a
    ''' non-negative search result. In that case nothing is added and the call returns False.
    ''' </summary>
    Public Function AddNewItem(ByVal bUsed As Boolean, ByVal nSen1 As Int16, ByVal nSen2 As Int16) As Boolean
        Dim bKey As Boolean = False
        Dim nIdx As Integer
        Dim oAndDB As New clsAndDB(bUsed, nSen1, nSen2)
        nIdx = Me.malAndDB.BinarySearch(oAndDB)
        If (nIdx < 0) Then
            nIdx = Not (nIdx)
            Me.malAndDB.Insert(nIdx, oAndDB)
            bKey = True
        End If
        Return bKey
    End Function
    Public Function DelItem(ByVal nSen1 As Int16, ByVal nSen2 As Int16) As Boolean
        Dim bKey As Boolean = False
        Dim nIdx As Integer
        ' Used is only part of the search key and CompareTo ignores it, so False here matches a
        ' stored pair of either flag.
        Dim oAndDB As New clsAndDB(False, nSen1, nSen2)
        nIdx = Me.malAndDB.BinarySearch(oAndDB)
        If (0 <= nIdx) Then
            Me.malAndDB.RemoveAt(nIdx)
            bKey = True
        End If
        Return bKey
    End Function

    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        Return Clone()
    End Function
    ''' <summary>
    ''' The copied list first holds the original's item references, so it is wrapped, emptied and
    ''' refilled with clones of each pair. Clearing touches only the new list, and the two recipes
    ''' end up sharing no clsAndDB objects.
    ''' </summary>
    Public Function Clone() As clsDualAnd
        Dim oClone As clsDualAnd = CType(Me.MemberwiseClone(), clsDualAnd)
        oClone.malAndDB = CType(malAndDB.Clone(), ArrayList)
        oClone.malAndDB = ArrayList.Synchronized(oClone.malAndDB)
        oClone.malAndDB.Clear()

        Dim oAndDB As clsAndDB
        For Each oAndDB In malAndDB
            oClone.malAndDB.Add(oAndDB.Clone())
        Next
        Return oClone
    End Function
End Class
