' Header, user interface ranges, statistical threshold, common-defect and cannot-judge settings.
Public Class BaseTests

    <Fact>
    Public Sub UserIFRangesRoundTripAndCloneOwnsItsArrays()
        Dim ui As New clsUserIF(TestFiles.Dir, TestFiles.LogPath)
        TestFiles.MakeNew(ui)
        ' One element of each range array is moved away from its new-recipe value, so the round
        ' trip shows that both arrays are written and read.
        ui.PatternVltRange(1) = 900
        ui.STDVltRange(0) = -5
        Dim read As New clsUserIF(TestFiles.Dir, TestFiles.LogPath)
        TestFiles.RoundTrip(ui, read)
        Assert.Equal(900, read.PatternVltRange(1))
        Assert.Equal(-5, read.STDVltRange(0))

        ' Writing element 0 of the copy must leave ui(0) at -110, which shows that the clone does
        ' not share its arrays with ui.
        Dim copy As clsUserIF = ui.Clone()
        copy(0) = 7
        Assert.Equal(-110, ui(0))
    End Sub

    <Fact>
    Public Sub HeaderKeepsWorkNameAndRoundTrips()
        Dim hdr As New clsHeader(TestFiles.Dir, TestFiles.LogPath)
        TestFiles.MakeNew(hdr)
        Assert.Equal("WORK1", hdr.WorkName)
        hdr.WorkRemark = "remark"
        hdr.IniRcpName = "INI"
        Dim strText As String = TestFiles.Write(Function(sw) hdr.WriteTo(sw))

        Dim read As New clsHeader(TestFiles.Dir, TestFiles.LogPath)
        ' Read as version 1026, the header gives back all three names written.
        Assert.True(read.ReadFrom(TestFiles.Reader(strText), 1026))
        Assert.Equal({"WORK1", "remark", "INI"}, {read.WorkName, read.WorkRemark, read.IniRcpName})

        ' The same text read as version 1009 leaves IniRcpName empty, though the text holds "INI",
        ' and the read still succeeds.
        Assert.True(read.ReadFrom(TestFiles.Reader(strText), 1009))
        Assert.Equal("", read.IniRcpName)

        ' Commas and quotes in a field come back whole.
        hdr.WorkName = "W,1"
        hdr.WorkRemark = "a ""b"", c"
        Assert.True(read.ReadFrom(TestFiles.Reader(TestFiles.Write(Function(sw) hdr.WriteTo(sw))), 1026))
        Assert.Equal({"W,1", "a ""b"", c", "INI"}, {read.WorkName, read.WorkRemark, read.IniRcpName})
    End Sub

    <Fact>
    Public Sub LibrarySettingsRoundTrip()
        Dim sts As New clsCalcThSts(TestFiles.Dir, TestFiles.LogPath)
        TestFiles.MakeNew(sts)
        ' After MakeNew the rate is 0.3; once MinPercentOfMinTh is set to 20, the read copy
        ' reports 0.2, a hundredth of that percent.
        Assert.Equal(0.3F, sts.MinRateOfMinTh)
        sts.Sigma = 4.5F
        sts.LineRange = 7
        sts.MinThresh = 2.5F
        sts.Magnification = 1.5F
        sts.MinPercentOfMinTh = 20
        Dim stsRead As New clsCalcThSts(TestFiles.Dir, TestFiles.LogPath)
        TestFiles.RoundTrip(sts, stsRead)
        Assert.Equal({4.5F, 2.5F, 1.5F, 20.0F, 0.2F}, {stsRead.Sigma, stsRead.MinThresh, stsRead.Magnification, stsRead.MinPercentOfMinTh, stsRead.MinRateOfMinTh})
        Assert.Equal(7, stsRead.LineRange)

        Dim cmn As New clsCmmnDfct(TestFiles.Dir, TestFiles.LogPath)
        TestFiles.MakeNew(cmn)
        cmn.Used = True
        cmn.NoOfDfcts = 4
        cmn.NoOfPopulation = 6
        cmn.LineRange = 2
        Dim cmnRead As New clsCmmnDfct(TestFiles.Dir, TestFiles.LogPath)
        TestFiles.RoundTrip(cmn, cmnRead)
        Assert.True(cmnRead.Used)
        Assert.Equal({4S, 6S, 2S}, {cmnRead.NoOfDfcts, cmnRead.NoOfPopulation, cmnRead.LineRange})

        Dim cnj As New clsCanNotJdg(TestFiles.Dir, TestFiles.LogPath)
        TestFiles.MakeNew(cnj)
        cnj.Used = True
        cnj.RateOfNG = 250
        Dim cnjRead As New clsCanNotJdg(TestFiles.Dir, TestFiles.LogPath)
        TestFiles.RoundTrip(cnj, cnjRead)
        Assert.True(cnjRead.Used)
        Assert.Equal(250S, cnjRead.RateOfNG)
    End Sub

    <Fact>
    Public Sub MalformedBlockReturnsFalseAndLogs()
        Dim strLog As String = IO.Path.Combine(TestFiles.Dir, "malformed.log")
        Dim ui As New clsUserIF(TestFiles.Dir, strLog)
        ' The block header is followed by a single line of three values, which the read rejects.
        ' The failure shows both in the returned False and in an entry naming clsUserIF.ReadFrom,
        ' written to the log path given to the constructor.
        Assert.False(ui.ReadFrom(TestFiles.Reader("=UserInterface=" & vbCrLf & "1,2,3" & vbCrLf), 1026))
        Assert.Contains("clsUserIF.ReadFrom", IO.File.ReadAllText(strLog))
    End Sub
End Class
