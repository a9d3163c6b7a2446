' Holds the layout of a work: its cells on the glass, a list of line-pattern databases sorted by
' ID, and a table that tells each AD channel, and the crossing lines, which database ID to use.
' Each clsPatternInfoDB turns blocks of repeated pitches into two cached tables per line: the
' distance from the first line and a global line number. Every edit to blocks, pitches, steps or
' the first line number rebuilds the affected table at once. The outer clsWork properties reach a
' database by list index, by ID through binary search, or by AD channel through the ID table, and
' most of them do nothing or return a default while mbValid is False. ReadFrom and WriteTo carry
' the whole state as labelled comma-separated lines, with each database nested after its ID line.
' NGPos2GlassPos combines a cell rectangle with both line tables to place a point on the glass.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports Foundation

<Serializable()> Partial Public Class clsWork
    Inherits clsRecipeBase
    Implements ICloneable

    ''' <summary>
    ''' One block of a pattern. The pitch sequence dPitch, with a matching line-number step in
    ''' nLineNoInterval for each pitch, is repeated nNoOfRept times, so the block adds nNoOfPitchs *
    ''' nNoOfRept lines. The edits in clsPatternInfoDB keep nNoOfPitchs equal to the array lengths.
    ''' A block created by growing NoOfPtnBlks is the exception: it has no arrays and a count of 0.
    ''' </summary>
    Private Structure typPatternBlk
        Dim nNoOfRept As Integer
        Dim nNoOfPitchs As Integer
        Dim dPitch() As Double
        Dim nLineNoInterval() As Integer

        ''' <summary>
        ''' Sets up a block that adds no lines yet. It has one pitch of 0.0 with step 1 but zero
        ''' repeats, so GetNoOfPatterns is unchanged until NoOfRept is set.
        ''' </summary>
        Public Sub Initialize()
            nNoOfRept = 0
            nNoOfPitchs = 1
            ReDim dPitch(0)
            ReDim nLineNoInterval(0)
            dPitch(0) = 0.0
            nLineNoInterval(0) = 1
        End Sub
    End Structure

    ''' <summary>
    ''' One line pattern identified by ID. The udtPtnBlk blocks define the lines in order. dx and
    ''' nGlbLineNo are caches rebuilt from the blocks and indexed by the cell-local line number.
    ''' </summary>
    Public Class clsPatternInfoDB
        Implements IComparable, ICloneable

        ''' <summary>
        ''' Fixed at construction. CompareTo orders by this value alone, which keeps the outer list
        ''' sorted and lets PtnInfoIdxByID search it.
        ''' </summary>
        Public ReadOnly ID As Integer

        ''' <summary>
        ''' Kept equal to udtPtnBlk.Length by every block edit and by ReadFrom. The per-block
        ''' properties check indexes against this count rather than against the array.
        ''' </summary>
        Private nNoOfPtnBlks As Short
        Private n1stLineNo As Integer

        Private udtPtnBlk() As typPatternBlk

        Private dx() As Double
        ''' <summary>
        ''' nGlbLineNo(i) is the global number of line i, filled by CalcGlbLineNo. After both
        ''' rebuilds it has the same length as dx.
        ''' </summary>
        Private nGlbLineNo() As Integer

        Public Sub New(ByVal nID As Integer)
            ID = nID
            nNoOfPtnBlks = 0
            n1stLineNo = 0
            ' No blocks yet: one line, at 0.0. The block edits below need the arrays to exist.
            ReDim udtPtnBlk(-1)
            CalcXPos()
            CalcGlbLineNo()
        End Sub

        ''' <summary>
        ''' Compares by ID only, so a probe built with just an ID, as in PtnInfoIdxByID, matches the
        ''' stored DB with that ID. Passing an object that is not a clsPatternInfoDB makes CType
        ''' throw.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim CompareDB As clsPatternInfoDB

            CompareDB = CType(obj, clsPatternInfoDB)
            Return ID.CompareTo(CompareDB.ID)
        End Function

        ''' <summary>
        ''' Appends an initialized block. Because that block has zero repeats the line count stays
        ''' the same, but both tables are still rebuilt.
        ''' </summary>
        Public Sub AddPtnBlk()
            ReDim Preserve udtPtnBlk(UBound(udtPtnBlk) + 1)
            udtPtnBlk(UBound(udtPtnBlk)).Initialize()
            nNoOfPtnBlks = CShort(udtPtnBlk.Length)

            CalcXPos()
            CalcGlbLineNo()
        End Sub

        Public Sub InsPtnBlk(ByVal nIdx As Integer)
            If nIdx < 0 Then
                Exit Sub
            End If
            ' Valid positions run from 0 to the last index. An empty DB therefore rejects every
            ' insert, and appending needs AddPtnBlk.
            If UBound(udtPtnBlk) < nIdx Then
                Exit Sub
            End If

            ReDim Preserve udtPtnBlk(UBound(udtPtnBlk) + 1)

            Dim nPtnBlk As Integer
            ' Copies blocks from the end down to nIdx up by one slot, working downward so no block
            ' is overwritten before it is copied. Copying a structure shares its array references,
            ' but slot nIdx then gets fresh arrays from Initialize, so the two slots part ways.
            For nPtnBlk = UBound(udtPtnBlk) - 1 To nIdx Step -1
                udtPtnBlk(nPtnBlk + 1) = udtPtnBlk(nPtnBlk)
            Next
            udtPtnBlk(nIdx).Initialize()
            nNoOfPtnBlks = CShort(udtPtnBlk.Length)

            CalcXPos()
            CalcGlbLineNo()
        End Sub

        Public Sub DelPtnBlk(ByVal nIdx As Integer)
            If nIdx < 0 Then
                Exit Sub
            End If
            If UBound(udtPtnBlk) < nIdx Then
                Exit Sub
            End If

            ' The last remaining block is never deleted; in that case the call does nothing.
            If 1 < udtPtnBlk.Length Then
                Dim nPtnBlk As Integer
                ' Moves each later block down over nIdx, then drops the duplicated last slot.
                For nPtnBlk = nIdx To UBound(udtPtnBlk) - 1
                    udtPtnBlk(nPtnBlk) = udtPtnBlk(nPtnBlk + 1)
                Next
                ReDim Preserve udtPtnBlk(UBound(udtPtnBlk) - 1)
                nNoOfPtnBlks = CShort(udtPtnBlk.Length)

                CalcXPos()
                CalcGlbLineNo()
            End If
        End Sub

        ''' <summary>
        ''' Appends a pitch of 0.0 with step 1. Each repeat of the block gains one line, so the line
        ''' count grows by the block's repeat count; with 3 repeats, 3 more lines appear.
        ''' </summary>
        Public Sub AddPtnPitch(ByVal nBlkIdx As Integer)
            If nBlkIdx < 0 Then
                Exit Sub
            End If
            If UBound(udtPtnBlk) < nBlkIdx Then
                Exit Sub
            End If

            With udtPtnBlk(nBlkIdx)
                ReDim Preserve .dPitch(UBound(.dPitch) + 1)
                ReDim Preserve .nLineNoInterval(UBound(.nLineNoInterval) + 1)
                .dPitch(UBound(.dPitch)) = 0.0
                .nLineNoInterval(UBound(.nLineNoInterval)) = 1
                .nNoOfPitchs = .dPitch.Length
            End With

            CalcXPos()
            CalcGlbLineNo()
        End Sub

        ''' <summary>
        ''' nPchIdx may range from 0 to the current pitch count. Passing the count appends, because
        ''' the shift loop then runs zero times.
        ''' </summary>
        Public Sub InsPtnPitch(ByVal nBlkIdx As Integer, ByVal nPchIdx As Integer)
            If nBlkIdx < 0 Then
                Exit Sub
            End If
            If UBound(udtPtnBlk) < nBlkIdx Then
                Exit Sub
            End If

            Dim nPtnPch As Integer
            With udtPtnBlk(nBlkIdx)
                ReDim Preserve .dPitch(UBound(.dPitch) + 1)
                ReDim Preserve .nLineNoInterval(UBound(.nLineNoInterval) + 1)

                For nPtnPch = UBound(.dPitch) - 1 To nPchIdx Step -1
                    .dPitch(nPtnPch + 1) = .dPitch(nPtnPch)
                    .nLineNoInterval(nPtnPch + 1) = .nLineNoInterval(nPtnPch)
                Next
                .dPitch(nPchIdx) = 0.0
                .nLineNoInterval(nPchIdx) = 1

                .nNoOfPitchs = .dPitch.Length
            End With

            CalcXPos()
            CalcGlbLineNo()
        End Sub

        Public Sub DelPtnPitch(ByVal nBlkIdx As Integer, ByVal nPchIdx As Integer)
            If nBlkIdx < 0 Then
                Exit Sub
            End If
            If UBound(udtPtnBlk) < nBlkIdx Then
                Exit Sub
            End If

            Dim nPtnPch As Integer
            With udtPtnBlk(nBlkIdx)
                ' A block always keeps at least one pitch here. Deleting the only one does
                ' nothing, and the tables are rebuilt only when a pitch was removed.
                If 1 < .dPitch.Length Then
                    For nPtnPch = nPchIdx To UBound(.dPitch) - 1
                        .dPitch(nPtnPch) = .dPitch(nPtnPch + 1)
                        .nLineNoInterval(nPtnPch) = .nLineNoInterval(nPtnPch + 1)
                    Next
                    ReDim Preserve .dPitch(UBound(.dPitch) - 1)
                    ReDim Preserve .nLineNoInterval(UBound(.nLineNoInterval) - 1)
                    .nNoOfPitchs = .dPitch.Length

                    CalcXPos()
                    CalcGlbLineNo()
                End If
            End With
        End Sub

        Public Property NoOfPtnBlks() As Short
            Get
                Return nNoOfPtnBlks
            End Get
            Set(ByVal Value As Short)
                ' Shrinking drops blocks from the end. Growing adds blocks with no arrays and zero
                ' pitches and repeats, unlike AddPtnBlk, so they add no lines. A value of 0 leaves
                ' an empty array.
                nNoOfPtnBlks = Value
                ReDim Preserve udtPtnBlk(Value - 1)

                CalcXPos()
                CalcGlbLineNo()
            End Set
        End Property

        Property FirstLineNo() As Integer
            Get
                Return n1stLineNo
            End Get
            Set(ByVal nVal As Integer)
                ' Only the global numbers depend on the first line number, so dx is not rebuilt.
                n1stLineNo = nVal

                CalcGlbLineNo()
            End Set
        End Property

        ''' <summary>
        ''' Default property: the repeat count of block nBlk. An index outside 0 to NoOfPtnBlks - 1
        ''' reads as 0, and a write to it is ignored. A write rebuilds both tables because the line
        ''' count changes.
        ''' </summary>
        Default Public Property NoOfRept(ByVal nBlk As Integer) As Integer
            Get
                If 0 <= nBlk AndAlso nBlk < nNoOfPtnBlks Then
                    NoOfRept = udtPtnBlk(nBlk).nNoOfRept
                Else
                    NoOfRept = 0
                End If
            End Get
            Set(ByVal Value As Integer)
                If 0 <= nBlk AndAlso nBlk < nNoOfPtnBlks Then
                    udtPtnBlk(nBlk).nNoOfRept = Value

                    CalcXPos()
                    CalcGlbLineNo()
                End If
            End Set
        End Property

        Public Property NoOfPitchs(ByVal nBlk As Integer) As Integer
            Get
                If 0 <= nBlk AndAlso nBlk < nNoOfPtnBlks Then
                    NoOfPitchs = udtPtnBlk(nBlk).nNoOfPitchs
                Else
                    NoOfPitchs = 0
                End If
            End Get
            Set(ByVal Value As Integer)
                If 0 <= nBlk AndAlso nBlk < nNoOfPtnBlks Then
                    With udtPtnBlk(nBlk)
                        Dim nPchIdx, nOldNoOfPitchs As Integer
                        nOldNoOfPitchs = .nNoOfPitchs
                        .nNoOfPitchs = Value
                        ' ReDim Preserve keeps the leading pitches. New pitches are 0.0 and, from
                        ' the loop below, new steps are 1; shrinking cuts the tail. Unlike
                        ' DelPtnPitch this allows 0, which leaves the block with no pitches and so
                        ' no lines.
                        ReDim Preserve .dPitch(Value - 1)
                        ReDim Preserve .nLineNoInterval(Value - 1)
                        If nOldNoOfPitchs < .nNoOfPitchs Then
                            For nPchIdx = nOldNoOfPitchs To .nNoOfPitchs - 1
                                .nLineNoInterval(nPchIdx) = 1
                            Next
                        End If
                    End With

                    CalcXPos()
                    CalcGlbLineNo()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Out-of-range reads return 1, the step a new pitch gets. A write changes only global
        ''' numbers, so only CalcGlbLineNo runs.
        ''' </summary>
        Public Property PtnItvl(ByVal nBlk As Integer, ByVal nPtch As Integer) As Integer
            Get
                If 0 <= nBlk AndAlso nBlk < nNoOfPtnBlks Then
                    With udtPtnBlk(nBlk)
                        If 0 <= nPtch AndAlso nPtch < .nNoOfPitchs Then
                            Return .nLineNoInterval(nPtch)
                        Else
                            Return 1
                        End If
                    End With
                Else
                    Return 1
                End If
            End Get
            Set(ByVal Value As Integer)
                If 0 <= nBlk AndAlso nBlk < nNoOfPtnBlks Then
                    With udtPtnBlk(nBlk)
                        If 0 <= nPtch AndAlso nPtch < .nNoOfPitchs Then
                            .nLineNoInterval(nPtch) = Value

                            CalcGlbLineNo()
                        End If
                    End With
                End If
            End Set
        End Property

        ''' <summary>
        ''' Out-of-range reads return 0. A write moves line positions without changing line numbers,
        ''' so only CalcXPos runs.
        ''' </summary>
        Public Property PtnPitch(ByVal nBlk As Integer, ByVal nPtch As Integer) As Double
            Get
                If 0 <= nBlk AndAlso nBlk < nNoOfPtnBlks Then
                    With udtPtnBlk(nBlk)
                        If 0 <= nPtch AndAlso nPtch < .nNoOfPitchs Then
                            Return .dPitch(nPtch)
                        Else
                            Return 0
                        End If
                    End With
                Else
                    Return 0
                End If
            End Get
            Set(ByVal Value As Double)
                If 0 <= nBlk AndAlso nBlk < nNoOfPtnBlks Then
                    With udtPtnBlk(nBlk)
                        If 0 <= nPtch AndAlso nPtch < .nNoOfPitchs Then
                            .dPitch(nPtch) = Value

                            CalcXPos()
                        End If
                    End With
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns the cached array itself, not a copy, so a caller's writes alter the cache.
        ''' CalcXPos allocates a new array on each rebuild, so a reference taken earlier keeps the
        ''' old positions.
        ''' </summary>
        Public ReadOnly Property LinePos() As Double()
            Get
                Return dx
            End Get
        End Property

        Public ReadOnly Property dX_(ByVal nLineNo As Integer) As Double
            Get
                ' No range check: an index outside the table throws.
                Return dx(nLineNo)
            End Get
        End Property

        ''' <summary>
        ''' Distance of the last line from the first, the same value GetPatternLength computes from
        ''' the blocks.
        ''' </summary>
        Public ReadOnly Property InspLen() As Double
            Get
                Return dx(UBound(dx))
            End Get
        End Property

        Public ReadOnly Property NoOfLines() As Integer
            Get
                ' Line count read from the cache; it equals GetNoOfPatterns after a rebuild.
                Return dx.Length
            End Get
        End Property

        Public ReadOnly Property GlbLineNo() As Integer()
            Get
                ' Returns the cached array itself, not a copy.
                Return nGlbLineNo
            End Get
        End Property

        Public ReadOnly Property GlbLineNo(ByVal nIdx As Integer) As Integer
            Get
                ' An index outside the table reads as 0 instead of throwing.
                If 0 <= nIdx AndAlso nGlbLineNo.Length > nIdx Then
                    Return nGlbLineNo(nIdx)
                Else
                    Return 0
                End If
            End Get
        End Property

        Public ReadOnly Property MaxGlbLineNo() As Integer
            Get
                ' Global number of the last line, which is the largest one while every step is
                ' positive.
                Return nGlbLineNo(UBound(nGlbLineNo))
            End Get
        End Property

        Public Function GetPatternDist(ByVal nLine As Integer) As Double
            On Error GoTo ErrorHandler

            Dim bFind As Boolean
            Dim dPattern As Double
            Dim dPatternNext As Double
            Dim dPattern_r As Double
            Dim nPBIdx_p As Short
            Dim nID As Short
            Dim nPatternEnd As Integer
            Dim nLineNo As Integer
            Dim nPatternStart As Integer
            Dim nRept As Integer

            GetPatternDist = 0.0
            dPattern = 0.0
            nPatternStart = 0
            bFind = False

            For nPBIdx_p = 0 To nNoOfPtnBlks - 1
                With udtPtnBlk(nPBIdx_p)
                    nPatternEnd = nPatternStart + .nNoOfPitchs * .nNoOfRept
                    dPattern_r = 0.0
                    For nID = 0 To .nNoOfPitchs - 1
                        dPattern_r += .dPitch(nID)
                    Next nID
                    ' Distance at the end of this block, carried forward when nLine lies beyond
                    ' it.
                    dPatternNext = dPattern + dPattern_r * .nNoOfRept
                    If nLine <= nPatternEnd Then
                        If 0 < .nNoOfPitchs Then
                            ' Whole repeats before nLine, then the number of leftover pitches
                            ' inside the next repeat.
                            nRept = (nLine - nPatternStart) \ .nNoOfPitchs
                            nLineNo = (nLine - nPatternStart) Mod .nNoOfPitchs
                            dPattern += nRept * dPattern_r
                            For nID = 0 To nLineNo - 1
                                dPattern += .dPitch(nID)
                            Next nID
                            GetPatternDist = dPattern
                        Else
                            ' A block without pitches covers only its start line, whose distance
                            ' is what has been accumulated so far.
                            GetPatternDist = dPattern
                        End If
                        bFind = True
                    Else
                        nPatternStart = nPatternEnd
                        dPattern = dPatternNext
                    End If
                End With
                If bFind Then
                    Exit Function
                End If
            Next nPBIdx_p

            ' A line past every block gets the full pattern length.
            Return dPattern

