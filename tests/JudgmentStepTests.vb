' Judgment step settings: Gaussian kernels, averaging counts, digital filter, AIT margins, dual AND
' pairs, and files older than a step.
Imports System.Linq

Public Class JudgmentStepTests

    <Fact>
    Public Sub GaussianKernelsAndTheirCaches()
        ' CalcGaussian replaces dK with a new kernel, so it may start as Nothing.
        Dim dK() As Double = Nothing
        ' span 10 / pitch 2 * coef 1 = 5 taps, symmetric around the largest centre tap, sum near 1.
        clsHEF.CalcGaussian(dK, 10, 2, 1)
        Assert.Equal(5, dK.Length)
        Assert.Equal(dK(0), dK(4))
        Assert.True(dK(2) > dK(1) AndAlso dK(1) > dK(0))
        ' The sum is compared to two decimal places.
        Assert.Equal(1.0, dK.Sum(), 2)
        clsHEF.CalcGaussian(dK, 12, 2, 1)     ' 6: even widths become odd
        Assert.Equal(7, dK.Length)
        clsHEF.CalcGaussian(dK, 2, 2, 1)      ' 1: at least 3 taps
        Assert.Equal(3, dK.Length)

        ' Every parameter change recomputes; Gaussian and GaussianS keep separate caches.
        Dim hef As New clsHEF(TestFiles.Dir, TestFiles.LogPath)
        ' mv has a cache of its own and is run through the same sequence, to show that it matches
        ' hef's lengths.
        Dim mv As New clsMvAvg(TestFiles.Dir, TestFiles.LogPath)
        ' One argument changes at a time: span 10 over pitch 2 gives 5 taps; span 14 over pitch 2
        ' gives 7; pitch 1 gives 14, made odd to 15; coef 0.5 brings 14 back to 7. A cache keyed
        ' on only some arguments would return a stale length.
        Assert.Equal(5, hef.Gaussian(10, 2, 1).Length)
        Assert.Equal(7, hef.GaussianS(14, 2, 1).Length)
        Assert.Equal(7, hef.Gaussian(14, 2, 1).Length)
        Assert.Equal(15, hef.Gaussian(14, 1, 1).Length)
        Assert.Equal(7, hef.Gaussian(14, 1, 0.5F).Length)
        Assert.Equal(7, hef.GaussianS(14, 2, 1).Length)
        Assert.Equal(5, mv.Gaussian(10, 2, 1).Length)
        Assert.Equal(7, mv.Gaussian(14, 2, 1).Length)
        Assert.Equal(15, mv.Gaussian(14, 1, 1).Length)
        Assert.Equal(7, mv.Gaussian(14, 1, 0.5F).Length)

        ' The returned kernel is a copy, and a clone's kernel leaves the original's cache right.
        Dim dCopy() As Double = hef.Gaussian(10, 2, 1)
        ' Zeroing the centre tap of the returned array must not reach the next call's result.
        dCopy(2) = 0
        Assert.NotEqual(0.0, hef.Gaussian(10, 2, 1)(2))
        Dim cln As clsHEF = hef.Clone()
        ' Span 12 over pitch 2 is 6 taps, made odd to 7, on the clone and then on the original.
        Assert.Equal(7, cln.Gaussian(12, 2, 1).Length)
        Assert.Equal(7, hef.Gaussian(12, 2, 1).Length)
    End Sub

    <Fact>
    Public Sub AveragingCounts()
        Dim mv As New clsMvAvg(TestFiles.Dir, TestFiles.LogPath)
        Dim dev As New clsMvDev(TestFiles.Dir, TestFiles.LogPath)
        TestFiles.MakeNew(mv)
        TestFiles.MakeNew(dev)
        mv.AvrgSpan(0) = 10
        dev.DevSpan(0) = 5
        Assert.Equal(3, mv.NoOfAvrg(0, 4))      ' 2.5 rounds away from zero
        ' DevSpan 5 over pitch 2 is also 2.5 and also gives 3.
        Assert.Equal(3, dev.NoOfDev(0, 2))
        mv.AvrgSpan(0) = 30
        ' 15; 10 raised to 11; 6 raised to 7; an order outside mfDiv gives 1
        Assert.Equal({15, 11, 7, 1, 1}, {mv.NoOfAvrg2(0, 0, 2), mv.NoOfAvrg2(0, 1, 2), mv.NoOfAvrg2(0, 2, 2), mv.NoOfAvrg2(0, 3, 2), mv.NoOfAvrg2(0, -1, 2)})

        Dim dfr As New clsDfrnc(TestFiles.Dir, TestFiles.LogPath)
        TestFiles.MakeNew(dfr)
        ' A new recipe reports 1; once NoOfTimes(0) becomes 3 it reports 3, following the largest
        ' NoOfTimes set.
        Assert.Equal(1S, dfr.MaxNoOfTimes)
        dfr.Span(0, 1) = 50
        dfr.Span(0, 2) = 200
        ' Only the first NoOfTimes spans count. With 2, spans 0 and 1 give a maximum of 100 (span
        ' 0 as MakeNew left it) and a minimum of 50. With 3, span 2's 200 becomes the maximum.
        dfr.NoOfTimes(0) = 2
        Assert.Equal({100.0F, 50.0F}, {dfr.MaxSpan(0), dfr.MinSpan(0)})
        dfr.NoOfTimes(0) = 3
        Assert.Equal({200.0F, 50.0F}, {dfr.MaxSpan(0), dfr.MinSpan(0)})
        ' With NoOfTimes 0 no span counts, and the results are the starting values: 0 for the
        ' maximum and 1000000 for the minimum.
        dfr.NoOfTimes(5) = 0
        Assert.Equal({0.0F, 1000000.0F}, {dfr.MaxSpan(5), dfr.MinSpan(5)})
        Assert.Equal(3S, dfr.MaxNoOfTimes)
    End Sub

    <Fact>
    Public Sub FilterSettingsRoundAndRoundTrip()
        Dim flt As New clsDgtlFilter(TestFiles.Dir, TestFiles.LogPath)
        TestFiles.MakeNew(flt)
        Assert.Equal(11, flt.FilterLength(0, 0))
        ' An even length of 10 reads back as 11, while 13 is kept.
        flt.FilterLength(0, 0) = 10
        flt.FilterLength(0, 1) = 13
        Assert.Equal({11, 13}, {flt.FilterLength(0, 0), flt.FilterLength(0, 1)})
        ' 3 reads back as 4 and 7 as 6, while 4 is kept.
        flt.NoOfPower(0, 0) = 3
        flt.NoOfPower(0, 1) = 7
        flt.NoOfPower(0, 2) = 4
        Assert.Equal({4, 6, 4}, {flt.NoOfPower(0, 0), flt.NoOfPower(0, 1), flt.NoOfPower(0, 2)})

        ' Channel 383 is the last index below cnADChsMax of 384, so the write and read must cover
        ' the whole channel range.
        flt(383, 2) = clsDgtlFilter.enuFilter.Median
        flt.Window(383, 2) = clsDgtlFilter.enuWindow.Lanczos
        flt.CutOffT(383, 2) = 55
        Dim read As New clsDgtlFilter(TestFiles.Dir, TestFiles.LogPath)
        ' The reader must be at its end, so the filter block consumes every line it wrote.
        Assert.Null(TestFiles.RoundTrip(flt, read).ReadLine())
        Assert.Equal(clsDgtlFilter.enuFilter.Median, read(383, 2))
        Assert.Equal(clsDgtlFilter.enuWindow.Lanczos, read.Window(383, 2))
        ' The read FilterLength 11 and NoOfPower 6 show that the adjusted values, not the ones
        ' first given, are the ones written.
        Assert.Equal({55, 11, 6}, {read.CutOffT(383, 2), read.FilterLength(0, 0), read.NoOfPower(0, 1)})
    End Sub

    <Fact>
    Public Sub VersionBeforeAStepLeavesItAtDefaultsAndReadsNothing()
        Dim d As String = TestFiles.Dir, l As String = TestFiles.LogPath
        Dim wv As New clsWavelet(d, l), hef As New clsHEF(d, l), sum As New clsSum(d, l), dev As New clsMvDev(d, l)
        ' Each part is reset in the same way through the shared base type.
        For Each part As clsRecipeBase In {wv, hef, sum, dev}
            TestFiles.MakeNew(part)
        Next
        wv.NoOfLevels(0) = 3
        hef.Amp(0) = 5
        sum.Used = True
        dev.DevSpan(0) = 4
        dev.Magnif(0) = 3

        ' Each read part holds a changed value first, which the old version's read resets.
        Dim wvRead As clsWavelet = wv.Clone(), hefRead As clsHEF = hef.Clone(), sumRead As clsSum = sum.Clone()
        ' Read as 1016, the reader still stands on the block's own header line, and NoOfLevels is
        ' 1 rather than the clone's 3.
        Assert.Equal("=Wavelet=", TestFiles.RoundTrip(wv, wvRead, 1016).ReadLine())
        Assert.Equal(1S, wvRead.NoOfLevels(0))
        Assert.Equal("=HEF=", TestFiles.RoundTrip(hef, hefRead, 1021).ReadLine())
        Assert.Equal(2.0F, hefRead.Amp(0))
        Assert.Equal("=Summation=", TestFiles.RoundTrip(sum, sumRead, 1024).ReadLine())
        Assert.False(sumRead.Used)

        Dim devRead As clsMvDev = dev.Clone()
        ' At 1005 the reader stays on the header, and both values fall back from the clone's 4 and
        ' 3 to 1 and 2.
        Assert.Equal("=MvDev=", TestFiles.RoundTrip(dev, devRead, 1005).ReadLine())
        Assert.Equal({1.0F, 2.0F}, {devRead.DevSpan(0), devRead.Magnif(0)})
        ' Before &H3FF (1023) only the Used and span blocks are read.
        devRead = dev.Clone()
        ' DevSpan 4 comes from the file, while Magnif, left unread, still falls back from the
        ' clone's 3 to its default 2.
        Assert.StartsWith("ParamWay0,", TestFiles.RoundTrip(dev, devRead, 1022).ReadLine())
        Assert.Equal({4.0F, 2.0F}, {devRead.DevSpan(0), devRead.Magnif(0)})
    End Sub

    <Fact>
    Public Sub AITMarginsFollowIntervalAndRate()
        Dim ait As New clsAIT(TestFiles.Dir, TestFiles.LogPath)
        TestFiles.MakeNew(ait)
        ' LineMarginLine is LineIntvl times LineMargin percent: 25 * 10 / 100 = 2.5.
        ait.LineIntvl = 25 : ait.LineMargin = 10
        Assert.Equal(3, ait.LineMarginLine)     ' 2.5 rounds away from zero
        ait.LineIntvl = 24
        Assert.Equal(2, ait.LineMarginLine)     ' 2.4
        ait.RateMargin = 5
        ' RateMargin is 5 percent of the value's magnitude: 2 * 0.05 = 0.1 for -2, and the indexer
        ' gives 3 * 0.05 = 0.15. Both are compared to five decimal places.
        Assert.Equal(0.1F, ait.RateMarginVlt(-2.0F), 5)
        Assert.Equal(0.15F, ait(3.0F), 5)
    End Sub

    <Fact>
    Public Sub DualAndPairsAddFindDeleteAndRoundTrip()
        Dim da As New clsDualAnd(TestFiles.Dir, TestFiles.LogPath)
        TestFiles.MakeNew(da)
        Dim bUsed As Boolean, n1 As Short, n2 As Short
        Assert.True(da.AddNewItem(True, 5, 2))
        Assert.False(da.AddNewItem(False, 2, 5))       ' the same pair in the other order
        Assert.True(da.AddNewItem(False, 1, 9))
        Assert.Equal(2, da.Count)
        ' Index 1 holds the first pair added, stored as 2 and 5, smaller sensor first; the pair 1
        ' and 9, added later, sorts ahead of it.
        Assert.True(da.GetItem(1, bUsed, n1, n2))
        Assert.True(bUsed) : Assert.Equal(2S, n1) : Assert.Equal(5S, n2)
        ' Index 2 is past the Count of 2, so GetItem returns False.
        Assert.False(da.GetItem(2, bUsed, n1, n2))

        Dim read As New clsDualAnd(TestFiles.Dir, TestFiles.LogPath)
        ' Peek of -1 means the block read took the whole text.
        Assert.Equal(-1, TestFiles.RoundTrip(da, read).Peek())
        Assert.Equal(2, read.Count)
        Assert.True(read.GetItem(0, bUsed, n1, n2))
        Assert.False(bUsed) : Assert.Equal(1S, n1) : Assert.Equal(9S, n2)
        Assert.True(read.Used(1)) : Assert.Equal(5S, read.SensorNo(1, 1))

        ' DelItem finds the 2-5 pair given as 5 and 2; the second call fails because the pair is
        ' already gone.
        Assert.True(read.DelItem(5, 2))
        Assert.False(read.DelItem(2, 5))
        Assert.Equal(1, read.Count)
        Assert.Equal(1S, read.SensorNo(0, 0))
        ' A first sensor raised past the second keeps the pair findable.
        read.SensorNo(0, 0) = 12
        ' The pair is now 12 and 9, so adding 9 and 12 is refused as the same pair, and DelItem
        ' given 12 and 9 removes it.
        Assert.False(read.AddNewItem(True, 9, 12))
        Assert.True(read.DelItem(12, 9))
    End Sub

    <Fact>
    Public Sub OlderFilesLeaveElimStepAndAITAtDefaults()
        ' ElimStep came with version 1004: a 1003 file has no ElimStep lines, none are read.
        Dim es As New clsElimStep(TestFiles.Dir, TestFiles.LogPath)
        TestFiles.MakeNew(es)
        es.Used = True : es.Thresh = 0.5F : es.Range = 7
        Dim fresh As New clsElimStep(TestFiles.Dir, TestFiles.LogPath)
        ' fresh never had MakeNew called on it; after the 1003 read it still holds the
        ' constructor's values, and the reader stands on the block header.
        Dim tfp As IO.StringReader = TestFiles.RoundTrip(es, fresh, 1003)
        Assert.False(fresh.Used) : Assert.Equal(0.1F, fresh.Thresh) : Assert.Equal(10000, fresh.Range)
        Assert.Equal("=ElimStep=", tfp.ReadLine())

        ' AIT came with version 1025: a 1024 file resets the step to its defaults.
        Dim ait As New clsAIT(TestFiles.Dir, TestFiles.LogPath)
        TestFiles.MakeNew(ait)
        Dim nIntvl As Integer = ait.LineIntvl, nLine As Integer = ait.LineMargin, nRate As Integer = ait.RateMargin
        ait.Used = True : ait.LineIntvl = 40 : ait.LineMargin = 20 : ait.RateMargin = 30
        ' The same object is source and target, so the asserts compare with the values taken
        ' before the changes.
        tfp = TestFiles.RoundTrip(ait, ait, 1024)
        Assert.False(ait.Used) : Assert.Equal(nIntvl, ait.LineIntvl) : Assert.Equal(nLine, ait.LineMargin) : Assert.Equal(nRate, ait.RateMargin)
        ' The next line is the quoted "=Merge4AIT=" header, so nothing of the AIT block was
        ' consumed at 1024.
        Assert.Equal("""=Merge4AIT=""", tfp.ReadLine())
    End Sub
End Class
