Imports System.Linq

' Judgment (channel use, the steps in their file order) and NG positions (entries, PDS types,
' masks, start offsets, old files).
Public Class JudgmentTests

    ' A judgment bound to a new work, as clsRecipe makes it.
    Private Shared Function NewJudgment(ByVal nSensors As Short) As clsJudgment
        ' Both MakeNewRecipe calls take the same arguments, so the judgment has as many channels
        ' as the work it is given.
        Dim work As New clsWork(TestFiles.Dir, TestFiles.LogPath)
        work.MakeNewRecipe("WORK1", 2, 1, nSensors, 10, 2, 1.0, 1.0)
        Dim jdg As New clsJudgment(TestFiles.Dir, TestFiles.LogPath)
        jdg.Initialize(work)
        jdg.MakeNewRecipe("WORK1", 2, 1, nSensors, 10, 2, 1.0, 1.0)
        Return jdg
    End Function

    Private Shared Function NewNGPos(ByVal nCells As Short) As clsNGPos
        Dim ngp As New clsNGPos(TestFiles.Dir, TestFiles.LogPath)
        ngp.MakeNewRecipe("WORK1", nCells, 1, 4, 10, 2, 1.0, 1.0)
        Return ngp
    End Function

    <Fact>
    Public Sub NewJudgmentUsesTheFirstSensors()
        Dim jdg As clsJudgment = NewJudgment(3)
        ' With 3 sensors, channels 0 to 2 are in use, and channel 3 and the last channel, 383, are
        ' not.
        Assert.Equal({True, True, True, False}, {jdg(0), jdg(1), jdg(2), jdg(3)})
        Assert.False(jdg(383))
        Assert.Equal(100S, jdg.WidthLimitation(0))
        Assert.Equal(100S, jdg.WidthLimitation(383))
        Assert.Equal(1S, jdg.MergeLines)
        Assert.Equal(clsJudgment.enuJdgMode.ORNG, jdg.JdgMode)
    End Sub

    <Fact>
    Public Sub SetUseOfADChOnlySwitchesOffChannelsNoScanHolds()
        Dim jdg As clsJudgment = NewJudgment(4)
        ' The scan holds only sensors 1 and 5. Channel 1 was on and stays on; 0, 2 and 3 go off; 5
        ' was never on and stays off even though the scan holds it.
        jdg.SetUseOfADCh(TestFiles.NewScan(TestFiles.ScanDB(clsScan.enuSensorType.OS, 0, nSensors:={1S, 5S})))
        Assert.Equal({False, True, False, False, False, False},
                     {jdg(0), jdg(1), jdg(2), jdg(3), jdg(4), jdg(5)})
    End Sub

    <Fact>
    Public Sub JudgmentBlockKeepsAllStepsInOrder()
        Dim jdg As clsJudgment = NewJudgment(4)
        jdg.Median.NoOfMedian(2) = 7
        jdg.AIT.LineIntvl = 33
        jdg.WidthLimitation(1) = 55
        jdg(1) = False
        jdg.MergeLines = 3
        jdg.JdgMode = clsJudgment.enuJdgMode.LATEST
        ' A changed setting in each step whose block is read by a ReadFrom of its own.
        jdg.Approx.Used = True : jdg.Approx(383) = 4 : jdg.Approx.SgmntWidth = 250
        jdg.ELFDfrnc.Used = True : jdg.ELFDfrnc.DfrncSpan(383) = 7
        jdg.LooseCntct.Used = True : jdg.LooseCntct.ChangeTh = 5 : jdg.LooseCntct(1) = 9
        jdg.FalseRmvByLH.Used = True : jdg.FalseRmvByLH.ChangeTh = 2.25F : jdg.FalseRmvByLH.WidthLimit = 77
        jdg.SpikeFalseRmv.Used = True : jdg.SpikeFalseRmv.WidthTh = 33 : jdg.SpikeFalseRmv.WidthLevel = 44
        jdg.FalseRmvCRA.Used = True
        jdg.AIT.Used = True
        Dim strText As String = TestFiles.Write(Function(sw) jdg.WriteTo(sw))

        Dim work As New clsWork(TestFiles.Dir, TestFiles.LogPath)
        work.MakeNewRecipe("WORK1", 2, 1, 4, 10, 2, 1.0, 1.0)
        Dim read As New clsJudgment(TestFiles.Dir, TestFiles.LogPath)
        read.Initialize(work)
        ' A fresh judgment, bound to its own work of the same layout, reads the written text.
        Assert.True(read.ReadFrom(TestFiles.Reader(strText), 1026))
        Assert.Equal(7, read.Median.NoOfMedian(2))
        Assert.Equal(33, read.AIT.LineIntvl)
        Assert.True(read.AIT.Used)
        Assert.All({read.Approx.Used, read.ELFDfrnc.Used, read.LooseCntct.Used, read.FalseRmvByLH.Used, read.SpikeFalseRmv.Used, read.FalseRmvCRA.Used}, Sub(b) Assert.True(b))
        Assert.Equal({4, 250, 7, 9, 77, 44}, {CInt(read.Approx(383)), CInt(read.Approx.SgmntWidth), CInt(read.ELFDfrnc.DfrncSpan(383)),
                     CInt(read.LooseCntct(1)), CInt(read.FalseRmvByLH.WidthLimit), CInt(read.SpikeFalseRmv.WidthLevel)})
        Assert.Equal(55S, read.WidthLimitation(1))
        ' Channel 1, switched off before the write, reads back off, while 0 and 2 stay on.
        Assert.Equal({True, False, True}, {read(0), read(1), read(2)})
        Assert.Equal(3S, read.MergeLines)
        Assert.Equal(clsJudgment.enuJdgMode.LATEST, read.JdgMode)
        ' Writing the read judgment again gives identical text, so no setting is lost or
        ' reordered.
        Assert.Equal(strText, TestFiles.Write(Function(sw) read.WriteTo(sw)))
    End Sub

    <Fact>
    Public Sub PDSMasksMergeCutAndSplit()
        Dim ngp As clsNGPos = NewNGPos(2)
        ngp.MaskON(New clsNGPos.clsPDSMask(10, 20))
        ngp.MaskON(New clsNGPos.clsPDSMask(30, 40))
        ' The third mask is given end first, yet it still covers 15 to 35 and joins the two ranges
        ' into one.
        ngp.MaskON(New clsNGPos.clsPDSMask(35, 15))
        Assert.Equal({"10-40"}, Ranges(ngp))

        ' The hole includes both of its ends: 20 to 25 goes, leaving 10-19 and 26-40.
        ngp.MaskOFF(New clsNGPos.clsPDSMask(20, 25))
        Assert.Equal({"10-19", "26-40"}, Ranges(ngp))
        ' 35 to 50 trims the upper range to 26-34, and 0 to 11 trims the lower one to 12-19.
        ngp.MaskOFF(New clsNGPos.clsPDSMask(35, 50))
        ngp.MaskOFF(New clsNGPos.clsPDSMask(0, 11))
        Assert.Equal({"12-19", "26-34"}, Ranges(ngp))

        Assert.Equal({False, True, True, False, True, True, False},
            {ngp.IsInMask(11), ngp.IsInMask(12), ngp.IsInMask(19), ngp.IsInMask(20),
             ngp.IsInMask(26), ngp.IsInMask(34), ngp.IsInMask(35)})
    End Sub

    Private Shared Function Ranges(ByVal ngp As clsNGPos) As String()
        ' Each mask is written as "begin-end", in the list's own order.
        Return ngp.PDSMasks.Cast(Of clsNGPos.clsPDSMask)().Select(Function(m) m.BgnLine & "-" & m.EndLine).ToArray()
    End Function

    <Fact>
    Public Sub PDSTypesKeepIDsUniqueAndInUseTypesStay()
        Dim ngp As clsNGPos = NewNGPos(2)
        Assert.Equal("Standard", ngp.PDSTypeNameByID(0))
        ' ID 0 is taken by "Standard", so a second type with ID 0 is refused.
        Assert.False(ngp.AddPDSType(0, "Other", 2))
        Assert.True(ngp.AddPDSType(4, "B", 3))
        Assert.True(ngp.AddPDSType(1, "A", 2))
        ' The ID list is sorted even though 4 was added before 1, and NewTypeID is one past the
        ' largest ID.
        Assert.Equal({0, 1, 4}, ngp.PDSTypeIDList)
        Assert.Equal(5, ngp.NewTypeID)
        Assert.Equal(3S, ngp.NoOfDetect(4))
        ' An ID no type has gives 0.
        Assert.Equal(0S, ngp.NoOfDetect(9))

        Assert.False(ngp.DelPDSType(0))
        ngp.NGPosDB(2).PDSTypeID = 4
        ' Type 0 can never be deleted; type 4 cannot be deleted while entry 2 uses it, but can
        ' once entry 2 moves to type 1.
        Assert.False(ngp.DelPDSType(4))
        ngp.NGPosDB(2).PDSTypeID = 1
        Assert.True(ngp.DelPDSType(4))
        Assert.False(ngp.DelPDSType(4))
        ' With 4 gone, the largest ID is 1, so NewTypeID is 2.
        Assert.Equal(2, ngp.NewTypeID)
    End Sub

    <Fact>
    Public Sub NGPosEntriesOffsetsAndRoundTrip()
        Dim ngp As clsNGPos = NewNGPos(3)
        ' The entry count starts at the 4 sensors given to MakeNewRecipe. Lowering it to 3 drops
        ' sensor 3, so IdxBySenNo gives -1 for it.
        Assert.Equal(4S, ngp.NoOfPosDB)
        Assert.True(ngp.IsNGPosSensor(3))
        ngp.NoOfPosDB = 3
        Assert.False(ngp.IsNGPosSensor(3))
        Assert.Equal(2S, ngp.IdxBySenNo(2))
        Assert.Equal(-1S, ngp.IdxBySenNo(3))
        ' An index past the 3 entries gives a MaxSpan of 0.
        Assert.Equal({400, 2500, 0}, {ngp.MaxSpan(1, 1), ngp.MaxSpan(1, 2), ngp.MaxSpan(3, 2)})

        Dim db As clsNGPos.clsNGPosDB = ngp.NGPosDB(1)
        db.AvrgSpan = 10
        ' Span 10 over pitch 4 is 2.5, which gives 3.
        Assert.Equal(3, db.NoOfAvrg(4))
        db.AvrgSpan = 30
        Assert.Equal(2, db.DblPower)
        db.DblPower = 3
        db.NoOfTimes = 2
        db.MvAvUsed = True

        ngp.StartOffset(2, 1) = 500
        ' Cell 2's offset survives the move to 12 cells, and the new cell 11 starts at 0.
        ngp.ModifyNoOfCells(12)
        Assert.Equal({500, 0}, {ngp.StartOffset(2, 1), ngp.StartOffset(11, 0)})
        ngp.StartOffset(11, 1) = 700
        ' The type name holds a comma, which must come back whole.
        ngp.AddPDSType(1, "A,1", 2)
        ngp.MaskON(New clsNGPos.clsPDSMask(10, 20))

        Dim strText As String = TestFiles.Write(Function(sw) ngp.WriteTo(sw))
        Dim read As New clsNGPos(TestFiles.Dir, TestFiles.LogPath)
        Assert.True(read.ReadFrom(TestFiles.Reader(strText), 1026))
        Assert.Equal(3S, read.NoOfPosDB)
        Assert.Equal({500, 700}, {read.StartOffset(2, 1), read.StartOffset(11, 1)})
        With read.NGPosDB(1)
            Assert.Equal({30, 2, 3}, {CInt(.AvrgSpan), .NoOfTimes, .DblPower})
            Assert.True(.MvAvUsed)
        End With
        Assert.Equal({0, 1}, read.PDSTypeIDList)
        Assert.Equal("A,1", read.PDSTypeNameByID(1))
        Assert.Equal({"10-20"}, Ranges(read))
        ' Writing the read copy again gives identical text.
        Assert.Equal(strText, TestFiles.Write(Function(sw) read.WriteTo(sw)))
    End Sub

    <Fact>
    Public Sub OldFileTakesMovingAverageFromMvAvg()
        Dim ngp As clsNGPos = NewNGPos(2)
        ' The old text is a current write with every "MvAv," line removed, split on either CRLF or
        ' LF.
        Dim strOld As String = String.Join(vbCrLf,
            TestFiles.Write(Function(sw) ngp.WriteTo(sw)).Split({vbCrLf, vbLf}, StringSplitOptions.None) _
                .Where(Function(l) Not l.StartsWith("MvAv,")))
        Dim mvAvg As New clsMvAvg(TestFiles.Dir, TestFiles.LogPath)
        mvAvg.MakeNewRecipe("WORK1", 2, 1, 4, 10, 2, 1.0, 1.0)
        mvAvg(1) = True
        mvAvg.AvrgSpan(1) = 12
        mvAvg.NoOfTimes(1) = 3

        Dim read As New clsNGPos(TestFiles.Dir, TestFiles.LogPath)
        Assert.True(read.ReadFrom(TestFiles.Reader(strOld), 1024))
        ' Given 1025, CopyOldVal takes nothing, so AvrgSpan stays at 1. Given 1024, it copies
        ' channel 1 of mvAvg into entry 1, while entry 0, off in mvAvg, stays off.
        read.CopyOldVal(1025, mvAvg)
        Assert.Equal(1.0F, read.NGPosDB(1).AvrgSpan)
        read.CopyOldVal(1024, mvAvg)
        With read.NGPosDB(1)
            Assert.True(.MvAvUsed)
            Assert.Equal(12.0F, .AvrgSpan)
            Assert.Equal(3, .NoOfTimes)
        End With
        Assert.False(read.NGPosDB(0).MvAvUsed)
    End Sub

End Class