ErrorHandler:
            ' After the message the function returns whatever GetPatternDist already held, which
            ' is 0.0 unless a block had matched.
            MsgBox(Me.GetType().ToString & ".GetPatternDist[" & Err.Number & "]" & Err.Description, , My.Application.Info.Title)
        End Function

        Public Function CellLineNo2GlbLineNo(ByVal nLineNo As Integer) As Integer
            On Error GoTo ErrorHandler

            Dim bFind As Boolean
            Dim nIdx As Short
            Dim nID As Short
            Dim nPatternEnd As Integer
            Dim nAmari As Integer
            Dim nLine As Integer
            Dim nPatternStart As Integer
            Dim nRept As Integer
            Dim nTotalLine As Integer
            Dim nPatternLen As Integer

            CellLineNo2GlbLineNo = 0
            nPatternStart = 0
            nLine = 0
            bFind = False

            For nIdx = 0 To nNoOfPtnBlks - 1
                With udtPtnBlk(nIdx)
                    nPatternEnd = nPatternStart + .nNoOfPitchs * .nNoOfRept
                    nPatternLen = 0
                    For nID = 0 To .nNoOfPitchs - 1
                        nPatternLen += .nLineNoInterval(nID)
                    Next nID
                    nTotalLine = nLine + nPatternLen * .nNoOfRept
                    If nLineNo <= nPatternEnd Then
                        If 0 < .nNoOfPitchs Then
                            nRept = (nLineNo - nPatternStart) \ .nNoOfPitchs
                            nAmari = (nLineNo - nPatternStart) Mod .nNoOfPitchs
                            nLine += nRept * nPatternLen
                            For nID = 0 To nAmari - 1
                                nLine += .nLineNoInterval(nID)
                            Next nID
                            CellLineNo2GlbLineNo = nLine + n1stLineNo
                        Else
                            CellLineNo2GlbLineNo = nLine + n1stLineNo
                        End If
                        bFind = True
                    Else
                        nPatternStart = nPatternEnd
                        nLine = nTotalLine
                    End If
                End With
                If bFind Then
                    Exit Function
                End If
            Next nIdx

            ' A line past every block gets the global number of the last line.
            Return nLine + n1stLineNo

ErrorHandler:
            MsgBox(Me.GetType().ToString & ".CellLineNo2GlbLineNo[" & Err.Number & "]" & Err.Description, , My.Application.Info.Title)
        End Function

        Function GlbLineNo2CellLineNo(ByVal nLineNo As Integer) As Integer
            ' Binary search of the cached global numbers, so it relies on them rising, as they do
            ' while every step is positive. A global number that is no line of this DB returns a
            ' negative value, the bitwise complement of its insertion point.
            Return Array.BinarySearch(nGlbLineNo, nLineNo)
        End Function

        Public Function GetNoOfPatterns() As Integer
            Dim nPatternEnd As Integer
            Dim nID As Integer

            GetNoOfPatterns = 0
            nPatternEnd = 0

            With Me
                For nID = 0 To .nNoOfPtnBlks - 1
                    With udtPtnBlk(nID)
                        nPatternEnd += .nNoOfPitchs * .nNoOfRept
                    End With
                Next nID
                GetNoOfPatterns = nPatternEnd + 1
            End With

        End Function

        ''' <summary>
        ''' Total distance: each block's pitch sum times its repeats, added over all blocks.
        ''' </summary>
        Public Function GetPatternLength() As Double
            Dim dPattern As Double

            dPattern = 0
            With Me
                Dim dPattern_r As Double
                Dim nPatternBlkIndex As Integer
                For nPatternBlkIndex = 0 To .nNoOfPtnBlks - 1
                    dPattern_r = 0.0

                    With .udtPtnBlk(nPatternBlkIndex)
                        Dim nPitch As Integer
                        For nPitch = 0 To .nNoOfPitchs - 1
                            dPattern_r += .dPitch(nPitch)
                        Next nPitch
                    End With
                    dPattern += dPattern_r * .udtPtnBlk(nPatternBlkIndex).nNoOfRept
                Next nPatternBlkIndex
            End With

            GetPatternLength = dPattern
        End Function

        ''' <summary>
        ''' Rebuilds dx into a newly allocated array with one GetPatternDist call per line. Each
        ''' call walks the blocks again, so the cost grows with lines times blocks. Every edit to
        ''' pitches, repeats or blocks must be followed by this call.
        ''' </summary>
        Friend Sub CalcXPos()
            On Error GoTo ErrorHandler

            Dim nID As Integer
            Dim nNoOfPatterns As Integer

            nNoOfPatterns = GetNoOfPatterns()

            ReDim dx(nNoOfPatterns - 1)
            For nID = 0 To UBound(dx)
                dx(nID) = GetPatternDist(nID)
            Next nID

            Exit Sub
