' Scan list and block, first line, first-line and line-location adjustment (issue 4).
Public Class ScanTests

    ''' <summary>
    ''' Walks one scan list through adds, an insert, moves, a delete and a clear. After each edit it
    ''' checks the per-type counts, the first and last positions and the link numbers, so any change
    ''' to the shifting rules shows up here.
    ''' </summary>
    <Fact>
    Public Sub ScanListEditsAndCounts()
        ' Counts read 0 until the recipe is made or read.
        Dim fresh As New clsScan(TestFiles.Dir, TestFiles.LogPath)
        ' The only difference from TestFiles.NewScan is the missing MakeNewRecipe call, so this
        ' add lands on a list that has no recipe made or read.
        fresh.AddScan(TestFiles.ScanDB(clsScan.enuSensorType.OS, 0))
        Assert.Equal(0S, fresh.NoOfScans)

        Dim sc = TestFiles.NewScan()
        sc.AddScan(TestFiles.ScanDB(clsScan.enuSensorType.OS, 0))
        sc.AddScan(TestFiles.ScanDB(clsScan.enuSensorType.PDS, 1))
        sc.AddScan(TestFiles.ScanDB(clsScan.enuSensorType.ELF, 2))
        ' Inserting at 0 pushes every later scan down one place. The expected links on the
        ' LinkedScanNo assertion, {0,1,2,3} from added links 0,1,2 plus an inserted 0, show that
        ' the shifted scans' links rise by one as well.
        sc.InsScan(TestFiles.ScanDB(clsScan.enuSensorType.PDS, 0), 0)       ' PDS OS PDS ELF
        Assert.Equal(4S, sc.NoOfScans)
        ' The OS count is 2 with only one OS scan, so NoOfOSScans also counts the ELF scan at
        ' position 3. The indexer by type, sc(OS) = 1 and sc(PDS) = 2, counts that exact type
        ' only.
        Assert.Equal(2S, sc.NoOfOSScans)
        Assert.Equal(2S, sc.NoOfPDSScans)
        Assert.Equal(1S, sc.NoOfELFScans)
        Assert.Equal(1S, sc(clsScan.enuSensorType.OS))
        Assert.Equal(2S, sc(clsScan.enuSensorType.PDS))
        Assert.Equal({0S, 1S, 2S, 3S}, {sc.LinkedScanNo(0), sc.LinkedScanNo(1), sc.LinkedScanNo(2), sc.LinkedScanNo(3)})
        ' The first OS-family scan is position 1 and the last is position 3, the ELF scan, which
        ' shows ELF taking part in the OS bounds.
        Assert.Equal(1S, sc.FirstOSScanNo)
        Assert.Equal(3S, sc.LastOSScanNo)
        Assert.Equal(0S, sc.FirstPDSScanNo)
        ' Scan 2 is the second PDS scan, so its order among scans of its own type is 1, counted
        ' from zero.
        Assert.Equal(1, sc.GetSensorTypeOrder(2))

        ' MvUpScan(3) swaps scans 2 and 3. The ELF scan, now at 2, becomes the last of the OS
        ' family.
        sc.MvUpScan(3)                                              ' PDS OS ELF PDS
        Assert.Equal(2S, sc.LastOSScanNo)
        ' MvDwnScan(0) swaps scans 0 and 1, bringing the OS scan to the front and the first PDS
        ' scan to position 1.
        sc.MvDwnScan(0)                                             ' OS PDS ELF PDS
        Assert.Equal(0S, sc.FirstOSScanNo)
        Assert.Equal(1S, sc.FirstPDSScanNo)
        sc.DelScan(1)                                               ' OS ELF PDS
        Assert.Equal(clsScan.enuSensorType.ELF, sc.SensorType(1))
        Assert.Equal(2S, sc.LinkedScanNo(1))
        Assert.Equal(1S, sc.NoOfPDSScans)
        sc.ClearScanData()
        Assert.Equal(0S, sc.NoOfScans)
    End Sub

    ''' <summary>
    ''' Writes a three-scan block, reads it back into a fresh list and writes it again. The text
    ''' must match exactly, and the reader must stop at the end of the block.
    ''' </summary>
    <Fact>
    Public Sub ScanBlockSurvivesWriteAndRead()
        Dim sc = TestFiles.NewScan()
        ' Two channels, linked to scan 1; channel 1 stays empty of cells, which puts that case
        ' into the written block.
        Dim d = TestFiles.ScanDB(clsScan.enuSensorType.OS, 1, 2)
        d.ScanDir = clsScan.enuLineDir.Descending
        d.Distance = 1500
        d.CtrlData = 2
        d.RowNo(1) = 1
        ' Cells go in as 3 then 1 and read back as 1,3 in the rd.Cells(0, 0) assertion, because
        ' each channel keeps its list sorted.
        d.AddCell(0, 3) : d.AddCell(0, 1)
        d.AddSensor(0, 5) : d.AddSensor(0, 4) : d.AddSensor(1, 7)   ' channel 1 has no cells
        sc.AddScan(d)
        Dim p = TestFiles.ScanDB(clsScan.enuSensorType.PDS, 1)
        p.AddCell(0, 2)                                             ' and no sensors
        sc.AddScan(p)
        ' An ELFCntct scan with zero channels checks that an empty channel count survives the
        ' block.
        sc.AddScan(TestFiles.ScanDB(clsScan.enuSensorType.ELFCntct, 2, 0))

        Dim strText = TestFiles.Write(Function(sw) sc.WriteTo(sw))
        ' The trailing "Next" line must still be unread after ReadFrom, proving that the reader
        ' consumes only its own block.
        Dim tfp = TestFiles.Reader(strText & "Next" & vbCrLf)
        Dim rd As New clsScan(TestFiles.Dir, TestFiles.LogPath)
        Assert.True(rd.ReadFrom(tfp, 1026))
        Assert.Equal("Next", tfp.ReadLine())
        Assert.Equal(strText, TestFiles.Write(Function(sw) rd.WriteTo(sw)))
        Assert.Equal(3S, rd.NoOfScans)
        Assert.Equal(clsScan.enuLineDir.Descending, rd.ScanDir(0))
        Assert.Equal(New Short() {1S, 3S}, rd.Cells(0, 0))
        Assert.Equal(7S, rd.SensorNo(0, 1, 0))
        Assert.Equal(clsScan.enuSensorType.ELFCntct, rd.SensorType(2))
    End Sub

    <Fact>
    Public Sub MultiScanGroupsAndDistances()
        Dim sc = TestFiles.NewScan()
        Dim nLinks() As Short = {1, 2, 2, 3}                        ' 0 -> 1 -> 2, and 3 alone
        For i = 0 To 3
            Dim d = TestFiles.ScanDB(clsScan.enuSensorType.OS, nLinks(i))
            d.Distance = (i + 1) * 100
            sc.AddScan(d)
        Next
        Dim n As Integer
        ' From scan 0 the chain 0, 1, 2 counts 3 scans; from scan 1 it counts 2. A scan linked
        ' only to itself reports False with a count of 1.
        Assert.True(sc.IsMultiScan(0, n)) : Assert.Equal(3, n)
        Assert.True(sc.IsMultiScan(1, n)) : Assert.Equal(2, n)
        Assert.False(sc.IsMultiScan(3, n)) : Assert.Equal(1, n)
        Dim nFirst As Integer
        Assert.True(sc.GetMultiScanNo(2, nFirst))
        Assert.Equal(4, nFirst)
        Assert.Equal(1S, sc.GetScanNoInMultiScan(0, 1))
        ' Asking for member 5 of a three-scan group gives the last member, 2, and not an error.
        Assert.Equal(2S, sc.GetScanNoInMultiScan(0, 5))
        Assert.Equal(3S, sc.GetScanNoInMultiScan(3, 1))

        ' The buffer is sized for the three scans of the group starting at 0; scan 3 is not part
        ' of it.
        Dim buf(2) As Integer
        sc.SaveDistance(0, buf)
        Assert.Equal(New Integer() {100, 200, 300}, buf)
        ' Only the group's distances, 100, 200 and 300, are divided by 10. Scan 3 keeps 400.
        sc.DevideDistance(0, buf, 10)
        Assert.Equal(New Integer() {10, 20, 30, 400}, {sc.Distance(0), sc.Distance(1), sc.Distance(2), sc.Distance(3)})
        sc.RestoreDistance(0, buf)
        Assert.Equal(New Integer() {100, 200, 300}, {sc.Distance(0), sc.Distance(1), sc.Distance(2)})
    End Sub

    ' OS scan 0: ch0 cells 1,3 sensors 11,14; ch1 cell 2 sensor 12. PDS scan 1: cells 1,5 sensor
    ' 20. ELF scan 2: cell 4 sensor 13.
    Private Shared Function LookupScan() As clsScan
        Dim sc = TestFiles.NewScan()
        ' One OS scan with two channels, linked to itself, so none of these scans forms a
        ' multi-scan group.
        Dim o = TestFiles.ScanDB(clsScan.enuSensorType.OS, 0, 2)
        o.AddCell(0, 3) : o.AddCell(0, 1) : o.AddSensor(0, 14) : o.AddSensor(0, 11)
        o.AddCell(1, 2) : o.AddSensor(1, 12)
        sc.AddScan(o)
        Dim p = TestFiles.ScanDB(clsScan.enuSensorType.PDS, 1)
        p.AddCell(0, 5) : p.AddCell(0, 1) : p.AddSensor(0, 20)
        sc.AddScan(p)
        Dim e = TestFiles.ScanDB(clsScan.enuSensorType.ELF, 2)
        e.AddCell(0, 4) : e.AddSensor(0, 13)
        sc.AddScan(e)
        Return sc
    End Function

    <Fact>
    Public Sub CellAndSensorLookups()
        Dim sc = LookupScan()
        Dim s As Short, ch As Short
        ' Cell 3 and sensor 14 share channel 0 of scan 0, so the combination is found there.
        Assert.True(sc.ExistCombination(3, 14, s)) : Assert.Equal(0S, s)
        Assert.False(sc.ExistCombination(5, 20, s))                 ' PDS scans are not searched
        ' Cell 2 sits only in channel 1 of scan 0, and the lookup returns both the scan and the
        ' channel. Cell 5 fails the next check because it exists only in the PDS scan.
        Assert.True(sc.CheckIfScanMen(2, s, ch)) : Assert.Equal({0S, 1S}, {s, ch})
        Assert.False(sc.CheckIfScanMen(5, s, ch))
        Assert.True(sc.CheckIfPDSScanMen(5, s, ch)) : Assert.Equal({1S, 0S}, {s, ch})
        Assert.False(sc.CheckIfPDSScanMen(2, s, ch))
        ' Cell 1 is in OS scan 0 and PDS scan 1, and this lookup returns the PDS scan.
        Assert.True(sc.CheckIfNGPosScanMen(1, s, ch)) : Assert.Equal(1S, s)
        ' Sensor 13 belongs to the ELF scan, so the sensor search covers ELF as well as OS.
        Assert.True(sc.CheckIfScanSen(13, s, ch)) : Assert.Equal(2S, s)
        ' Cell 2 and sensor 12 both sit in channel 1 of scan 0. Sensor 11 is in channel 0, so the
        ' next check with 11 fails.
        Assert.True(sc.CheckIfScanMenGroup(0, 2, 12, ch)) : Assert.Equal(1S, ch)
        Assert.False(sc.CheckIfScanMenGroup(0, 2, 11, ch))
        Assert.True(sc.GetChNoByScanMen(2, 0, ch)) : Assert.Equal(1S, ch)
        ' Cell 1 is in channel 0 of scan 0, whose lowest sensor is 11.
        Assert.Equal(11S, sc.Get1stADChNoByCellNo(1))
        Assert.Equal(0S, sc.Get1stADChNoByCellNo(4))                ' the search ends at the PDS scan
        Assert.Equal(2S, sc.GetScanNoByADChCell(4, 13))
        Assert.Equal(1S, sc.GetScanNoByADChCell(5, 20))             ' PDS between the OS bounds counts
        ' No scan holds both cell 4 and sensor 20, which gives -1.
        Assert.Equal(-1S, sc.GetScanNoByADChCell(4, 20))
        ' All channels of scan 0 are merged and sorted: 11 and 14 from channel 0 plus 12 from
        ' channel 1.
        Assert.Equal(New Short() {11S, 12S, 14S}, sc.SortedSensorNos(0))
        ' Within channel 0's sorted sensors, 11 and 14, sensor 14 has index 1.
        Assert.Equal(1S, sc.SensorOrder(0, 0, 14))
        Dim nSenNos(3) As Short
        ' Two sensors are written and their count is returned. Sensor 20 from PDS scan 1, which
        ' also holds cell 1, is not included, and the unused slots keep their zeros.
        Assert.Equal(2, sc.GetSortedSenListByCellNo(1, nSenNos, Nothing))
        Assert.Equal(New Short() {11S, 14S, 0S, 0S}, nSenNos)
    End Sub

    <Fact>
    Public Sub CellAndSensorListsStaySorted()
        Dim d = TestFiles.ScanDB(clsScan.enuSensorType.OS, 0)
        d.AddCell(0, 7) : d.AddCell(0, 2) : d.AddCell(0, 5)
        d.AddSensor(0, 9) : d.AddSensor(0, 3)
        Assert.Equal(New Short() {2S, 5S, 7S}, d.Cells(0))
        Assert.Equal(New Short() {3S, 9S}, d.SensorNos(0))
        ' DelCell and DelSensor return True when the number was present and removed.
        Assert.True(d.DelCell(0, 5))
        Assert.True(d.DelSensor(0, 3))
        Assert.Equal(New Short() {2S, 7S}, d.Cells(0))
        Assert.Equal(New Short() {9S}, d.SensorNos(0))

        ' DelCells removes a cell from the OS-family scans only.
        Dim sc = LookupScan()
        sc.DelCells(1)
        ' Scan 0 keeps only cell 3 of its channel 0, while PDS scan 1 still has cells 1 and 5.
        Assert.Equal(New Short() {3S}, sc.Cells(0, 0))
        Assert.Equal(New Short() {1S, 5S}, sc.Cells(1, 0))
    End Sub

    ' A new first-line part over a new work of nCells cells and sensors in nRows rows, 101 lines
    ' at 100 and 11 crossing lines at 50.
    Private Shared Function NewFirstLine(ByVal nCells As Short, ByVal nRows As Short) As cls1stLine
        Dim w As New clsWork(TestFiles.Dir, TestFiles.LogPath)
        w.MakeNewRecipe("W", nCells, nRows, nCells, 101, 11, 100.0, 50.0)
        Dim fl As New cls1stLine(TestFiles.Dir, TestFiles.LogPath)
        ' Positions checked later are stated through the work's cell rectangles and line
        ' positions, so the part reads its geometry from this work.
        fl.Work = w
        fl.MakeNewRecipe("W", nCells, nRows, nCells, 101, 11, 100.0, 50.0)
        Return fl
    End Function

    <Fact>
    Public Sub FirstLineRecordsAndPositions()
        ' Four cells in two rows give two sensors per row, each paired with the two cells of its
        ' own row.
        Dim fl = NewFirstLine(4, 2)
        Dim w = fl.Work
        ' Two rows: sensors 0-1 with cells 0-1, sensors 2-3 with cells 2-3.
        Assert.Equal(8, fl.FirstLines.Count)
        ' Channel 0 and cell 2 lie in different rows, so there is no record.
        Assert.Null(fl.SearchItem(0, 0, 2))
        Assert.Equal(30000, fl.SearchItem(0, 3, 2).FirstLinePos)
        ' Channel 2's record for cell 3 sits one cell-3 height plus 15000 past channel 3's record
        ' for cell 2.
        Assert.Equal(30000 + w.CellRect(3).Height + 15000, fl.SearchItem(0, 2, 3).FirstLinePos)
        ' Removing cell 3 drops its two records, one for each channel of its row, taking the count
        ' from 8 to 6.
        fl.DelCells(3)
        Assert.Equal(6, fl.FirstLines.Count)
        Assert.Null(fl.SearchItem(0, 2, 3))

        ' Channel 0: cell 0 from 0, cell 1 from 4 lengths on; AddItem needs SortItems.
        Dim dLen As Double = w.InspLenByAD(0)
        Dim nPos1 As Integer = CInt(4 * dLen)
        fl.ClearItems()
        ' Records are added out of order on purpose; SortItems must run before the position
        ' lookups below.
        fl.AddItem(New cls1stLine.cls1stLineDB(0, 0, 1, nPos1))
        fl.AddItem(New cls1stLine.cls1stLineDB(0, 0, 0, 0))
        fl.SortItems()
        Dim nLine As Integer = (w.NoOfLinesByAD(0) - 1) \ 4
        Dim nCell As Short = -1
        Dim n1st, nLast, nOff As Integer
        ' Cell 1 starts at nPos1, so in ascending direction the wave position is nPos1 plus the
        ' line's offset, and the cell spans nPos1 to nPos1 + dLen.
        Dim nWave = fl.WavePosFromLineNo(0, 0, clsScan.enuLineDir.Ascending, nLine, 1, n1st, nLast, nOff)
        Assert.Equal(nPos1 + CInt(w.LinePosByAD(0)(nLine)), nWave)
        Assert.Equal({nPos1, CInt(nPos1 + dLen)}, {n1st, nLast})
        Assert.Equal(nLine, fl.LineNoFromWavePos(0, 0, clsScan.enuLineDir.Ascending, nWave, nCell))
        Assert.Equal(1S, nCell)
        ' In descending direction the offsets are subtracted, so the span ends at nPos1 - dLen.
        nWave = fl.WavePosFromLineNo(0, 0, clsScan.enuLineDir.Descending, nLine, 1, n1st, nLast, nOff)
        Assert.Equal(nPos1 - CInt(w.LinePosByAD(0)(nLine)), nWave)
        Assert.Equal(CInt(nPos1 - dLen), nLast)
        nCell = -1
        Assert.Equal(nLine, fl.LineNoFromWavePos(0, 0, clsScan.enuLineDir.Descending, nWave, nCell))
        Assert.Equal(1S, nCell)
        ' Position 2*dLen lies after cell 0's span of 0 to dLen and before cell 1 starts at
        ' 4*dLen, so no line is found.
        Assert.Equal(-1, fl.LineNoFromWavePos(0, 0, clsScan.enuLineDir.Ascending, CInt(2 * dLen), nCell))
    End Sub

    <Fact>
    Public Sub LineNoFromWavePosKeepsToTheScanAsked()
        ' Scan 0's last record on channel 3 is followed by scan 1's record on channel 3, cell 2.
        Dim fl = NewFirstLine(4, 1)
        fl.ClearItems()
        fl.AddItem(New cls1stLine.cls1stLineDB(0, 3, 0, 0))
        fl.AddItem(New cls1stLine.cls1stLineDB(1, 3, 2, 100000))
        fl.SortItems()
        Dim nCell As Short = -1
        ' 101000 is 1000 past scan 1's record, but asked for scan 0 the lookup gives -1 and leaves
        ' nCell at -1.
        Assert.Equal(-1, fl.LineNoFromWavePos(0, 3, clsScan.enuLineDir.Ascending, 101000, nCell))
        Assert.Equal(-1S, nCell)
    End Sub

    <Fact>
    Public Sub FirstLineBlockSurvivesWriteAndRead()
        Dim fl = NewFirstLine(2, 1)
        fl.SearchWay = cls1stLine.enuSearchWay.Dynamic
        fl.SearchRange = 100
        fl.MaxInterval = 200
        ' Fills one record with values that differ from the defaults, so the round trip checks
        ' each field.
        With fl.GetItem(0, 1, 1)
            .Offset(1) = 7
            .Compen = True
            .StdLen = 12.5
            .Tolerance = 3
            .StartPos(0) = 10
            .EndPos(1) = 99
            .VltLevel(0) = 1.5F
        End With
        Dim strText = TestFiles.Write(Function(sw) fl.WriteTo(sw))
        Dim rd As New cls1stLine(TestFiles.Dir, TestFiles.LogPath)
        Assert.True(rd.ReadFrom(TestFiles.Reader(strText), 1026))
        Assert.Equal(strText, TestFiles.Write(Function(sw) rd.WriteTo(sw)))

        ' 1001-1016: scan, channel, cell and first line only, and no SearchWay line.
        Dim tfp = TestFiles.Reader("=1stLine=" & vbCrLf & "NoOfData,2" & vbCrLf & _
                                   "Scan1Sen0,1,0,0,4000" & vbCrLf & "Scan0Sen1,0,1,2,3000" & vbCrLf & "Next" & vbCrLf)
        Dim old As New cls1stLine(TestFiles.Dir, TestFiles.LogPath)
        ' Version 1016 reads the old line layout. SearchWay, SearchRange and MaxInterval, which it
        ' lacks, take the defaults checked below, and the reader still stops before "Next".
        Assert.True(old.ReadFrom(tfp, 1016))
        Assert.Equal("Next", tfp.ReadLine())
        Assert.Equal(3000, old.SearchItem(0, 1, 2).FirstLinePos)
        Assert.Equal(4000, old.SearchItem(1, 0, 0).FirstLinePos)
        Assert.Equal(cls1stLine.enuSearchWay.Fixed, old.SearchWay)
        Assert.Equal({15000, 15000}, {old.SearchRange, old.MaxInterval})
    End Sub

    <Fact>
    Public Sub FirstLineAdjustment()
        Dim a As New clsAdjst1st(TestFiles.Dir, TestFiles.LogPath)
        a.MakeNewRecipe("W", 3, 1, 3, 100, 10, 1.0, 1.0)
        a.GetItem(0).Used = True
        a.GetItem(0).RefLineNo = 12
        a.Range = 5
        ' Growing from 3 to 5 cells adds unused items and keeps cell 0's settings. Shrinking to 2
        ' then drops every item from index 2 on.
        a.ModifyNoOfCells(5)
        Assert.Equal(5, a.AdjustDBs.Count)
        Assert.False(a.GetItem(4).Used)
        a.ModifyNoOfCells(2)
        Assert.Equal(2, a.AdjustDBs.Count)
        Assert.Null(a.GetItem(2))
        Assert.True(a(0).Used)

        Dim b As New clsAdjst1st(TestFiles.Dir, TestFiles.LogPath)
        b.ImportData(a, 3)                                          ' cell 0's settings to every cell
        Assert.Equal(5, b.Range)
        Assert.True(b.GetItem(2).Used)
        Assert.Equal(12, b.GetItem(2).RefLineNo)

        Dim strText = TestFiles.Write(Function(sw) b.WriteTo(sw))
        Dim c As New clsAdjst1st(TestFiles.Dir, TestFiles.LogPath)
        Assert.True(c.ReadFrom(TestFiles.Reader(strText), 1026))
        Assert.Equal(strText, TestFiles.Write(Function(sw) c.WriteTo(sw)))
    End Sub

    <Fact>
    Public Sub LineLocationAdjustmentSurvivesWriteAndRead()
        Dim a As New clsAdjstLineLoc(TestFiles.Dir, TestFiles.LogPath)
        a.MakeNewRecipe("W", 4, 1, 4, 100, 10, 1.0, 1.0)
        a(0) = clsAdjstLineLoc.enuCompenWay.Compen_Multiple
        ' Sets both ends of the indexer's range apart from the defaults so the round trip checks
        ' them.
        a(383) = clsAdjstLineLoc.enuCompenWay.Compen_Single
        a.EvalPercent(70) = 55
        a.CrrUse = True
        a.CrrLimit = 25

        ' The next block of a Judgment file follows; the reader must stop right before it.
        Dim strText = TestFiles.Write(Function(sw) a.WriteTo(sw))
        ' The header line added after the block must be the next line read once ReadFrom has
        ' finished.
        Dim tfp = TestFiles.Reader(strText & "=Approximation=" & vbCrLf)
        Dim b As New clsAdjstLineLoc(TestFiles.Dir, TestFiles.LogPath)
        Assert.True(b.ReadFrom(tfp, 1026))
        Assert.Equal("=Approximation=", tfp.ReadLine())
        Assert.Equal(clsAdjstLineLoc.enuCompenWay.Compen_Multiple, b(0))
        Assert.Equal(clsAdjstLineLoc.enuCompenWay.Compen_Single, b(383))
        Assert.Equal(55, b.EvalPercent(70))
        Assert.True(b.CrrUse)
        Assert.Equal(25, b.CrrLimit)
        Assert.Equal(strText, TestFiles.Write(Function(sw) b.WriteTo(sw)))
    End Sub

End Class
