' Judgment step settings, first half: wavelet, power, moving average and deviation, HEF,
' differentiation, ELF differentiation, median, min/max, summation, digital filter, normalize.
Imports System.Linq

Public Class JudgmentStepTests

    Private Shared Sub MakeNew(ByVal part As clsRecipeBase)
        part.MakeNewRecipe("WORK1", 2, 1, 2, 10, 2, 1.0, 1.0)
    End Sub

    ' Writes the part's block and reads it into a new part, which must read every line and no more.
    Private Shared Function RoundTrip(Of T As clsRecipeBase)(ByVal part As T, ByVal read As T, ByVal nVersion As Integer) As IO.StringReader
        Dim tfp As IO.StringReader = TestFiles.Reader(TestFiles.Write(Function(sw) part.WriteTo(sw)))
        Assert.True(read.ReadFrom(tfp, nVersion))
        Return tfp
    End Function

    ' A new part reads the default; after MakeNewRecipe a changed setting survives a write and a
    ' read; once the read part is not valid, it reads the default again.
    Private Shared Sub StepCase(Of T As clsRecipeBase)(ByVal make As Func(Of T), ByVal change As Action(Of T), ByVal getIt As Func(Of T, String), ByVal strChanged As String, ByVal strDefault As String)
        Dim part As T = make()
        change(part)
        Assert.Equal(strDefault, getIt(part))
        MakeNew(part)
        Assert.Equal(strDefault, getIt(part))
        change(part)
        Dim read As T = make()
        Assert.Null(RoundTrip(part, read, 1026).ReadLine())
        Assert.Equal(strChanged, getIt(read))
        read.Valid = False
        Assert.Equal(strDefault, getIt(read))
    End Sub

    <Fact>
    Public Sub StepSettingsRoundTripAndReadDefaultsWhileNotValid()
        Dim d As String = TestFiles.Dir, l As String = TestFiles.LogPath
        StepCase(Function() New clsWavelet(d, l),
                 Sub(p)
                     p(383) = True
                     p.NoOfLevels(383) = 3
                     p.ThType = clsWavelet.enuThType.Both
                 End Sub,
                 Function(p) String.Join(",", p(383), p.NoOfLevels(383), CInt(p.ThType)), "True,3,1", "False,1,0")
        StepCase(Function() New clsPower(d, l),
                 Sub(p)
                     p.Power(383) = 4
                     p.NoiseLevel(383) = 0.5F
                 End Sub,
                 Function(p) String.Join(",", p.Power(383), p.NoiseLevel(383)), "4,0.5", "1,0.1")
        StepCase(Function() New clsMvAvg(d, l), Sub(p) p.NoOfTimes(383) = 3,
                 Function(p) CStr(p.NoOfTimes(383)), "3", "1")
        StepCase(Function() New clsMvDev(d, l), Sub(p) p.Magnif(383) = 3.5F,
                 Function(p) CStr(p.Magnif(383)), "3.5", "2")
        StepCase(Function() New clsHEF(d, l), Sub(p) p.Amp(383) = 4.5F,
                 Function(p) CStr(p.Amp(383)), "4.5", "2")
        StepCase(Function() New clsDfrnc(d, l),
                 Sub(p)
                     p.Span(383, 2) = 40
                     p.Degree(383, 2) = clsDfrnc.enuDegree.Third
                 End Sub,
                 Function(p) String.Join(",", p.Span(383, 2), CInt(p.Degree(383, 2))), "40,3", "100,2")
        StepCase(Function() New clsELFDfrnc(d, l),
                 Sub(p)
                     p.DfrncSpan(383) = 7
                     p.Used = True
                 End Sub,
                 Function(p) String.Join(",", p.DfrncSpan(383), p.Used), "7,True", "1,False")
        StepCase(Function() New clsMedian(d, l), Sub(p) p.NoOfMedian(383) = 5,
                 Function(p) CStr(p.NoOfMedian(383)), "5", "1")
        StepCase(Function() New clsMinMax(d, l), Sub(p) p.Width(383) = 50,
                 Function(p) CStr(p.Width(383)), "50", "100")
        StepCase(Function() New clsSum(d, l), Sub(p) p.Used = True,
                 Function(p) CStr(p.Used), "True", "False")
        StepCase(Function() New clsNormalize(d, l), Sub(p) p.StdVoltage(383, 1) = 2.5F,
                 Function(p) CStr(p.StdVoltage(383, 1)), "2.5", "1")
    End Sub

    <Fact>
    Public Sub GaussianKernelsAndTheirCaches()
        Dim dK() As Double = Nothing
        ' span 10 / pitch 2 * coef 1 = 5 taps, symmetric around the largest centre tap, sum near 1.
        clsHEF.CalcGaussian(dK, 10, 2, 1)
        Assert.Equal(5, dK.Length)
        Assert.Equal(dK(0), dK(4))
        Assert.True(dK(2) > dK(1) AndAlso dK(1) > dK(0))
        Assert.Equal(1.0, dK.Sum(), 2)
        clsHEF.CalcGaussian(dK, 12, 2, 1)     ' 6: even widths become odd
        Assert.Equal(7, dK.Length)
        clsHEF.CalcGaussian(dK, 2, 2, 1)      ' 1: at least 3 taps
        Assert.Equal(3, dK.Length)

        ' Every parameter change recomputes; Gaussian and GaussianS keep separate caches.
        Dim hef As New clsHEF(TestFiles.Dir, TestFiles.LogPath)
        Dim mv As New clsMvAvg(TestFiles.Dir, TestFiles.LogPath)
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
        dCopy(2) = 0
        Assert.NotEqual(0.0, hef.Gaussian(10, 2, 1)(2))
        Dim cln As clsHEF = hef.Clone()
        Assert.Equal(7, cln.Gaussian(12, 2, 1).Length)
        Assert.Equal(7, hef.Gaussian(12, 2, 1).Length)
    End Sub

    <Fact>
    Public Sub AveragingCounts()
        Dim mv As New clsMvAvg(TestFiles.Dir, TestFiles.LogPath)
        Dim dev As New clsMvDev(TestFiles.Dir, TestFiles.LogPath)
        mv.AvrgSpan(0) = 10
        dev.DevSpan(0) = 5
        Assert.Equal({1, 1, 1}, {mv.NoOfAvrg(0, 4), mv.NoOfAvrg2(0, 0, 2), dev.NoOfDev(0, 2)})
        MakeNew(mv)
        MakeNew(dev)
        mv.AvrgSpan(0) = 10
        dev.DevSpan(0) = 5
        Assert.Equal(3, mv.NoOfAvrg(0, 4))      ' 2.5 rounds away from zero
        Assert.Equal(3, dev.NoOfDev(0, 2))
        mv.AvrgSpan(0) = 30
        ' 15; 10 raised to 11; 6 raised to 7; an order outside mfDiv gives 1
        Assert.Equal({15, 11, 7, 1, 1}, {mv.NoOfAvrg2(0, 0, 2), mv.NoOfAvrg2(0, 1, 2), mv.NoOfAvrg2(0, 2, 2), mv.NoOfAvrg2(0, 3, 2), mv.NoOfAvrg2(0, -1, 2)})

        Dim dfr As New clsDfrnc(TestFiles.Dir, TestFiles.LogPath)
        MakeNew(dfr)
        Assert.Equal(1S, dfr.MaxNoOfTimes)
        dfr.Span(0, 1) = 50
        dfr.Span(0, 2) = 200
        dfr.NoOfTimes(0) = 2
        Assert.Equal({100.0F, 50.0F}, {dfr.MaxSpan(0), dfr.MinSpan(0)})
        dfr.NoOfTimes(0) = 3
        Assert.Equal({200.0F, 50.0F}, {dfr.MaxSpan(0), dfr.MinSpan(0)})
        dfr.NoOfTimes(5) = 0
        Assert.Equal({0.0F, 1000000.0F}, {dfr.MaxSpan(5), dfr.MinSpan(5)})
        Assert.Equal(3S, dfr.MaxNoOfTimes)
    End Sub

    <Fact>
    Public Sub FilterSettingsRoundAndRoundTrip()
        Dim flt As New clsDgtlFilter(TestFiles.Dir, TestFiles.LogPath)
        MakeNew(flt)
        Assert.Equal(11, flt.FilterLength(0, 0))
        flt.FilterLength(0, 0) = 10
        flt.FilterLength(0, 1) = 13
        Assert.Equal({11, 13}, {flt.FilterLength(0, 0), flt.FilterLength(0, 1)})
        flt.NoOfPower(0, 0) = 3
        flt.NoOfPower(0, 1) = 7
        flt.NoOfPower(0, 2) = 4
        Assert.Equal({4, 6, 4}, {flt.NoOfPower(0, 0), flt.NoOfPower(0, 1), flt.NoOfPower(0, 2)})

        flt(383, 2) = clsDgtlFilter.enuFilter.Median
        flt.Window(383, 2) = clsDgtlFilter.enuWindow.Lanczos
        flt.CutOffT(383, 2) = 55
        Dim read As New clsDgtlFilter(TestFiles.Dir, TestFiles.LogPath)
        Assert.Null(RoundTrip(flt, read, 1026).ReadLine())
        Assert.Equal(clsDgtlFilter.enuFilter.Median, read(383, 2))
        Assert.Equal(clsDgtlFilter.enuWindow.Lanczos, read.Window(383, 2))
        Assert.Equal({55, 11, 6}, {read.CutOffT(383, 2), read.FilterLength(0, 0), read.NoOfPower(0, 1)})
    End Sub

    <Fact>
    Public Sub VersionBeforeAStepLeavesItAtDefaultsAndReadsNothing()
        Dim d As String = TestFiles.Dir, l As String = TestFiles.LogPath
        Dim wv As New clsWavelet(d, l), hef As New clsHEF(d, l), sum As New clsSum(d, l), dev As New clsMvDev(d, l)
        For Each part As clsRecipeBase In {wv, hef, sum, dev}
            MakeNew(part)
        Next
        wv.NoOfLevels(0) = 3
        hef.Amp(0) = 5
        sum.Used = True
        dev.DevSpan(0) = 4
        dev.Magnif(0) = 3

        ' Each read part holds a changed value first, which the old version's read resets.
        Dim wvRead As clsWavelet = wv.Clone(), hefRead As clsHEF = hef.Clone(), sumRead As clsSum = sum.Clone()
        Assert.Equal("=Wavelet=", RoundTrip(wv, wvRead, 1016).ReadLine())
        Assert.Equal(1S, wvRead.NoOfLevels(0))
        Assert.Equal("=HEF=", RoundTrip(hef, hefRead, 1021).ReadLine())
        Assert.Equal(2.0F, hefRead.Amp(0))
        Assert.Equal("=Summation=", RoundTrip(sum, sumRead, 1024).ReadLine())
        Assert.False(sumRead.Used)

        Dim devRead As clsMvDev = dev.Clone()
        Assert.Equal("=MvDev=", RoundTrip(dev, devRead, 1005).ReadLine())
        Assert.Equal({1.0F, 2.0F}, {devRead.DevSpan(0), devRead.Magnif(0)})
        ' Before &H3FF (1023) only the Used and span blocks are read.
        devRead = dev.Clone()
        Assert.StartsWith("ParamWay0,", RoundTrip(dev, devRead, 1022).ReadLine())
        Assert.Equal({4.0F, 2.0F}, {devRead.DevSpan(0), devRead.Magnif(0)})
    End Sub
End Class