ErrorHandler:
            MsgBox(Me.GetType().ToString & ".CalcXPos[" & Err.Number & "]" & Err.Description, , My.Application.Info.Title)
        End Sub

        ''' <summary>
        ''' Rebuilds nGlbLineNo the same way, with one CellLineNo2GlbLineNo call per line.
        ''' </summary>
        Public Sub CalcGlbLineNo()
            On Error GoTo ErrorHandler

            Dim nIdx As Integer
            Dim nNoOfPatterns As Integer

            nNoOfPatterns = GetNoOfPatterns()
            ReDim nGlbLineNo(nNoOfPatterns - 1)
            For nIdx = 0 To UBound(nGlbLineNo)
                nGlbLineNo(nIdx) = CellLineNo2GlbLineNo(nIdx)
            Next

            Exit Sub
ErrorHandler:
            MsgBox(Me.GetType().ToString & ".CalcGlbLineNo[" & Err.Number & "]" & Err.Description, , My.Application.Info.Title)
        End Sub

        ''' <summary>
        ''' Reads what WriteTo below writes: the block count; then, for each block, its repeats,
        ''' pitch count, pitch list and step list; and last the first line number. Field 0 of each
        ''' line is a label and is skipped. A read or parse error returns False after a message; on
        ''' success both caches are rebuilt.
        ''' </summary>
        Public Function ReadFrom(ByRef tfp As IO.StringReader, ByVal nVersion As Integer) As Boolean
            On Error GoTo ErrorHandler

            Dim strLineWork() As String
            Dim nLoopIdx1 As Integer
            Dim i As Integer

            strLineWork = Split(tfp.ReadLine(), ",")
            nNoOfPtnBlks = CShort(strLineWork(1))
            ' Replaces all blocks. nNoOfPtnBlks is set directly rather than through NoOfPtnBlks,
            ' so the tables are built once, at the end.
            ReDim udtPtnBlk(nNoOfPtnBlks - 1)
            For nLoopIdx1 = 0 To nNoOfPtnBlks - 1
                With udtPtnBlk(nLoopIdx1)
                    strLineWork = Split(tfp.ReadLine(), ",")
                    .nNoOfRept = CInt(strLineWork(1))
                    strLineWork = Split(tfp.ReadLine(), ",")
                    .nNoOfPitchs = CInt(strLineWork(1))
                    ' A pitch count of 0 gives empty arrays; the two value lines are still read
                    ' but not used.
                    ReDim .dPitch(.nNoOfPitchs - 1)
                    ReDim .nLineNoInterval(.nNoOfPitchs - 1)
                    strLineWork = Split(tfp.ReadLine(), ",")
                    For i = 0 To .nNoOfPitchs - 1
                        .dPitch(i) = CDbl(strLineWork(i + 1))
                    Next i
                    strLineWork = Split(tfp.ReadLine(), ",")
                    For i = 0 To .nNoOfPitchs - 1
                        .nLineNoInterval(i) = CInt(strLineWork(i + 1))
                    Next i
                End With
            Next nLoopIdx1

            strLineWork = Split(tfp.ReadLine(), ",")
            n1stLineNo = CInt(strLineWork(1))

            CalcXPos()
            CalcGlbLineNo()
            Return True

ErrorHandler:
            ReadFrom = False
            MsgBox(Me.GetType().ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description, , My.Application.Info.Title)
        End Function

        ''' <summary>
        ''' Writes the blocks in the order ReadFrom expects, one labelled line per value or list.
        ''' </summary>
        Public Function WriteTo(ByRef sw As IO.StreamWriter) As Boolean
            On Error GoTo ErrorHandler

            Dim sb As New System.Text.StringBuilder()
            Dim nLoopIdx1 As Integer
            Dim i As Integer

            sw.WriteLine("NoOfPtnBlk,{0}", nNoOfPtnBlks)
            For nLoopIdx1 = 0 To nNoOfPtnBlks - 1
                With udtPtnBlk(nLoopIdx1)
                    sw.WriteLine("Rept,{0}", .nNoOfRept)
                    sw.WriteLine("NoOfPitchs,{0}", .nNoOfPitchs)
                    sb.Clear()
                    sb.Append("Pitchs,")
                    For i = 0 To .nNoOfPitchs - 1
                        ' Pitches are written with the current culture and read back with
                        ' CDbl. clsRecipe's file functions set the invariant culture for both,
                        ' whose decimal separator is not the comma used as the field separator.
                        sb.Append(.dPitch(i))
                        sb.Append(",")
                    Next i
                    ' Drops the trailing comma. With no pitches it drops the label's comma
                    ' instead, leaving a bare label, which ReadFrom accepts because it then reads
                    ' no fields.
                    sb.Remove(sb.Length - 1, 1)
                    sw.WriteLine(sb.ToString())
                    sb.Clear()
                    sb.Append("Intvls,")
                    For i = 0 To .nNoOfPitchs - 1
                        sb.Append(.nLineNoInterval(i))
                        sb.Append(",")
                    Next i
                    sb.Remove(sb.Length - 1, 1)
                    sw.WriteLine(sb.ToString())
                End With
            Next nLoopIdx1

            sw.WriteLine("1stLine,{0}", n1stLineNo)
            Return True

ErrorHandler:
            WriteTo = False
            MsgBox(Me.GetType().ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, , My.Application.Info.Title)
        End Function

        ''' <summary>
        ''' Largest pitch over all blocks. The running maximum starts at 0, so a DB with no pitches,
        ''' or only negative ones, returns 0.
        ''' </summary>
        Public Function GetMaxPitch() As Double
            Dim dPitch As Double = 0
            Dim dMax As Double = 0.0
            For nIdx1 As Short = 0 To nNoOfPtnBlks - 1
                For nIdx2 As Short = 0 To udtPtnBlk(nIdx1).nNoOfPitchs - 1
                    If dMax < udtPtnBlk(nIdx1).dPitch(nIdx2) Then
                        dMax = udtPtnBlk(nIdx1).dPitch(nIdx2)
                    End If
                Next nIdx2
            Next nIdx1
            dPitch = dMax
            Return dPitch
        End Function

        Public Function GetMinPitch() As Double
            Dim dPitch As Double = 0
            ' The running minimum starts at 1000000.0, which is what a DB with no pitches returns.
            Dim dMin As Double = 1000000.0
            For nIdx1 As Short = 0 To nNoOfPtnBlks - 1
                For nIdx2 As Short = 0 To udtPtnBlk(nIdx1).nNoOfPitchs - 1
                    If udtPtnBlk(nIdx1).dPitch(nIdx2) < dMin Then
                        dMin = udtPtnBlk(nIdx1).dPitch(nIdx2)
                    End If
                Next nIdx2
            Next nIdx1
            dPitch = dMin
            Return dPitch
        End Function

        Public Function GetNearestLineNo(ByVal dDist As Double) As Integer
            On Error GoTo ErrorHandler

            Dim nGlbX As Integer

            GetNearestLineNo = 0

            If dx Is Nothing = True Then
                Exit Function
            End If

            If dDist <= 0 Then
                Return 0
            ElseIf dx(UBound(dx)) <= dDist Then
                Return UBound(dx)
            End If

            nGlbX = Array.BinarySearch(dx, dDist)
            If nGlbX < 0 Then
                nGlbX = Not nGlbX
                If (0 < nGlbX) AndAlso (nGlbX <= UBound(dx)) Then
                    If Math.Abs(dDist - dx(nGlbX - 1)) < Math.Abs(dDist - dx(nGlbX)) Then
                        nGlbX -= 1
                    End If
                End If
            End If
            Return nGlbX

ErrorHandler:
            MsgBox(Me.GetType().ToString & ".GetNearestLineNo[" & Err.Number & "]" & Err.Description, , My.Application.Info.Title)
        End Function

        ''' <summary>
        ''' True when no step in any block exceeds 1; the first larger step ends the search with
        ''' False. A DB with no blocks or pitches returns True.
        ''' </summary>
        Public Function IsOneKindOfLine() As Boolean
            On Error GoTo ErrorHandler

            Dim idxPtnBlk As Int16
            Dim idxPitch As Int16

            IsOneKindOfLine = True

            For idxPtnBlk = 0 To nNoOfPtnBlks - 1
                With udtPtnBlk(idxPtnBlk)
                    For idxPitch = 0 To .nNoOfPitchs - 1
                        If 1 < .nLineNoInterval(idxPitch) Then
                            IsOneKindOfLine = False
                            Exit For
                        End If
                    Next idxPitch
                End With
                If IsOneKindOfLine = False Then
                    Exit Function
                End If
            Next idxPtnBlk

            Exit Function
