' Measurement settings, the work layout, its pattern blocks and line lookups.
Imports System.Linq
Imports LineDir = Recipe.clsWork.enu1stLineDir
Imports ScanDir = Recipe.clsScan.enuLineDir

Public Class MeasurementWorkTests

    ' 3 cells; 5 examining lines at 10 (0..40) on every channel, 3 crossing lines at 4 (0..8).
    Private Shared Function NewWork() As clsWork
        Dim w As New clsWork(TestFiles.Dir, TestFiles.LogPath)
        w.MakeNewRecipe("WORK1", 3, 1, 3, 5, 3, 10.0, 4.0)
        Return w
    End Function

    <Fact>
    Public Sub MeasurementSettingsRoundTripAndOlderFilesTakeDefaults()
        Dim m As New clsMeasurement(TestFiles.Dir, TestFiles.LogPath)
        m.MakeNewRecipe("WORK1", 2, 1, 2, 10, 2, 1.0, 1.0)
        ' Each setting takes a non-default value at index 7, so the read can be checked member by
        ' member.
        m.EncoderResolution(7) = 8
        m.EncoderSelection(7) = 1
        m.EncoderScaler(7) = 2
        m.MeasurementWait(7) = 30
        m.TriggerFreeFreq(7) = 500
        m.ADDataLen(7) = 12
        m.AmpGain(7, 383) = 9
        m.FGON(7, 79) = True
        m.FGVolt(7, 79) = 0.025F
        m.FGInvVolt(7, 79) = 70
        m.FGInvON(7, 79) = True
        m.FGPlsON(7, 79) = True
        m.FGPlsPhase(7, 79) = 90
        ' The comma in the name checks that the field is read whole. SensorNameWithNo puts the
        ' one-based number 384 before a colon.
        m.SensorName(383) = "S,384"
        m.FGchsAAD = 2
        m.FGChOfADCh(1, 200) = 5
        m.Bias(5) = 1.25F
        m(0) = 1.5F
        m(1) = 0.2F
        m.ADLenDetUse = True
        m.ADLenDetDist = 1234
        Dim strText As String = TestFiles.Write(Function(sw) m.WriteTo(sw))

        Dim r As New clsMeasurement(TestFiles.Dir, TestFiles.LogPath)
        Assert.True(r.ReadFrom(TestFiles.Reader(strText), 1026))
        ' SamplingPitch is never set here; 24 is the value it has after the other settings are
        ' read.
        Assert.Equal({8, 1, 2, 30, 500, 12, 24}, {r.EncoderResolution(7), r.EncoderSelection(7), r.EncoderScaler(7),
                     r.MeasurementWait(7), r.TriggerFreeFreq(7), r.ADDataLen(7), r.SamplingPitch(7)})
        Assert.Equal(CByte(9), r.AmpGain(7, 383))
        Assert.Equal({True, True, True}, {r.FGON(7, 79), r.FGInvON(7, 79), r.FGPlsON(7, 79)})
        Assert.Equal(0.025F, r.FGVolt(7, 79))
        Assert.Equal({70S, 90S}, {r.FGInvVolt(7, 79), r.FGPlsPhase(7, 79)})
        Assert.Equal("384:S,384", r.SensorNameWithNo(383))
        Assert.Equal({2S, 5S}, {r.FGchsAAD, r.FGChOfADCh(1, 200)})
        Assert.Equal({1.25F, 1.5F, 0.2F}, {r.Bias(5), r(0), r(1)})
        Assert.True(r.ADLenDetUse)
        Assert.Equal(1234, r.ADLenDetDist)

        ' A 1018 file has no pulse, phase or bias rows and stores amplitudes at a tenth.
        Dim lines = strText.Split({vbCrLf, vbLf}, StringSplitOptions.None).Where(
            Function(s) Not (s.StartsWith("FG.Pls") OrElse s.StartsWith("Bias")))
        Dim old As New clsMeasurement(TestFiles.Dir, TestFiles.LogPath)
        Assert.True(old.ReadFrom(TestFiles.Reader(String.Join(vbLf, lines)), 1018))
        ' FGVolt comes back as ten times the written 0.025, while FGInvVolt keeps 70; pulse and
        ' bias fall back to False and 0.
        Assert.Equal(0.25F, old.FGVolt(7, 79))
        Assert.Equal(70S, old.FGInvVolt(7, 79))
        Assert.False(old.FGPlsON(7, 79))
        Assert.Equal(0.0F, old.Bias(5))
        Assert.Equal(1234, old.ADLenDetDist)
    End Sub

    <Fact>
    Public Sub MakeNewRecipeLaysOutTheWorkAndTheWorkRoundTrips()
        Dim w As clsWork = NewWork()
        Assert.Equal(3, w.NoOfCells)
        Assert.Equal({"001", "002", "003"}, w.CellNames.ToArray())
        ' Pitch 10 from 0 gives five lines, 0 to 40, on every channel up to 383.
        Assert.Equal({0.0, 10.0, 20.0, 30.0, 40.0}, w.LinePosByAD(383))
        Assert.Equal(5, w.NoOfLinesByAD(0))
        Assert.Equal({0.0, 4.0, 8.0}, w.LinePos(w.PtnInfoIdxOfXLine))
        ' The channels and the crossing lines have separate pattern entries.
        Assert.NotEqual(w.PtnInfoDBIDOfADCh(0), w.PtnInfoDBIDOfXLine)

        w.ExaminingLineDir = clsWork.enu1stLineDir.plusy
        w.CrossingLineDir = clsWork.enu1stLineDir.plusx
        w.GlassSize = New Drawing.Size(1500, 1800)
        w.GlassRows = 2
        w.GlassColmns = 3
        w.CellRect(1) = New Drawing.Rectangle(10, 20, 300, 400)
        w.CellRowIdx(1) = 1
        w.CellName(2) = "C,1"
        ' AddPtnInfoDB returns an ID, and PtnInfoIdxByID turns it into the index the other members
        ' take.
        Dim nID As Integer = w.AddPtnInfoDB()
        Dim nIdx As Integer = w.PtnInfoIdxByID(nID)
        w.GetDBByIdx(nIdx).AddPtnBlk()
        w.PtnPitch(nIdx, 0, 0) = 2.5
        w.NoOfRept(nIdx, 0) = 4
        w.FirstLineNo(nIdx) = 7
        ' Channel 9 then has one block of pitch 2.5 repeated 4 times: 0, 2.5, 5, 7.5 and 10,
        ' numbered 7 to 11 from FirstLineNo.
        w.PtnInfoDBIDOfADCh(9) = nID
        Dim strText As String = TestFiles.Write(Function(sw) w.WriteTo(sw))

        Dim r As New clsWork(TestFiles.Dir, TestFiles.LogPath)
        Assert.True(r.ReadFrom(TestFiles.Reader(strText), 1026))
        ' Writing the read work again gives identical text.
        Assert.Equal(strText, TestFiles.Write(Function(sw) r.WriteTo(sw)))
        Assert.Equal(clsWork.enu1stLineDir.plusy, r.ExaminingLineDir)
        Assert.Equal(New Drawing.Rectangle(10, 20, 300, 400), r.CellRect(1))
        Assert.Equal("C,1", r.CellName(2))
        Assert.Equal({0.0, 2.5, 5.0, 7.5, 10.0}, r.LinePosByAD(9))
        Assert.Equal({7, 8, 9, 10, 11}, r.GlbLineNoByAD(9))
        Assert.Equal(3, r.NoOfCrosLines)
    End Sub

    <Fact>
    Public Sub PatternBlockAndPitchEditsRecomputeTheLines()
        Dim w As clsWork = NewWork()
        Dim nRaised As Integer = 0
        AddHandler w.OnNoOfLinesChanged, Sub() nRaised += 1
        Dim nID As Integer = w.AddPtnInfoDB()
        Dim nIdx As Integer = w.PtnInfoIdxByID(nID)
        ' Giving channel 4 the new pattern raises the event once.
        w.PtnInfoDBIDOfADCh(4) = nID
        Assert.Equal(1, nRaised)
        Dim db As clsWork.clsPatternInfoDB = w.GetDBByIdx(nIdx)
        ' A new pattern entry has only its line at 0.
        Assert.Equal({0.0}, db.LinePos)

        db.AddPtnBlk()
        db.AddPtnPitch(0)
        db.PtnPitch(0, 0) = 10
        db.PtnPitch(0, 1) = 20
        db.PtnItvl(0, 1) = 2
        db.NoOfRept(0) = 3
        db.AddPtnBlk()
        db.PtnPitch(1, 0) = 5
        w.NoOfRept(nIdx, 1) = 2
        w.FirstLineNo(nIdx) = 100
        Assert.Equal(2, nRaised)
        ' Block 0 repeats pitches 10 and 20 three times: 0, 10, 30, 40, 60, 70, 90. Block 1 adds 5
        ' twice: 95, 100. The interval of 2 after pitch 20 skips a number: 101 to 103, 104 to 106,
        ' 107 to 109.
        Assert.Equal({0.0, 10, 30, 40, 60, 70, 90, 95, 100}, w.LinePosByAD(4))
        Assert.Equal({100, 101, 103, 104, 106, 107, 109, 110, 111}, w.GlbLineNoByAD(4))
        Assert.Equal(9, w.NoOfLinesByAD(4))
        Assert.Equal(100.0, w.InspLenByAD(4))

        ' A new first block of one step of 7 shifts every line; deleting it restores them.
        db.InsPtnBlk(0)
        db.PtnPitch(0, 0) = 7
        db.NoOfRept(0) = 1
        ' A first step of 7 is added, and every earlier position moves up by 7; only one more
        ' number is added, so the numbering spreads from 102 onward.
        Assert.Equal({0.0, 7, 17, 37, 47, 67, 77, 97, 102, 107}, db.LinePos)
        Assert.Equal({100, 101, 102, 104, 105, 107, 108, 110, 111, 112}, db.GlbLineNo)
        db.DelPtnBlk(0)
        Assert.Equal(100.0, w.InspLenByAD(4))

        ' Pitch 20 (interval 2) out, a pitch of 0 in before 10.
        db.DelPtnPitch(0, 1)
        ' Without pitch 20, block 0 steps 10 three times to 30, and block 1 adds 35 and 40, with
        ' no numbers skipped.
        Assert.Equal({0.0, 10, 20, 30, 35, 40}, db.LinePos)
        Assert.Equal({100, 101, 102, 103, 104, 105}, db.GlbLineNo)
        db.InsPtnPitch(0, 0)
        ' A pitch of 0 puts two lines at each of 0, 10 and 20, so there are 9 lines.
        Assert.Equal({0.0, 0, 10, 10, 20, 20, 30, 35, 40}, db.LinePos)
        Assert.Equal(9, db.NoOfLines)

        ' The last block and the last pitch of a block stay.
        db.DelPtnBlk(1)
        db.DelPtnBlk(0)
        Assert.Equal(1S, db.NoOfPtnBlks)
        db.DelPtnPitch(0, 0)
        ' The second delete is refused, so one pitch remains.
        db.DelPtnPitch(0, 0)
        Assert.Equal(1, db.NoOfPitchs(0))

        ' Pitches move lines without raising the event.
        w.PtnPitch(nIdx, 0, 0) = 3
        Assert.Equal(2, nRaised)
        ' Block 1 was deleted and block 0, with its 3 repeats, stayed, so pitch 3 gives 3 * 3 = 9.
        Assert.Equal(9.0, w.InspLenByAD(4))
    End Sub

    <Fact>
    Public Sub LineLookups()
        Dim w As clsWork = NewWork()
        ' Nearest line: ties go to the upper line, beyond the ends to the end lines.
        Assert.Equal({1, 2, 2, 0, 4}, {w.GetNearestLineNoByAD(0, 14), w.GetNearestLineNoByAD(0, 15),
                     w.GetNearestLineNoByAD(0, 16), w.GetNearestLineNoByAD(0, -3), w.GetNearestLineNoByAD(0, 100)})

        w.FirstLineNo(0) = 100
        w.PtnItvl(0, 0, 0) = 2
        ' An interval of 2 makes the numbers step by 2 from FirstLineNo 100.
        Assert.Equal({100, 102, 104, 106, 108}, w.GlbLineNoByAD(0))
        Assert.Equal(106, w.CellLineNo2GlbLineNoByAD(0, 3))
        Assert.Equal(108, w.CellLineNo2GlbLineNo(0, 7))
        Assert.Equal(3, w.GlbLineNo2CellLineNoByAD(0, 106))
        ' 105 falls between two numbered lines and gives a negative result.
        Assert.True(w.GlbLineNo2CellLineNoByAD(0, 105) < 0)
        Assert.Equal(104, w.GetNearestGlbLineNoByAD(0, 15))

        Dim nX As Integer = w.PtnInfoIdxOfXLine
        w.FirstLineNo(nX) = 500
        Assert.Equal(8.0, w.CrosLen)
        Assert.Equal(3, w.NoOfCrosLines)
        ' Position 5.0 is nearest the crossing line at 4.0, index 1, numbered 501.
        Assert.Equal(501, w.GetNearestXLineNo(5.0))
        Assert.Equal(501, w.XLineNo2GlbLineNo(1))
        ' Position 1.0 is nearest index 0. Ascending gives 500, and descending counts from the
        ' other end, giving 502.
        Assert.Equal(500, w.CalcXLineNo(0, 1.0, ScanDir.Ascending))
        Assert.Equal(502, w.CalcXLineNo(0, 1.0, ScanDir.Descending))
        ' The crossing lines do not count toward the examining lines' maximum.
        Assert.Equal(108, w.MaxGlbLineNo)
    End Sub

    <Fact>
    Public Sub NGPos2GlassPosFollowsLineAndScanDirections()
        Dim w As clsWork = NewWork()
        w.CellRect(1) = New Drawing.Rectangle(1000, 2000, 300, 400)
        ' Line 1 lies at 10 of 40; the NG lies at 3 of the crossing length 8.
        Dim cases = {
            (LineDir.minusx, LineDir.minusy, ScanDir.Ascending, 1010, 2003),
            (LineDir.minusx, LineDir.minusy, ScanDir.Descending, 1010, 2005),
            (LineDir.plusx, LineDir.plusy, ScanDir.Ascending, 1030, 2005),
            (LineDir.plusx, LineDir.plusy, ScanDir.Descending, 1030, 2003),
            (LineDir.minusy, LineDir.minusx, ScanDir.Ascending, 1003, 2010),
            (LineDir.minusy, LineDir.minusx, ScanDir.Descending, 1005, 2010),
            (LineDir.plusy, LineDir.plusx, ScanDir.Ascending, 1005, 2030),
            (LineDir.plusy, LineDir.plusx, ScanDir.Descending, 1003, 2030)}
        ' For a minus examining direction, x or y counts from the cell's origin (1000 + 10); for
        ' plus it counts from the far end (1000 + 40 - 10). The scan direction picks 3 or 8 - 3 =
        ' 5 on the crossing axis, and which one it picks flips with the crossing direction.
        For Each c In cases
            w.ExaminingLineDir = c.Item1
            w.CrossingLineDir = c.Item2
            Dim nPosX, nPosY As Integer
            w.NGPos2GlassPos(1, 0, 1, 3.0, c.Item3, nPosX, nPosY)
            Assert.Equal({c.Item4, c.Item5}, {nPosX, nPosY})
        Next
    End Sub

End Class
