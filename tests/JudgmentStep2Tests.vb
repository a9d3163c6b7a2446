' Judgment steps, second half: step settings (defaults while a part is not valid, write and read),
' AIT margins, dual AND pairs, and files older than a step.
Public Class JudgmentStep2Tests

    Private Shared ReadOnly Dir As String = TestFiles.Dir
    Private Shared ReadOnly Log As String = TestFiles.LogPath

    Private Shared Sub MakeNew(ByVal part As clsRecipeBase)
        part.MakeNewRecipe("WORK1", 2, 1, 2, 10, 2, 1.0, 1.0)
    End Sub

    ' Writes part, reads the text into fresh and checks that the read took every line written.
    Private Shared Function RoundTrip(Of T As clsRecipeBase)(ByVal part As T, ByVal fresh As T) As T
        Dim tfp As IO.StringReader = TestFiles.Reader(TestFiles.Write(Function(sw) part.WriteTo(sw)))
        Assert.True(fresh.ReadFrom(tfp, 1026))
        Assert.Equal(-1, tfp.Peek())
        Return fresh
    End Function

    <Fact>
    Public Sub SingleValueStepsReadDefaultsWhileInvalidAndRoundTrip()
        ' Each part is set while not valid (dropped or hidden), read, then made new: the values read
        ' before must be the new recipe's defaults. Then changed values survive a write and a read.
        Dim est As New clsElimSameTime(Dir, Log)
        est.Used = True : est.RateOfTh = 0.75F : est.NoOfADs = 9 : est.MaxNoOfDfcts = 99
        Dim fRate As Single = est.RateOfTh, nMax As Integer = est.MaxNoOfDfcts
        Assert.False(est.Used) : Assert.Equal(3, est.NoOfADs)
        MakeNew(est)
        Assert.Equal(fRate, est.RateOfTh) : Assert.Equal(nMax, est.MaxNoOfDfcts) : Assert.NotEqual(99, nMax)
        est.Used = True : est.RateOfTh = 0.75F : est.NoOfADs = 9 : est.MaxNoOfDfcts = 99
        est = RoundTrip(est, New clsElimSameTime(Dir, Log))
        Assert.True(est.Used) : Assert.Equal(0.75F, est.RateOfTh) : Assert.Equal(9, est.NoOfADs) : Assert.Equal(99, est.MaxNoOfDfcts)

        Dim es As New clsElimStep(Dir, Log)
        es.Used = True : es.Thresh = 0.5F : es.Range = 7
        Assert.False(es.Used) : Assert.Equal(0.1F, es.Thresh) : Assert.Equal(10000, es.Range)
        MakeNew(es)
        Assert.Equal(0.1F, es.Thresh) : Assert.Equal(10000, es.Range)
        es.Used = True : es.Thresh = 0.5F : es.Range = 7
        es = RoundTrip(es, New clsElimStep(Dir, Log))
        Assert.True(es.Used) : Assert.Equal(0.5F, es.Thresh) : Assert.Equal(7, es.Range)

        Dim er As New clsElimRedundant(Dir, Log)
        er.Used = True : er.Interval = 5 : er.Range = 6
        Assert.False(er.Used) : Assert.Equal(24000, er.Interval) : Assert.Equal(1000, er.Range)
        MakeNew(er)
        Assert.Equal(24000, er.Interval) : Assert.Equal(1000, er.Range)
        er.Used = True : er.Interval = 5 : er.Range = 6
        er = RoundTrip(er, New clsElimRedundant(Dir, Log))
        Assert.True(er.Used) : Assert.Equal(5, er.Interval) : Assert.Equal(6, er.Range)

        Dim lh As New clsFalseRmvByLH(Dir, Log)
        lh.Used = True : lh.ChangeTh = 2.25F : lh.WidthLimit = 77
        Dim fTh As Single = lh.ChangeTh, nLimit As Integer = lh.WidthLimit
        Assert.False(lh.Used)
        MakeNew(lh)
        Assert.Equal(fTh, lh.ChangeTh) : Assert.Equal(nLimit, lh.WidthLimit) : Assert.NotEqual(77, nLimit)
        lh.Used = True : lh.ChangeTh = 2.25F : lh.WidthLimit = 77
        lh = RoundTrip(lh, New clsFalseRmvByLH(Dir, Log))
        Assert.True(lh.Used) : Assert.Equal(2.25F, lh.ChangeTh) : Assert.Equal(77, lh.WidthLimit)

        Dim cra As New clsFalseRmvCRA(Dir, Log)
        cra.Used = True
        Assert.False(cra.Used)
        MakeNew(cra)
        Assert.False(cra.Used)
        cra.Used = True
        Assert.True(RoundTrip(cra, New clsFalseRmvCRA(Dir, Log)).Used)

        Dim sp As New clsSpikeFalseRmv(Dir, Log)
        sp.Used = True : sp.WidthTh = 33 : sp.WidthLevel = 44
        Dim nWidth As Integer = sp.WidthTh, nLevel As Integer = sp.WidthLevel
        Assert.False(sp.Used)
        MakeNew(sp)
        Assert.Equal(nWidth, sp.WidthTh) : Assert.Equal(nLevel, sp.WidthLevel) : Assert.NotEqual(33, nWidth)
        sp.Used = True : sp.WidthTh = 33 : sp.WidthLevel = 44
        sp = RoundTrip(sp, New clsSpikeFalseRmv(Dir, Log))
        Assert.True(sp.Used) : Assert.Equal(33, sp.WidthTh) : Assert.Equal(44, sp.WidthLevel)

        Dim lc As New clsLooseCntct(Dir, Log)
        lc.Used = True : lc.ChangeTh = 5 : lc(0) = 8 : lc(1) = 9
        Assert.False(lc.Used) : Assert.Equal(20, lc.ChangeTh) : Assert.Equal(1, lc(0)) : Assert.Equal(2, lc(1))
        MakeNew(lc)
        Assert.Equal(20, lc.ChangeTh) : Assert.Equal(1, lc(0)) : Assert.Equal(2, lc(1))
        lc.Used = True : lc.ChangeTh = 5 : lc(0) = 8 : lc(1) = 9
        lc = RoundTrip(lc, New clsLooseCntct(Dir, Log))
        Assert.True(lc.Used) : Assert.Equal(5, lc.ChangeTh) : Assert.Equal(8, lc(0)) : Assert.Equal(9, lc(1))

        ' AIT's Used reads the stored flag once the part is valid.
        Dim ait As New clsAIT(Dir, Log)
        ait.Used = True : ait.LineIntvl = 40 : ait.LineMargin = 20 : ait.RateMargin = 30
        Dim nIntvl As Integer = ait.LineIntvl, nLine As Integer = ait.LineMargin, nRate As Integer = ait.RateMargin
        Assert.False(ait.Used)
        MakeNew(ait)
        Assert.Equal(nIntvl, ait.LineIntvl) : Assert.Equal(nLine, ait.LineMargin) : Assert.Equal(nRate, ait.RateMargin)
        Assert.NotEqual(40, nIntvl)
        ait.Used = True : ait.LineIntvl = 40 : ait.LineMargin = 20 : ait.RateMargin = 30
        Assert.True(ait.Used)
        ait = RoundTrip(ait, New clsAIT(Dir, Log))
        Assert.True(ait.Used) : Assert.Equal(40, ait.LineIntvl) : Assert.Equal(20, ait.LineMargin) : Assert.Equal(30, ait.RateMargin)
    End Sub

    <Fact>
    Public Sub PerChannelStepsReadDefaultsWhileInvalidAndRoundTrip()
        ' Channel 383 is the last of the 6 lines of 64.
        Dim sp As New clsSmartPtn(Dir, Log)
        sp(383) = True
        Assert.False(sp(383))
        MakeNew(sp)
        Assert.False(sp(383))
        sp(0) = True : sp(383) = True
        sp = RoundTrip(sp, New clsSmartPtn(Dir, Log))
        Assert.True(sp(0)) : Assert.False(sp(1)) : Assert.True(sp(383))

        Dim ap As New clsApprox(Dir, Log)
        ap.Used = True : ap(383) = 4 : ap.CurveDgr = 5 : ap.SgmntWidth = 250 : ap.StartSgmnt = 2
        Dim nWidth As Integer = ap.SgmntWidth, nStart As Integer = ap.StartSgmnt
        Assert.False(ap.Used) : Assert.Equal(1S, ap(383)) : Assert.Equal(clsApprox.enuLineSigWay.SecondMax, ap.LineSigWay(383))
        Assert.Equal(7S, ap.CurveDgr) : Assert.Equal(30S, ap.OverrupRate) : Assert.Equal(3S, ap.NoOfSgmnts)
        MakeNew(ap)
        Assert.Equal(1S, ap(383)) : Assert.Equal(clsApprox.enuLineSigWay.SecondMax, ap.LineSigWay(383))
        Assert.Equal(7S, ap.CurveDgr) : Assert.Equal(nWidth, ap.SgmntWidth) : Assert.Equal(nStart, ap.StartSgmnt)
        ap.Used = True : ap(133) = 4 : ap.LineSigWay(383) = clsApprox.enuLineSigWay.AbsMinMax
        ap.CurveDgr = 5 : ap.OverrupRate = 20 : ap.NoOfSgmnts = 4 : ap.SgmntWidth = 250 : ap.StartSgmnt = 2
        ap = RoundTrip(ap, New clsApprox(Dir, Log))
        Assert.True(ap.Used) : Assert.Equal(4S, ap(133)) : Assert.Equal(1S, ap(134))
        Assert.Equal(clsApprox.enuLineSigWay.AbsMinMax, ap.LineSigWay(383))
        Assert.Equal(clsApprox.enuLineSigWay.SecondMax, ap.LineSigWay(0))
        Assert.Equal(5S, ap.CurveDgr) : Assert.Equal(20S, ap.OverrupRate) : Assert.Equal(4S, ap.NoOfSgmnts)
        Assert.Equal(250, ap.SgmntWidth) : Assert.Equal(2, ap.StartSgmnt)

        Dim ct As New clsCalcTh(Dir, Log)
        ct(383) = True
        Assert.False(ct(383)) : Assert.Equal(clsCalcTh.enuBase.Majority, ct.Base(383))
        Assert.Equal(50, ct.Gain(383, 1)) : Assert.Equal(1000, ct.UpperLimit(383, 1)) : Assert.Equal(300, ct.LowerLimit(383, 1))
        MakeNew(ct)
        Assert.False(ct(383)) : Assert.Equal(clsCalcTh.enuBase.Majority, ct.Base(383))
        Assert.Equal(50, ct.Gain(383, 1)) : Assert.Equal(1000, ct.UpperLimit(383, 1)) : Assert.Equal(300, ct.LowerLimit(383, 1))
        ct(383) = True : ct.Base(10) = clsCalcTh.enuBase.Minority
        ct.Gain(383, 1) = 70 : ct.UpperLimit(0, 0) = 900 : ct.LowerLimit(200, 1) = 200
        ct = RoundTrip(ct, New clsCalcTh(Dir, Log))
        Assert.True(ct(383)) : Assert.False(ct(382)) : Assert.Equal(clsCalcTh.enuBase.Minority, ct.Base(10))
        Assert.Equal(70, ct.Gain(383, 1)) : Assert.Equal(50, ct.Gain(383, 0))
        Assert.Equal(900, ct.UpperLimit(0, 0)) : Assert.Equal(200, ct.LowerLimit(200, 1)) : Assert.Equal(300, ct.LowerLimit(200, 0))
    End Sub

    <Fact>
    Public Sub AITMarginsFollowIntervalAndRate()
        Dim ait As New clsAIT(Dir, Log)
        MakeNew(ait)
        ait.LineIntvl = 25 : ait.LineMargin = 10
        Assert.Equal(3, ait.LineMarginLine)     ' 2.5 rounds away from zero
        ait.LineIntvl = 24
        Assert.Equal(2, ait.LineMarginLine)     ' 2.4
        ait.RateMargin = 5
        Assert.Equal(0.1F, ait.RateMarginVlt(-2.0F), 5)
        Assert.Equal(0.15F, ait(3.0F), 5)
    End Sub

    <Fact>
    Public Sub DualAndPairsAddFindDeleteAndRoundTrip()
        Dim da As New clsDualAnd(Dir, Log)
        MakeNew(da)
        Dim bUsed As Boolean, n1 As Short, n2 As Short
        Assert.True(da.AddNewItem(True, 5, 2))
        Assert.False(da.AddNewItem(False, 2, 5))       ' the same pair in the other order
        Assert.True(da.AddNewItem(False, 1, 9))
        Assert.Equal(2, da.Count)
        Assert.True(da.GetItem(1, bUsed, n1, n2))
        Assert.True(bUsed) : Assert.Equal(2S, n1) : Assert.Equal(5S, n2)
        Assert.False(da.GetItem(2, bUsed, n1, n2))

        Dim read As clsDualAnd = RoundTrip(da, New clsDualAnd(Dir, Log))
        Assert.Equal(2, read.Count)
        Assert.True(read.GetItem(0, bUsed, n1, n2))
        Assert.False(bUsed) : Assert.Equal(1S, n1) : Assert.Equal(9S, n2)
        Assert.True(read.Used(1)) : Assert.Equal(5S, read.SensorNo(1, 1))

        Assert.True(read.DelItem(5, 2))
        Assert.False(read.DelItem(2, 5))
        Assert.Equal(1, read.Count)
        Assert.Equal(1S, read.SensorNo(0, 0))
    End Sub

    <Fact>
    Public Sub OlderFilesLeaveElimStepAndAITAtDefaults()
        ' ElimStep came with version 1004: a 1003 file has no ElimStep lines, none are read.
        Dim es As New clsElimStep(Dir, Log)
        MakeNew(es)
        es.Used = True : es.Thresh = 0.5F : es.Range = 7
        Dim tfp As IO.StringReader = TestFiles.Reader(TestFiles.Write(Function(sw) es.WriteTo(sw)))
        Dim fresh As New clsElimStep(Dir, Log)
        Assert.True(fresh.ReadFrom(tfp, 1003))
        Assert.False(fresh.Used) : Assert.Equal(0.1F, fresh.Thresh) : Assert.Equal(10000, fresh.Range)
        Assert.Equal("=ElimStep=", tfp.ReadLine())

        ' AIT came with version 1025: a 1024 file resets the step to its defaults.
        Dim ait As New clsAIT(Dir, Log)
        MakeNew(ait)
        Dim nIntvl As Integer = ait.LineIntvl, nLine As Integer = ait.LineMargin, nRate As Integer = ait.RateMargin
        ait.Used = True : ait.LineIntvl = 40 : ait.LineMargin = 20 : ait.RateMargin = 30
        tfp = TestFiles.Reader(TestFiles.Write(Function(sw) ait.WriteTo(sw)))
        Assert.True(ait.ReadFrom(tfp, 1024))
        Assert.False(ait.Used) : Assert.Equal(nIntvl, ait.LineIntvl) : Assert.Equal(nLine, ait.LineMargin) : Assert.Equal(nRate, ait.RateMargin)
        Assert.Equal("""=Merge4AIT=""", tfp.ReadLine())
    End Sub

End Class