ErrorHandler:
            MsgBox(Me.GetType().ToString & ".IsOneKindOfLine[" & Err.Number & "]" & Err.Description, , My.Application.Info.Title)
        End Function

        ' Clone
        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
            Return Clone()
        End Function

        ''' <summary>
        ''' MemberwiseClone shares every array with the original, so each one is copied.
        ''' udtPtnBlk.Clone copies the structures but not the arrays inside them, hence the
        ''' per-block copies of dPitch and nLineNoInterval, where a block has them (a block
        ''' added by growing NoOfPtnBlks has none).
        ''' </summary>
        Public Function Clone() As clsPatternInfoDB
            ' Shallow copy
            Dim cloneObj As clsPatternInfoDB = DirectCast(Me.MemberwiseClone(), clsPatternInfoDB)

            If Not udtPtnBlk Is Nothing Then
                cloneObj.udtPtnBlk = DirectCast(udtPtnBlk.Clone(), typPatternBlk())
                For i As Integer = 0 To UBound(udtPtnBlk)
                    If Not udtPtnBlk(i).dPitch Is Nothing Then cloneObj.udtPtnBlk(i).dPitch = DirectCast(udtPtnBlk(i).dPitch.Clone(), Double())
                    If Not udtPtnBlk(i).nLineNoInterval Is Nothing Then cloneObj.udtPtnBlk(i).nLineNoInterval = DirectCast(udtPtnBlk(i).nLineNoInterval.Clone(), Integer())
                Next
            End If

            ' Copying the caches keeps a caller's writes into one DB's LinePos array from showing
            ' in the other.
            If Not dx Is Nothing Then
                cloneObj.dx = DirectCast(dx.Clone(), Double())
            End If

            If Not nGlbLineNo Is Nothing Then
                cloneObj.nGlbLineNo = DirectCast(nGlbLineNo.Clone(), Integer())
            End If

            Return cloneObj
        End Function

    End Class

    ''' <summary>
    ''' One cell on the glass: its rectangle, its row and column in the grid, and its display name.
    ''' </summary>
    Private Structure typCellPos
        Dim rect As Rectangle
        Dim nRowIdx As Short
        Dim nColIdx As Short
        Dim strName As String
    End Structure

    Public Delegate Sub OnNoOfLinesChangedEventHandler()

    Public Enum enuKindOfLine
        DataLine
    End Enum

    ''' <summary>
    ''' Used by NGPos2GlassPos. The x members place a line table along X and the y members along Y;
    ''' the plus members measure from the far end of the table.
    ''' </summary>
    Public Enum enu1stLineDir
        plusx
        minusx
        plusy
        minusy
    End Enum

    ''' <summary>
    ''' Glass-level map: grid size, glass size, and the per-cell array, whose length follows
    ''' NoOfCells whenever NoOfCells is set to a positive value.
    ''' </summary>
    Private Structure typMapInfo
        Dim nRows As Short
        Dim nColmns As Short
        Dim GlassSize As Size
        Dim CellMap() As typCellPos

        ''' <summary>
        ''' Resets only the grid size; GlassSize and CellMap keep their values.
        ''' </summary>
        Public Sub Initialize()
            nRows = 0
            nColmns = 0
        End Sub
    End Structure

    ''' <summary>
    ''' Raised after the outer setters that can change a line count: block count, repeats, pitch
    ''' count, and a channel's DB ID. Setters for pitch values, steps and the first line number do
    ''' not raise it, and neither do edits made through GetDBByIdx or GetDBByAD.
    ''' </summary>
    Public Event OnNoOfLinesChanged As OnNoOfLinesChangedEventHandler

    Private mnNoOfCells As Short
    Private menmKindOfLine As enuKindOfLine
    Private menmExaminingLineDir As enu1stLineDir
    Private menmCrossingLineDir As enu1stLineDir

    ''' <summary>
    ''' Pattern DBs kept sorted by ascending ID. AddPtnInfoDB and ReadFrom insert at the
    ''' binary-search position, and PtnInfoIdxByID depends on that order.
    ''' </summary>
    Private malPtnInfoDB As ArrayList
    Private mudtMapInfo As typMapInfo

    ''' <summary>
    ''' For each AD channel, the ID of the DB it uses, not the DB's list index. It is sized once in
    ''' New, and WriteTo writes it in rows of 64.
    ''' </summary>
    Private mnPtnInfoDBID() As Short

    ''' <summary>
    ''' ID of the DB whose lines are the crossing lines; MaxGlbLineNo leaves that DB out.
    ''' </summary>
    Private mnXLinePtnInfoDBID As Short

    Public Property NoOfCells() As Integer
        Get
            NoOfCells = 0
            If mbValid = False Then
                Exit Property
            End If
            NoOfCells = mnNoOfCells
        End Get
        Set(ByVal Value As Integer)
            If mbValid = False Then
                Exit Property
            End If

            With Me
                Dim i As Integer
                Dim nOldVar As Integer = .mnNoOfCells
                .mnNoOfCells = CShort(Value)
                ' Growing keeps existing cells and names each new one with its 1-based number in
                ' three digits; growing from 2 to 4 names cells 2 and 3 "003" and "004". Shrinking
                ' cuts CellMap. A value of 0 or less changes the count but leaves CellMap as it
                ' was.
                If Value > 0 Then
                    ReDim Preserve .mudtMapInfo.CellMap(Value - 1)
                    For i = nOldVar To UBound(.mudtMapInfo.CellMap)
                        .mudtMapInfo.CellMap(i).strName = String.Format("{0:000}", i + 1)
                    Next
                End If
            End With

            mbModified = True
        End Set
    End Property

    Public Property KindOfLine() As enuKindOfLine
        Get
            ' While mbValid is False this returns DataLine, the value OnNew assigns. The two
            ' direction getters below fall back the same way to their OnNew defaults.
            KindOfLine = enuKindOfLine.DataLine

            If mbValid = False Then
                Exit Property
            End If

            KindOfLine = menmKindOfLine
        End Get
        Set(ByVal Value As enuKindOfLine)
            If mbValid = False Then
                Exit Property
            End If
            menmKindOfLine = Value
            mbModified = True
        End Set
    End Property

    Public Property ExaminingLineDir() As enu1stLineDir
        Get
            ExaminingLineDir = enu1stLineDir.minusx

            If mbValid = False Then
                Exit Property
            End If

            ExaminingLineDir = menmExaminingLineDir
        End Get
        Set(ByVal Value As enu1stLineDir)
            If mbValid = False Then
                Exit Property
            End If
            menmExaminingLineDir = Value
            mbModified = True
        End Set
    End Property

    Public Property CrossingLineDir() As enu1stLineDir
        Get
            CrossingLineDir = enu1stLineDir.minusy

            If mbValid = False Then
                Exit Property
            End If

            CrossingLineDir = menmCrossingLineDir
        End Get
        Set(ByVal Value As enu1stLineDir)
            If mbValid = False Then
                Exit Property
            End If
            menmCrossingLineDir = Value
            mbModified = True
        End Set
    End Property

    Public ReadOnly Property NoOfPtnInfoDBs() As Integer
        Get
            NoOfPtnInfoDBs = 0

            If mbValid = False Then
                Exit Property
            End If

            NoOfPtnInfoDBs = malPtnInfoDB.Count
        End Get
    End Property

    ''' <summary>
    ''' Creates a DB whose ID is one above the last ID, which is the largest because the list is
    ''' sorted, or 0 for an empty list. It returns that ID, not a list index. Example: IDs 0, 1 and
    ''' 4 give 5. It neither sets mbModified nor raises OnNoOfLinesChanged.
    ''' </summary>
    Public Function AddPtnInfoDB() As Integer
        With Me
            Dim nID As Integer

            If 0 < .malPtnInfoDB.Count Then
                nID = CType(.malPtnInfoDB.Item(.malPtnInfoDB.Count - 1), clsPatternInfoDB).ID + 1
            Else
                nID = 0
            End If
            ' The new DB has no blocks yet, so it has one line, at 0.0, until its blocks are
            ' set.
            Dim clsPtnInfo As New clsPatternInfoDB(nID)
            Dim nPtnInfoDBIdx As Integer
            nPtnInfoDBIdx = .malPtnInfoDB.BinarySearch(clsPtnInfo)
            If nPtnInfoDBIdx < 0 Then
                nPtnInfoDBIdx = Not nPtnInfoDBIdx
            End If
            .malPtnInfoDB.Insert(nPtnInfoDBIdx, clsPtnInfo)
            AddPtnInfoDB = nID
        End With
    End Function

    Public Function DelPtnInfoDB(ByVal nID As Integer) As Boolean
        With Me
            DelPtnInfoDB = False

            ' Refuses, returning False, while any AD channel or the crossing lines use the ID. It
            ' also returns False when no DB has the ID.
            For i As Integer = 0 To UBound(mnPtnInfoDBID)
                If nID = mnPtnInfoDBID(i) Then
                    Exit Function
                End If
            Next

            If nID = mnXLinePtnInfoDBID Then
                Exit Function
            End If

            Dim nPtnInfoDBIdx As Integer
            nPtnInfoDBIdx = .PtnInfoIdxByID(nID)
            If 0 <= nPtnInfoDBIdx Then
                .malPtnInfoDB.RemoveAt(nPtnInfoDBIdx)
                DelPtnInfoDB = True
            End If
        End With
    End Function

    Public Sub ClearPtnInfoDB()
        ' Empties only the list; the channel table and crossing ID keep the old IDs. MakeNewRecipe
        ' calls it before adding new DBs and then reassigns every channel and the crossing ID.
        malPtnInfoDB.Clear()
    End Sub

    ''' <summary>
    ''' Default property of the work. Here and in the properties below, nIdx is a position in the
    ''' sorted list, not a DB ID. Out-of-range reads give 0, and writes to such a position are
    ''' ignored.
    ''' </summary>
    Default Public Property NoOfPatternBlocks(ByVal nIdx As Integer) As Short
        Get
            With Me
                NoOfPatternBlocks = 0
                If mbValid = False Then
                    Exit Property
                End If
                If 0 <= nIdx AndAlso .malPtnInfoDB.Count > nIdx Then
                    NoOfPatternBlocks = CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).NoOfPtnBlks
                Else
                    NoOfPatternBlocks = 0
                End If
            End With
        End Get
        Set(ByVal Value As Short)
            If mbValid = False Then
                Exit Property
            End If
            With Me
                If 0 <= nIdx Then
                    If .malPtnInfoDB.Count > nIdx Then
                        CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).NoOfPtnBlks = Value
                        mbModified = True
                        ' Raised because the new block count can change the DB's line count.
                        RaiseEvent OnNoOfLinesChanged()
                    End If
                End If
            End With
        End Set
    End Property

    Public Property FirstLineNo(ByVal nIdx As Integer) As Integer
        Get
            With Me
                FirstLineNo = 0
                If mbValid = False Then
                    Exit Property
                End If
                If 0 <= nIdx AndAlso .malPtnInfoDB.Count > nIdx Then
                    FirstLineNo = CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).FirstLineNo
                Else
                    FirstLineNo = 0
                End If
            End With
        End Get
        Set(ByVal Value As Integer)
            If mbValid = False Then
                Exit Property
            End If
            With Me
                If 0 <= nIdx Then
                    If .malPtnInfoDB.Count > nIdx Then
                        CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).FirstLineNo = Value
                        ' Changes only global numbers, so no event is raised.
                        mbModified = True
                    End If
                End If
            End With
        End Set
    End Property

    Public Property NoOfRept(ByVal nIdx As Integer, ByVal nBlk As Integer) As Integer
        Get
            With Me
                NoOfRept = 0
                If mbValid = False Then
                    Exit Property
                End If
                If 0 <= nIdx AndAlso .malPtnInfoDB.Count > nIdx Then
                    NoOfRept = CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).NoOfRept(nBlk)
                Else
                    NoOfRept = 0
                End If
            End With
        End Get
        Set(ByVal Value As Integer)
            If mbValid = False Then
                Exit Property
            End If
            With Me
                If 0 <= nIdx Then
                    If .malPtnInfoDB.Count > nIdx Then
                        ' An out-of-range nBlk is handled inside the DB, which ignores the write,
                        ' yet mbModified is still set and the event still fires.
                        CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).NoOfRept(nBlk) = Value
                        mbModified = True
                        RaiseEvent OnNoOfLinesChanged()
                    End If
                End If
            End With
        End Set
    End Property

    Public Property NoOfPitches(ByVal nIdx As Integer, ByVal nBlk As Integer) As Short
        Get
            With Me
                NoOfPitches = 0
                If mbValid = False Then
                    Exit Property
                End If
                If 0 <= nIdx AndAlso .malPtnInfoDB.Count > nIdx Then
                    ' The DB stores an Integer; CShort narrows it here.
                    NoOfPitches = CShort(CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).NoOfPitchs(nBlk))
                Else
                    NoOfPitches = 0
                End If
            End With
        End Get
        Set(ByVal Value As Short)
            If mbValid = False Then
                Exit Property
            End If
            With Me
                If 0 <= nIdx Then
                    If .malPtnInfoDB.Count > nIdx Then
                        CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).NoOfPitchs(nBlk) = Value
                        mbModified = True
                        RaiseEvent OnNoOfLinesChanged()
                    End If
                End If
            End With
        End Set
    End Property

    Public Property PtnPitch(ByVal nIdx As Integer, ByVal nBlk As Integer, ByVal nPitchIdx As Integer) As Double
        Get
            With Me
                PtnPitch = 0.0
                If mbValid = False Then
                    Exit Property
                End If
                If 0 <= nIdx AndAlso .malPtnInfoDB.Count > nIdx Then
                    PtnPitch = CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).PtnPitch(nBlk, nPitchIdx)
                Else
                    PtnPitch = 0.0
                End If
            End With
        End Get
        Set(ByVal Value As Double)
            If mbValid = False Then
                Exit Property
            End If
            With Me
                If 0 <= nIdx Then
                    If .malPtnInfoDB.Count > nIdx Then
                        CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).PtnPitch(nBlk, nPitchIdx) = Value
                        ' Moves lines without changing their count, so no event is raised.
                        mbModified = True
                    End If
                End If
            End With
        End Set
    End Property

    Public Property PtnItvl(ByVal nIdx As Integer, ByVal nBlk As Integer, ByVal nItvlIdx As Integer) As Integer
        Get
            With Me
                PtnItvl = 0
                If mbValid = False Then
                    Exit Property
                End If
                If 0 <= nIdx AndAlso .malPtnInfoDB.Count > nIdx Then
                    ' A bad nIdx reads 0 here, but a bad nBlk or nItvlIdx reads 1 from the DB.
                    PtnItvl = CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).PtnItvl(nBlk, nItvlIdx)
                Else
                    PtnItvl = 0
                End If
            End With
        End Get
        Set(ByVal Value As Integer)
            If mbValid = False Then
                Exit Property
            End If
            With Me
                If 0 <= nIdx Then
                    If .malPtnInfoDB.Count > nIdx Then
                        CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).PtnItvl(nBlk, nItvlIdx) = Value
                        mbModified = True
                    End If
                End If
            End With
        End Set
    End Property

    Public ReadOnly Property LinePos(ByVal nIdx As Integer) As Double()
        Get
            With Me
                LinePos = Nothing
                If mbValid = False Then
                    Exit Property
                End If
                If 0 <= nIdx AndAlso .malPtnInfoDB.Count > nIdx Then
                    ' The DB's live dx array, or Nothing for an invalid state or index.
                    LinePos = CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).LinePos
                Else
                    LinePos = Nothing
                End If
            End With
        End Get
    End Property

    Public ReadOnly Property LinePosByAD(ByVal nADNo As Integer) As Double()
        Get
            With Me
                LinePosByAD = Nothing
                If mbValid = False Then
                    Exit Property
                End If
                Dim nIdx As Integer
                ' PtnInfoIdxByADCh gives index 0 for a channel outside the table, so such a
                ' channel gets the first DB's positions. A channel whose ID has no DB gets -1, and
                ' so Nothing here.
                nIdx = .PtnInfoIdxByADCh(nADNo)
                If 0 <= nIdx AndAlso .malPtnInfoDB.Count > nIdx Then
                    LinePosByAD = CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).LinePos
                Else
                    LinePosByAD = Nothing
                End If
            End With
        End Get
    End Property

    Public ReadOnly Property GlbLineNo(ByVal nIdx As Integer) As Integer()
        Get
            With Me
                GlbLineNo = Nothing
                If mbValid = False Then
                    Exit Property
                End If
                If 0 <= nIdx AndAlso .malPtnInfoDB.Count > nIdx Then
                    GlbLineNo = CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).GlbLineNo
                Else
                    GlbLineNo = Nothing
                End If
            End With
        End Get
    End Property

    Public ReadOnly Property GlbLineNoByAD(ByVal nADNo As Integer) As Integer()
        Get
            With Me
                GlbLineNoByAD = Nothing
                If mbValid = False Then
                    Exit Property
                End If
                Dim nIdx As Integer
                ' Same channel lookup as LinePosByAD, returning the live global-number array.
                nIdx = .PtnInfoIdxByADCh(nADNo)
                If 0 <= nIdx AndAlso .malPtnInfoDB.Count > nIdx Then
                    GlbLineNoByAD = CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).GlbLineNo
                Else
                    GlbLineNoByAD = Nothing
                End If
            End With
        End Get
    End Property

    Public ReadOnly Property GlbLineNo(ByVal nIdx As Integer, ByVal nLineNo As Integer) As Integer
        Get
            With Me
                GlbLineNo = 0
                If mbValid = False Then
                    Exit Property
                End If
                If 0 <= nIdx AndAlso .malPtnInfoDB.Count > nIdx Then
                    GlbLineNo = CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).GlbLineNo(nLineNo)
                Else
                    GlbLineNo = 0
                End If
            End With
        End Get
    End Property

    Public ReadOnly Property GlbLineNo2CellLineNoByAD(ByVal nADNo As Integer, ByVal nLineNo As Integer) As Integer
        Get
            Try
                GlbLineNo2CellLineNoByAD = 0
                With Me
                    If mbValid = False Then
                        Exit Property
                    End If
                    Dim nIdx As Integer = PtnInfoIdxByADCh(nADNo)
                    ' Returns the cell line index or, for a global number the channel's DB does
                    ' not have, the negative complement from the binary search. A failed lookup,
                    ' such as a channel ID with no DB, is caught and reported, and the result is
                    ' 0.
                    GlbLineNo2CellLineNoByAD = CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).GlbLineNo2CellLineNo(nLineNo)
                End With

            Catch ex As Exception
                clsUtility.MyMsgBox(LogPathAtNew, String.Format("{0}.GlbLineNo2CellLineNoByCell. Message is {1}, Source is {2}.", Me.GetType().ToString(), ex.Message, ex.Source), "Error", MsgBoxStyle.OkOnly)
            End Try

        End Get
    End Property

    Public ReadOnly Property CellLineNo2GlbLineNoByAD(ByVal nADNo As Integer, ByVal nLineNo As Integer) As Integer
        Get
            With Me
                CellLineNo2GlbLineNoByAD = 0
                If mbValid = False Then
                    Exit Property
                End If
                Dim nIdx As Integer = PtnInfoIdxByADCh(nADNo)

                ' Reads the cached table rather than walking the blocks; a line outside it gives
                ' 0. When the channel's ID has no DB, Item(-1) throws to the caller.
                CellLineNo2GlbLineNoByAD = CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).GlbLineNo(nLineNo)
            End With
        End Get
    End Property

    Public ReadOnly Property CellLineNo2GlbLineNoByIdx(ByVal nIdx As Integer, ByVal nLineNo As Integer) As Integer
        Get
            With Me
                CellLineNo2GlbLineNoByIdx = 0
                If mbValid = False Then
                    Exit Property
                End If
                If 0 <= nIdx AndAlso .malPtnInfoDB.Count > nIdx Then
                    CellLineNo2GlbLineNoByIdx = CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).GlbLineNo(nLineNo)
                Else
                    CellLineNo2GlbLineNoByIdx = 0
                End If
            End With
        End Get
    End Property

    Public ReadOnly Property MaxGlbLineNo() As Integer
        Get
            MaxGlbLineNo = 0

            If mbValid = False Then
                Exit Property
            End If

            Dim clsPtnInfo As clsPatternInfoDB
            ' Largest final global number over the DBs other than the crossing-line DB. It is 0
            ' when there are no other DBs or while mbValid is False.
            For Each clsPtnInfo In Me.malPtnInfoDB
                If clsPtnInfo.ID <> mnXLinePtnInfoDBID Then
                    With clsPtnInfo
                        If MaxGlbLineNo < .MaxGlbLineNo Then
                            MaxGlbLineNo = .MaxGlbLineNo
                        End If
                    End With
                End If
            Next
        End Get
    End Property

    Public ReadOnly Property MaxPitch(ByVal nIdx As Integer) As Double
        Get
            MaxPitch = 0
            With Me
                If mbValid = False Then
                    Exit Property
                End If
                If 0 <= nIdx AndAlso .malPtnInfoDB.Count > nIdx Then
                    MaxPitch = CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).GetMaxPitch()
                Else
                    MaxPitch = 0
                End If
            End With
        End Get
    End Property

    Public ReadOnly Property MinPitch(ByVal nIdx As Integer) As Double
        Get
            MinPitch = 0
            With Me
                If mbValid = False Then
                    Exit Property
                End If
                If 0 <= nIdx AndAlso .malPtnInfoDB.Count > nIdx Then
                    ' Passes on the DB's minimum, which is 1000000.0 when the DB has no pitches.
                    MinPitch = CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).GetMinPitch()
                Else
                    MinPitch = 0
                End If
            End With
        End Get
    End Property

    Public ReadOnly Property PtnInfoIDByIdx(ByVal nIdx As Integer) As Integer
        Get
            With Me
                ' Gives -1 for an index outside the list. Unlike most properties here, it does not
                ' check mbValid.
                If 0 <= nIdx AndAlso .malPtnInfoDB.Count > nIdx Then
                    PtnInfoIDByIdx = CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).ID
                Else
                    PtnInfoIDByIdx = -1
                End If
            End With
        End Get
    End Property

    Public ReadOnly Property InspLenByAD(ByVal nADNo As Integer) As Double
        Get
            With Me
                ' No index check: a channel whose ID has no DB makes Item(-1) throw. CrosLen and
                ' NoOfCrosLines below behave the same for the crossing ID.
                Dim nIdx As Integer = PtnInfoIdxByADCh(nADNo)
                InspLenByAD = CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).InspLen
            End With
        End Get
    End Property

    Public ReadOnly Property CrosLen() As Double
        Get
            With Me
                Dim nIdx As Integer = PtnInfoIdxOfXLine
                CrosLen = CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).InspLen
            End With
        End Get
    End Property

    Public ReadOnly Property NoOfCrosLines() As Integer
        Get
            Dim nIdx As Integer = PtnInfoIdxOfXLine
            NoOfCrosLines = CType(malPtnInfoDB.Item(nIdx), clsPatternInfoDB).NoOfLines
        End Get
    End Property

    Public ReadOnly Property PtnInfoIdxByID(ByVal nID As Integer) As Integer
        Get
            With Me
                Dim nIdx As Integer
                Dim nDBIdx As Integer
                nIdx = -1

                ' Binary search with a throwaway DB that holds only the ID; constructing it also
                ' builds that DB's one-line tables. Returns the list index, or -1 when no DB has
                ' the ID.
                nDBIdx = .malPtnInfoDB.BinarySearch(New clsPatternInfoDB(nID))
                If 0 <= nDBIdx Then
                    nIdx = nDBIdx
                Else
                    nIdx = -1
                End If
                PtnInfoIdxByID = nIdx
            End With
        End Get
    End Property

    Public ReadOnly Property PtnInfoIdxByADCh(ByVal nADNo As Integer) As Integer
        Get
            With Me
                ' Maps an AD channel to a list index through its DB ID. An invalid state or a
                ' channel outside the table gives 0, the first DB, while a valid channel whose ID
                ' is absent gives -1.
                PtnInfoIdxByADCh = 0
                If mbValid = False Then
                    Exit Property
                End If
                If 0 <= nADNo AndAlso mnPtnInfoDBID.Length > nADNo Then
                    PtnInfoIdxByADCh = PtnInfoIdxByID(mnPtnInfoDBID(nADNo))
                Else
                    PtnInfoIdxByADCh = 0
                End If
            End With
        End Get
    End Property

    Public ReadOnly Property PtnInfoIdxOfXLine() As Integer
        Get
            PtnInfoIdxOfXLine = PtnInfoIdxByID(mnXLinePtnInfoDBID)
        End Get
    End Property

    Public Property GlassSize() As Size
        Get
            With Me
                ' Nothing here is the default Size, 0 by 0.
                GlassSize = Nothing

                If mbValid = False Then
                    Exit Property
                End If

                GlassSize = .mudtMapInfo.GlassSize
            End With
        End Get
        Set(ByVal Value As Size)
            With Me
                If mbValid = False Then
                    Exit Property
                End If

                .mudtMapInfo.GlassSize = Value
                mbModified = True
            End With
        End Set
    End Property

    Public Property GlassRows() As Short
        Get
            With Me
                GlassRows = 0

                If mbValid = False Then
                    Exit Property
                End If

                GlassRows = .mudtMapInfo.nRows
            End With
        End Get
        Set(ByVal Value As Short)
            With Me
                If mbValid = False Then
                    Exit Property
                End If

                .mudtMapInfo.nRows = Value
                mbModified = True
            End With
        End Set
    End Property

    Public Property GlassColmns() As Short
        Get
            With Me
                GlassColmns = 0

                If mbValid = False Then
                    Exit Property
                End If

                GlassColmns = .mudtMapInfo.nColmns
            End With
        End Get
        Set(ByVal Value As Short)
            With Me
                If mbValid = False Then
                    Exit Property
                End If

                .mudtMapInfo.nColmns = Value
                mbModified = True
            End With
        End Set
    End Property

    Public Property CellRect(ByVal nCellNo As Integer) As Rectangle
        Get
            With Me
                ' Nothing gives an empty Rectangle at 0,0, so NGPos2GlassPos then places points
                ' relative to the glass origin.
                CellRect = Nothing
                If mbValid = False Then
                    Exit Property
                End If
                If 0 <= nCellNo AndAlso .mudtMapInfo.CellMap.Length > nCellNo Then
                    CellRect = .mudtMapInfo.CellMap(nCellNo).rect
                Else
                    CellRect = Nothing
                End If
            End With
        End Get
        Set(ByVal Value As Rectangle)
            If mbValid = False Then
                Exit Property
            End If
            With Me
                If 0 <= nCellNo Then
                    If .mudtMapInfo.CellMap.Length > nCellNo Then
                        .mudtMapInfo.CellMap(nCellNo).rect = Value
                        mbModified = True
                    End If
                End If
            End With
        End Set
    End Property

    Public Property CellRowIdx(ByVal nCellNo As Integer) As Short
        Get
            With Me
                CellRowIdx = 0
                If mbValid = False Then
                    Exit Property
                End If
                If 0 <= nCellNo AndAlso .mudtMapInfo.CellMap.Length > nCellNo Then
                    CellRowIdx = .mudtMapInfo.CellMap(nCellNo).nRowIdx
                Else
                    CellRowIdx = 0
                End If
            End With
        End Get
        Set(ByVal Value As Short)
            If mbValid = False Then
                Exit Property
            End If
            With Me
                If 0 <= nCellNo Then
                    If .mudtMapInfo.CellMap.Length > nCellNo Then
                        .mudtMapInfo.CellMap(nCellNo).nRowIdx = Value
                        mbModified = True
                    End If
                End If
            End With
        End Set
    End Property

    Public Property CellColIdx(ByVal nCellNo As Integer) As Short
        Get
            With Me
                CellColIdx = 0
                If mbValid = False Then
                    Exit Property
                End If
                If 0 <= nCellNo AndAlso .mudtMapInfo.CellMap.Length > nCellNo Then
                    CellColIdx = .mudtMapInfo.CellMap(nCellNo).nColIdx
                Else
                    CellColIdx = 0
                End If
            End With
        End Get
        Set(ByVal Value As Short)
            If mbValid = False Then
                Exit Property
            End If
            With Me
                If 0 <= nCellNo Then
                    If .mudtMapInfo.CellMap.Length > nCellNo Then
                        .mudtMapInfo.CellMap(nCellNo).nColIdx = Value
                        mbModified = True
                    End If
                End If
            End With
        End Set
    End Property

    Public Property PtnInfoDBIDOfADCh(ByVal nADNo As Integer) As Integer
        Get
            With Me
                PtnInfoDBIDOfADCh = 0
                If mbValid = False Then
                    Exit Property
                End If
                If 0 <= nADNo AndAlso mnPtnInfoDBID.Length > nADNo Then
                    PtnInfoDBIDOfADCh = mnPtnInfoDBID(nADNo)
                Else
                    PtnInfoDBIDOfADCh = 0
                End If
            End With
        End Get
        Set(ByVal Value As Integer)
            If mbValid = False Then
                Exit Property
            End If
            With Me
                If 0 <= nADNo Then
                    If .mnPtnInfoDBID.Length > nADNo Then
                        ' Stores the ID as Short. The ID is not checked against the list. The
                        ' event is raised because the channel may now use a DB with a different
                        ' line count.
                        .mnPtnInfoDBID(nADNo) = CShort(Value)
                        mbModified = True
                        RaiseEvent OnNoOfLinesChanged()
                    End If
                End If
            End With
        End Set
    End Property

    Public Property PtnInfoDBIDOfXLine() As Integer
        Get
            With Me
                PtnInfoDBIDOfXLine = 0

                If mbValid = False Then
                    Exit Property
                End If

                PtnInfoDBIDOfXLine = mnXLinePtnInfoDBID
            End With
        End Get
        Set(ByVal Value As Integer)
            With Me
                If mbValid = False Then
                    Exit Property
                End If

                ' No event is raised when the crossing DB changes.
                .mnXLinePtnInfoDBID = CShort(Value)
                mbModified = True
            End With
        End Set
    End Property

    Public Property CellName(ByVal nCellNo As Integer) As String
        Get
            With Me
                CellName = ""

                If mbValid = False Then
                    Exit Property
                End If

                If 0 <= nCellNo AndAlso .mudtMapInfo.CellMap.Length > nCellNo Then
                    CellName = .mudtMapInfo.CellMap(nCellNo).strName
                Else
                    CellName = ""
                End If

            End With
        End Get
        Set(ByVal Value As String)
            If mbValid = False Then
                Exit Property
            End If
            With Me
                If 0 <= nCellNo Then
                    If .mudtMapInfo.CellMap.Length > nCellNo Then
                        .mudtMapInfo.CellMap(nCellNo).strName = Value
                        mbModified = True
                    End If
                End If
            End With
        End Set
    End Property

    Public ReadOnly Property CellNames() As List(Of String)
        Get
            ' Names in cell order; the list is empty while mbValid is False.
            CellNames = New List(Of String)

            With Me
                If mbValid = False Then
                    Exit Property
                End If

                For i As Integer = 0 To UBound(.mudtMapInfo.CellMap)
                    CellNames.Add(.mudtMapInfo.CellMap(i).strName)
                Next
            End With
        End Get
    End Property

    Public ReadOnly Property CellNameWithNo(ByVal nMen As Short) As String
        Get
            With Me
                CellNameWithNo = ""

                If mbValid = False Then
                    Exit Property
                End If
                ' A 1-based three-digit number, then the name; cell 4 named "A" gives "005 : A".
                ' nMen is not range checked.
                CellNameWithNo = String.Format("{0:000} : {1}", nMen + 1, .mudtMapInfo.CellMap(nMen).strName)
            End With
        End Get
    End Property

    Public ReadOnly Property NoOfLines(ByVal nIdx As Integer) As Integer
        Get
            With Me
                NoOfLines = 0
                If mbValid = False Then
                    Exit Property
                End If
                ' Computed from the blocks by GetNoOfPatterns rather than read from the cache;
                ' nIdx is not range checked.
                NoOfLines = CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB).GetNoOfPatterns
            End With
        End Get
    End Property

    Public ReadOnly Property NoOfLinesByID(ByVal nID As Integer) As Integer
        Get
            Dim nIdx As Integer
            nIdx = PtnInfoIdxByID(nID)
            If 0 <= nIdx Then
                NoOfLinesByID = NoOfLines(nIdx)
            Else
                ' An unknown ID falls back to the first DB's line count.
                NoOfLinesByID = NoOfLines(0)
            End If
        End Get
    End Property

    Public ReadOnly Property NoOfLinesByAD(ByVal nADNo As Short) As Integer
        Get
            ' Chains channel to ID to index. A channel outside the table reads ID 0 from
            ' PtnInfoDBIDOfADCh.
            NoOfLinesByAD = NoOfLinesByID(PtnInfoDBIDOfADCh(nADNo))
        End Get
    End Property

    Public ReadOnly Property FirstLinePitch(ByVal nIdx As Integer) As Double
        Get
            With Me
                With CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB)
                    FirstLinePitch = .dX_(1) - .dX_(0)
                End With
            End With
        End Get
    End Property

    Public ReadOnly Property LastLinePitch(ByVal nIdx As Integer) As Double
        Get
            With Me
                With CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB)
                    Dim nno As Integer
                    nno = .GetNoOfPatterns()
                    ' Distance between the last two lines, indexed by the line count from
                    ' GetNoOfPatterns.
                    LastLinePitch = .dX_(nno - 1) - .dX_(nno - 2)
                End With
            End With
        End Get
    End Property

    Public ReadOnly Property LineOffset(ByVal nIdx As Integer, ByVal nLineNo As Integer) As Double
        Get
            With Me
                With CType(.malPtnInfoDB.Item(nIdx), clsPatternInfoDB)
                    LineOffset = .dX_(nLineNo)
                End With
            End With
        End Get
    End Property

    ''' <summary>
    ''' The channel table is sized here: WriteTo and ReadFrom walk all 384 channels, also for a
    ''' work that never ran MakeNewRecipe.
    ''' </summary>
    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        ReDim mnPtnInfoDBID(Environment.clsEnvVars.cnADChsMax - 1)
        OnNew()
    End Sub

    ''' <summary>
    ''' Resets the cell count, the line kind and both directions, and gives the work a new, empty DB
    ''' list. The channel table and crossing ID are left as they are.
    ''' </summary>
    Protected Overrides Sub OnNew()
        On Error GoTo ErrorHandler

        Me.mnNoOfCells = 0
        Me.menmKindOfLine = enuKindOfLine.DataLine
        Me.menmExaminingLineDir = enu1stLineDir.minusx
        Me.menmCrossingLineDir = enu1stLineDir.minusy
        Me.malPtnInfoDB = New ArrayList
        ' Only the synchronized wrapper is kept, so the list is reached through it alone.
        Me.malPtnInfoDB = ArrayList.Synchronized(malPtnInfoDB)
        ' Resets only rows and columns; GlassSize and CellMap keep whatever they held.
        Me.mudtMapInfo.Initialize()

        Exit Sub
ErrorHandler:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>
    ''' Lays out a new work: nCells cells named "001" on, one examining pattern of nLines lines
    ''' at dPitch used by every AD channel, and one crossing pattern of nCrossLines lines at
    ''' dCrossPitch. Whatever an earlier recipe left in the cells and patterns is dropped.
    ''' </summary>
    Public Overrides Sub MakeNewRecipe(ByRef strWorkName As String, ByVal nCells As Short, ByVal nRows As Short, ByVal nSensors As Short, ByVal nLines As Integer, ByVal nCrossLines As Integer, ByVal dPitch As Double, ByVal dCrossPitch As Double)
        On Error GoTo ErrorHandler

        Dim nID As Integer
        Dim nXLineID As Integer
        Dim i As Integer

        ' Runs first: NoOfCells takes effect only while mbValid is True.
        MyBase.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)

        ClearPtnInfoDB()
        ' Zeroing the count and dropping CellMap before setting NoOfCells makes the setter build a
        ' fresh array and name every cell from "001". No rectangle or name from the old layout
        ' survives.
        mnNoOfCells = 0
        mudtMapInfo.CellMap = Nothing
        NoOfCells = nCells

        ' One block of one pitch: n lines are n - 1 steps.
        nID = AddPtnInfoDB()
        ' The list was just cleared, so this DB gets ID 0 at index 0, and the crossing DB below
        ' gets ID 1.
        With GetDBByIdx(PtnInfoIdxByID(nID))
            .AddPtnBlk()
            .PtnPitch(0, 0) = dPitch
            ' Example: nLines 5 gives 4 repeats, so lines at 0, p, 2p, 3p and 4p; nLines 1 gives 0
            ' repeats and a single line. Edits made through GetDBByIdx raise no event.
            .NoOfRept(0) = nLines - 1
        End With
        nXLineID = AddPtnInfoDB()
        With GetDBByIdx(PtnInfoIdxByID(nXLineID))
            .AddPtnBlk()
            .PtnPitch(0, 0) = dCrossPitch
            .NoOfRept(0) = nCrossLines - 1
        End With

        ' Every AD channel starts on the examining DB.
        For i = 0 To UBound(mnPtnInfoDBID)
            mnPtnInfoDBID(i) = CShort(nID)
        Next
        mnXLinePtnInfoDBID = CShort(nXLineID)

        Exit Sub
ErrorHandler:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".MakeNewRecipe[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>
    ''' Reads the section WriteTo writes, after the base class's part. The return value starts as
    ''' the base result. A failing DB read turns it False while reading goes on, whereas a parse
    ''' error jumps to the handler, which returns False after a message.
    ''' </summary>
    Friend Overrides Function ReadFrom(ByRef tfp As IO.StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo ErrorHandler

        Dim nLoopIdx1 As Integer
        Dim nLoopIdx2 As Integer
        Dim nNoOfPtnDBs As Integer
        Dim clsPtnInfo As clsPatternInfoDB
        Dim strLineWork() As String

        ReadFrom = MyBase.ReadFrom(tfp, nVersion)

        ' Old DBs are dropped; the channel table and crossing ID are overwritten near the end of
        ' the read.
        malPtnInfoDB.Clear()

        ' Skips the section header line.
        tfp.ReadLine()
        strLineWork = Split(tfp.ReadLine(), ",")
        ' Set through the property, so CellMap is resized and new cells get default names before
        ' the cell lines below overwrite them. The property acts only while mbValid is True.
        NoOfCells = CInt(strLineWork(1))
        strLineWork = Split(tfp.ReadLine(), ",")
        ' The enums are stored as their integer values.
        menmKindOfLine = CType(CInt(strLineWork(1)), enuKindOfLine)
        strLineWork = Split(tfp.ReadLine(), ",")
        menmExaminingLineDir = CType(CInt(strLineWork(1)), enu1stLineDir)
        strLineWork = Split(tfp.ReadLine(), ",")
        menmCrossingLineDir = CType(CInt(strLineWork(1)), enu1stLineDir)

        strLineWork = Split(tfp.ReadLine(), ",")
        nNoOfPtnDBs = CInt(strLineWork(1))

        For nLoopIdx1 = 0 To nNoOfPtnDBs - 1
            strLineWork = Split(tfp.ReadLine(), ",")

            clsPtnInfo = New clsPatternInfoDB(CInt(strLineWork(1)))
            Dim nPtnInfoDBIdx As Integer
            nPtnInfoDBIdx = malPtnInfoDB.BinarySearch(clsPtnInfo)
            If nPtnInfoDBIdx < 0 Then
                nPtnInfoDBIdx = Not nPtnInfoDBIdx
            End If
            ' Inserting at the binary-search position keeps the list sorted whatever order the IDs
            ' arrive in.
            malPtnInfoDB.Insert(nPtnInfoDBIdx, clsPtnInfo)

            ' The DB reads its own lines right after its ID line; its failure fails the read.
            If Not clsPtnInfo.ReadFrom(tfp, nVersion) Then ReadFrom = False
        Next nLoopIdx1

        strLineWork = Split(tfp.ReadLine(), ",")
        mudtMapInfo.GlassSize.Width = CInt(strLineWork(1))
        mudtMapInfo.GlassSize.Height = CInt(strLineWork(2))

        strLineWork = Split(tfp.ReadLine(), ",")
        mudtMapInfo.nRows = CShort(strLineWork(1))
        mudtMapInfo.nColmns = CShort(strLineWork(2))

        With Me
            ' One line per cell: label, X, Y, width, height, row, column, name.
            For nLoopIdx1 = 0 To mnNoOfCells - 1
                ' At most 8 fields: the name, last, keeps any comma it holds.
                strLineWork = Split(tfp.ReadLine(), ",", 8)

                .mudtMapInfo.CellMap(nLoopIdx1).rect.X = CInt(strLineWork(1))
                .mudtMapInfo.CellMap(nLoopIdx1).rect.Y = CInt(strLineWork(2))
                .mudtMapInfo.CellMap(nLoopIdx1).rect.Width = CInt(strLineWork(3))
                .mudtMapInfo.CellMap(nLoopIdx1).rect.Height = CInt(strLineWork(4))
                .mudtMapInfo.CellMap(nLoopIdx1).nRowIdx = CShort(strLineWork(5))
                .mudtMapInfo.CellMap(nLoopIdx1).nColIdx = CShort(strLineWork(6))
                .mudtMapInfo.CellMap(nLoopIdx1).strName = strLineWork(7)
            Next nLoopIdx1
        End With

        ' Skips the PtnIDOfAD header.
        tfp.ReadLine()
        Dim nADIdx As Integer = 0

        ' From file version 1017 on, the table has six labelled lines of 64 IDs each, filling
        ' every channel.
        If 1017 <= nVersion Then
            Dim fPtnInfoDBID As Single
            nADIdx = 0
            For nLoopIdx1 = 0 To 5
                strLineWork = Split(tfp.ReadLine(), ",")
                For nLoopIdx2 = 0 To 63
                    fPtnInfoDBID = CSng(strLineWork(nLoopIdx2 + 1))
                    ' CShort rounds the Single to the nearest integer, taking halves to even.
                    mnPtnInfoDBID(nADIdx) = CShort(fPtnInfoDBID)
                    nADIdx += 1
                Next nLoopIdx2
            Next nLoopIdx1
        Else
            ' Older files list IDs only for cells, ten per unlabelled line, with a shorter last
            ' line for the rest. Example: 23 cells read two full lines for channels 0 to 19, then
            ' a line of three for channels 20 to 22. Channels 23 onward then copy channel 0's ID.
            nADIdx = 0
            For nLoopIdx1 = 0 To (mnNoOfCells \ 10) - 1
                strLineWork = Split(tfp.ReadLine(), ",")
                For nLoopIdx2 = 0 To 9
                    mnPtnInfoDBID(nLoopIdx1 * 10 + nLoopIdx2) = CShort(strLineWork(nLoopIdx2))
                Next nLoopIdx2
            Next nLoopIdx1
            If mnNoOfCells \ 10 * 10 < mnNoOfCells Then
                strLineWork = Split(tfp.ReadLine(), ",")
                nADIdx = 0
                For nLoopIdx1 = mnNoOfCells \ 10 * 10 To mnNoOfCells - 1
                    mnPtnInfoDBID(nLoopIdx1) = CShort(strLineWork(nADIdx))
                    nADIdx += 1
                Next nLoopIdx1
            End If
            For nLoopIdx1 = mnNoOfCells To UBound(mnPtnInfoDBID)
                mnPtnInfoDBID(nLoopIdx1) = mnPtnInfoDBID(0)
            Next nLoopIdx1
        End If

        strLineWork = Split(tfp.ReadLine(), ",")
        mnXLinePtnInfoDBID = CShort(strLineWork(1))

        Exit Function
ErrorHandler:
        ReadFrom = False
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    ''' <summary>
    ''' Writes the base part first, then this section in the order ReadFrom reads it, each DB after
    ''' its own ID line. The return value is the base result unless an error jumps to the handler.
    ''' </summary>
    Friend Overrides Function WriteTo(ByRef sw As IO.StreamWriter) As Boolean
        On Error GoTo ErrorHandler

        Dim sb As New System.Text.StringBuilder()
        Dim nLoopIdx1 As Integer
        Dim nLoopIdx2 As Integer
        Dim nNoOfPtnDBs As Integer
        Dim clsPtnInfo As clsPatternInfoDB

        WriteTo = MyBase.WriteTo(sw)

        sw.WriteLine("*Work****************************************")
        sw.WriteLine("NoOfCells,{0}", mnNoOfCells)
        sw.WriteLine("KindOfLine,{0}", CInt(menmKindOfLine))
        sw.WriteLine("ExamLine,{0}", CInt(menmExaminingLineDir))
        sw.WriteLine("CrosLine,{0}", CInt(menmCrossingLineDir))

        sw.WriteLine("NoOfPtnDB,{0}", malPtnInfoDB.Count)
        nNoOfPtnDBs = malPtnInfoDB.Count
        For nLoopIdx1 = 0 To nNoOfPtnDBs - 1
            clsPtnInfo = CType(malPtnInfoDB.Item(nLoopIdx1), clsPatternInfoDB)
            sw.WriteLine("ID,{0}", clsPtnInfo.ID)
            clsPtnInfo.WriteTo(sw)

            clsPtnInfo = Nothing
        Next nLoopIdx1

        sw.WriteLine("GlsSize,{0},{1}", mudtMapInfo.GlassSize.Width, mudtMapInfo.GlassSize.Height)
        sw.WriteLine("RowCol,{0},{1}", mudtMapInfo.nRows, mudtMapInfo.nColmns)

        With Me
            For nLoopIdx1 = 0 To mnNoOfCells - 1
                ' The field order matches what ReadFrom parses; the cell number in the label
                ' starts at 0.
                sw.WriteLine("Cell{0},{1},{2},{3},{4},{5},{6},{7}",
                                nLoopIdx1,
                                .mudtMapInfo.CellMap(nLoopIdx1).rect.X,
                                .mudtMapInfo.CellMap(nLoopIdx1).rect.Y,
                                .mudtMapInfo.CellMap(nLoopIdx1).rect.Width,
                                .mudtMapInfo.CellMap(nLoopIdx1).rect.Height,
                                .mudtMapInfo.CellMap(nLoopIdx1).nRowIdx,
                                .mudtMapInfo.CellMap(nLoopIdx1).nColIdx,
                                .mudtMapInfo.CellMap(nLoopIdx1).strName)
            Next nLoopIdx1
        End With

        sw.WriteLine("PtnIDOfAD")
        Dim nADIdx As Integer = 0
        ' Always six lines of 64, whatever the cell count. This is the layout ReadFrom expects
        ' from version 1017 on.
        For nLoopIdx1 = 0 To 5
            sb.Clear()
            sb.Append(String.Format("PtnID{0},", nLoopIdx1))
            For nLoopIdx2 = 0 To 63
                sb.Append(mnPtnInfoDBID(nADIdx))
                sb.Append(",")
                nADIdx += 1
            Next nLoopIdx2
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString())
        Next nLoopIdx1
        sw.WriteLine("PtnIDOfXLine,{0}", mnXLinePtnInfoDBID)

        Exit Function
ErrorHandler:
        WriteTo = False
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    Public Function GetPatternDist(ByVal nCellNo As Short, ByVal nLine As Integer) As Double
        On Error GoTo ErrorHandler

        GetPatternDist = 0.0
        If mbValid = False Then
            Exit Function
        End If

        Dim nID As Integer
        ' The DB is the one whose ID sits at position nCellNo of the channel table. A failed
        ' lookup goes to the handler, which shows a message and returns 0.0.
        nID = mnPtnInfoDBID(nCellNo)
        Dim clsPtnInfo As clsPatternInfoDB
        clsPtnInfo = CType(malPtnInfoDB.Item(PtnInfoIdxByID(nID)), clsPatternInfoDB)
        Return clsPtnInfo.GetPatternDist(nLine)

ErrorHandler:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".GetPatternDist[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    Public Function CellLineNo2GlbLineNo(ByVal nCellNo As Short, ByVal nLineNo As Integer) As Integer
        On Error GoTo ErrorHandler

        CellLineNo2GlbLineNo = 0
        If mbValid = False Then
            Exit Function
        End If

        Dim nID As Integer
        ' Same lookup; the number is computed from the blocks, not read from the cache.
        nID = mnPtnInfoDBID(nCellNo)
        Dim clsPtnInfo As clsPatternInfoDB
        clsPtnInfo = CType(malPtnInfoDB.Item(PtnInfoIdxByID(nID)), clsPatternInfoDB)
        Return clsPtnInfo.CellLineNo2GlbLineNo(nLineNo)

ErrorHandler:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".CellLineNo2GlbLineNo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    Public Function XLineNo2GlbLineNo(ByVal nLineNo As Integer) As Integer
        On Error GoTo ErrorHandler

        Dim clsPtnInfo As clsPatternInfoDB
        XLineNo2GlbLineNo = 0
        If mbValid = False Then
            Exit Function
        End If

        ' Global number of crossing line nLineNo, computed from the crossing DB's blocks rather
        ' than its cache.
        clsPtnInfo = CType(malPtnInfoDB.Item(PtnInfoIdxByID(mnXLinePtnInfoDBID)), clsPatternInfoDB)
        Return clsPtnInfo.CellLineNo2GlbLineNo(nLineNo)

ErrorHandler:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".XLineNo2GlbLineNo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    Public Function GetNearestGlbLineNoByAD(ByVal nADNo As Short, ByVal dDist As Double) As Integer
        On Error GoTo ErrorHandler

        GetNearestGlbLineNoByAD = 0
        If mbValid = False Then
            Exit Function
        End If

        Dim clsPtnInfo As clsPatternInfoDB
        clsPtnInfo = CType(malPtnInfoDB.Item(PtnInfoIdxByADCh(nADNo)), clsPatternInfoDB)
        With clsPtnInfo
            ' Nearest cell line on the channel's DB, then that line's global number from the
            ' cached table.
            GetNearestGlbLineNoByAD = .GlbLineNo(.GetNearestLineNo(dDist))
        End With

        Exit Function
ErrorHandler:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".GetNearestGlbLineNo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    Public Function GetNearestLineNoByAD(ByVal nADNo As Short, ByVal dDist As Double) As Integer
        On Error GoTo ErrorHandler

        GetNearestLineNoByAD = 0
        If mbValid = False Then
            Exit Function
        End If

        Dim clsPtnInfo As clsPatternInfoDB
        clsPtnInfo = CType(malPtnInfoDB.Item(PtnInfoIdxByADCh(nADNo)), clsPatternInfoDB)
        With clsPtnInfo
            ' Same lookup, returning the cell line index itself.
            GetNearestLineNoByAD = .GetNearestLineNo(dDist)
        End With

        Exit Function
ErrorHandler:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".GetNearestLineNoByAD[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    Public Function GetNearestXLineNo(ByVal dDist As Double) As Integer
        On Error GoTo ErrorHandler

        GetNearestXLineNo = 0
        If mbValid = False Then
            Exit Function
        End If

        Dim clsPtnInfo As clsPatternInfoDB
        clsPtnInfo = CType(malPtnInfoDB.Item(PtnInfoIdxByID(mnXLinePtnInfoDBID)), clsPatternInfoDB)
        With clsPtnInfo
            ' Returns the global number, not the cell index, of the crossing line nearest dDist.
            GetNearestXLineNo = .GlbLineNo(.GetNearestLineNo(dDist))
        End With

        Exit Function
ErrorHandler:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".GetNearestXLineNo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    Public Sub NGPos2GlassPos(ByVal nCellNo As Short, ByVal nADChNo As Short, ByVal nLineNo As Integer, ByVal dDist As Double, ByVal enmXLineScanDir As clsScan.enuLineDir, ByRef nX As Integer, ByRef nY As Integer)
        Dim nExamPos As Integer
        Dim nCrosPos As Integer

        nX = 0
        nY = 0

        Dim dLinePos() As Double = LinePos(PtnInfoIdxByADCh(nADChNo))
        Select Case menmExaminingLineDir
            Case enu1stLineDir.minusx
                ' CInt on its own rounds a half to even, unlike the crossing values below, which
                ' are first rounded away from zero.
                nExamPos = CInt(CellRect(nCellNo).X + dLinePos(nLineNo))
            Case enu1stLineDir.plusx
                nExamPos = CInt(CellRect(nCellNo).X + dLinePos(UBound(dLinePos)) - dLinePos(nLineNo))
            Case enu1stLineDir.minusy
                nExamPos = CInt(CellRect(nCellNo).Y + dLinePos(nLineNo))
            Case enu1stLineDir.plusy
                nExamPos = CInt(CellRect(nCellNo).Y + dLinePos(UBound(dLinePos)) - dLinePos(nLineNo))
        End Select

        ' From here dLinePos is the crossing DB's table. Only its last entry, the total crossing
        ' length, is used, to mirror dDist.
        dLinePos = LinePos(PtnInfoIdxOfXLine)
        Select Case menmCrossingLineDir
            Case enu1stLineDir.minusx
                ' dDist is used as is when the crossing direction and scan direction agree (minus
                ' with Ascending, plus with Descending) and is mirrored otherwise. Example: cell Y
                ' 200, crossing length 50, dDist 12.5, minusy with Descending gives 200 +
                ' Round(37.5) = 238.
                Select Case enmXLineScanDir
                    Case clsScan.enuLineDir.Ascending
                        nCrosPos = CInt(CellRect(nCellNo).X + Math.Round(dDist, MidpointRounding.AwayFromZero))
                    Case clsScan.enuLineDir.Descending
                        nCrosPos = CInt(CellRect(nCellNo).X + Math.Round(dLinePos(UBound(dLinePos)) - dDist, MidpointRounding.AwayFromZero))
                End Select
            Case enu1stLineDir.plusx
                Select Case enmXLineScanDir
                    Case clsScan.enuLineDir.Ascending
                        nCrosPos = CInt(CellRect(nCellNo).X + Math.Round(dLinePos(UBound(dLinePos)) - dDist, MidpointRounding.AwayFromZero))
                    Case clsScan.enuLineDir.Descending
                        nCrosPos = CInt(CellRect(nCellNo).X + Math.Round(dDist, MidpointRounding.AwayFromZero))
                End Select
            Case enu1stLineDir.minusy
                Select Case enmXLineScanDir
                    Case clsScan.enuLineDir.Ascending
                        nCrosPos = CInt(CellRect(nCellNo).Y + Math.Round(dDist, MidpointRounding.AwayFromZero))
                    Case clsScan.enuLineDir.Descending
                        nCrosPos = CInt(CellRect(nCellNo).Y + Math.Round(dLinePos(UBound(dLinePos)) - dDist, MidpointRounding.AwayFromZero))
                End Select
            Case enu1stLineDir.plusy
                Select Case enmXLineScanDir
                    Case clsScan.enuLineDir.Ascending
                        nCrosPos = CInt(CellRect(nCellNo).Y + Math.Round(dLinePos(UBound(dLinePos)) - dDist, MidpointRounding.AwayFromZero))
                    Case clsScan.enuLineDir.Descending
                        nCrosPos = CInt(CellRect(nCellNo).Y + Math.Round(dDist, MidpointRounding.AwayFromZero))
                End Select
        End Select

        ' Examining along X puts the examining position in nX and the crossing one in nY;
        ' examining along Y swaps them.
        Select Case menmExaminingLineDir
            Case enu1stLineDir.plusx, enu1stLineDir.minusx
                nX = nExamPos
                nY = nCrosPos
            Case enu1stLineDir.plusy, enu1stLineDir.minusy
                nX = nCrosPos
                nY = nExamPos
        End Select
    End Sub

    Public Function GetdXByAD(ByVal nADNo As Short) As Double()
        On Error GoTo ErrorHandler

        GetdXByAD = Nothing
        If mbValid = False Then
            Exit Function
        End If

        Dim clsPtnInfo As clsPatternInfoDB
        ' Returns the live dx array of the channel's DB. An ID with no DB makes Item throw, which
        ' lands in the handler and returns Nothing.
        clsPtnInfo = CType(malPtnInfoDB.Item(PtnInfoIdxByADCh(nADNo)), clsPatternInfoDB)
        If clsPtnInfo Is Nothing Then
            Exit Function
        End If
        With clsPtnInfo
            GetdXByAD = .LinePos
        End With

        Exit Function
ErrorHandler:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".GetdXByAD[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    Public Function CalcXLineNo(ByVal nCellNo As Short, ByVal dDist As Double, ByVal enmXLineScanDir As clsScan.enuLineDir) As Integer
        Dim nXLineNo As Integer = 0
        Dim dLinePos() As Double = LinePos(PtnInfoIdxOfXLine)

        Select Case enmXLineScanDir
            Case clsScan.enuLineDir.Ascending
                nXLineNo = GetNearestXLineNo(dDist)
            Case clsScan.enuLineDir.Descending
                nXLineNo = GetNearestXLineNo(dLinePos(UBound(dLinePos)) - dDist)
        End Select

        Return nXLineNo
    End Function

    ''' <summary>
    ''' Returns the DB object itself. Changes made through it do not set mbModified and raise no
    ''' event; the same holds for GetDBByIdx.
    ''' </summary>
    Public Function GetDBByAD(ByVal nADNo As Short) As clsPatternInfoDB
        Dim clsPtnInfo As clsPatternInfoDB
        clsPtnInfo = CType(malPtnInfoDB.Item(PtnInfoIdxByADCh(nADNo)), clsPatternInfoDB)

        Return clsPtnInfo
    End Function

    Public Function GetDBByIdx(ByVal nIdx As Short) As clsPatternInfoDB
        Dim clsPtnInfo As clsPatternInfoDB
        clsPtnInfo = CType(Me.malPtnInfoDB.Item(nIdx), clsPatternInfoDB)

        Return clsPtnInfo
    End Function

    ' Clone
    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        Return Clone()
    End Function

    ''' <summary>
    ''' MemberwiseClone shares the list, CellMap and channel table with the original, so each is
    ''' replaced; a work without cells has no CellMap to copy. The list is cloned, cleared and refilled with deep copies of the DBs in the
    ''' same order, which keeps it sorted by ID. Event subscribers are copied along with the
    ''' other fields.
    ''' </summary>
    Public Function Clone() As clsWork
        ' Shallow copy
        Dim cloneObj As clsWork = DirectCast(Me.MemberwiseClone(), clsWork)

        cloneObj.malPtnInfoDB = DirectCast(malPtnInfoDB.Clone(), ArrayList)
        cloneObj.malPtnInfoDB.Clear()
        Dim clsPtnInfo As clsPatternInfoDB
        For Each clsPtnInfo In malPtnInfoDB
            cloneObj.malPtnInfoDB.Add(clsPtnInfo.Clone())
        Next

        If Not mudtMapInfo.CellMap Is Nothing Then
            ' Array.Clone copies the structures by value, and typCellPos holds only a Rectangle,
            ' two Shorts and a String, so the copy shares nothing that changes.
            cloneObj.mudtMapInfo.CellMap = DirectCast(mudtMapInfo.CellMap.Clone(), typCellPos())
        End If
        ' No Nothing check here: New sizes the channel table for every work.
        cloneObj.mnPtnInfoDBID = DirectCast(mnPtnInfoDBID.Clone(), Short())

        Return cloneObj
    End Function

End Class
