Imports Environment

' The whole recipe through clsRecipe (issue 8).
Public Class RecipeTests

    ' Two cells, two sensors, 10 lines at 100 and 2 crossing lines at 50; an OS scan over both
    ' cells and sensors and a PDS scan over cell 0, sensor 0; controller 0 at pitch 5.
    Private Shared Function NewRecipe(Optional ByVal strDir As String = Nothing) As clsRecipe
        Dim r As New clsRecipe(If(strDir, TestFiles.Dir), TestFiles.LogPath)
        r.MakeNewRecipe("WORK1", 2, 1, 2, 10, 2, 100.0, 50.0)
        r.Measurement.EncoderResolution(0) = 1
        r.Measurement.EncoderScaler(0) = 4
        r.Scan.AddScan(TestFiles.ScanDB(clsScan.enuSensorType.OS, 0, 1, {0S, 1S}, {0S, 1S}, 10000))
        r.Scan.AddScan(TestFiles.ScanDB(clsScan.enuSensorType.PDS, 0, 1, {0S}, {0S}, 10000))
        Return r
    End Function

    Private Shared Function NewFile(ByVal strName As String) As String
        Return IO.Path.Combine(TestFiles.Dir, Guid.NewGuid().ToString("N") & strName)
    End Function

    <Fact>
    Public Sub NewRecipeMakesEveryPartValid()
        Dim r As New clsRecipe(TestFiles.Dir, TestFiles.LogPath)
        Assert.False(r.Valid)
        r.MakeNewRecipe("WORK1", 2, 1, 2, 10, 2, 100.0, 50.0)
        Dim parts As clsRecipeBase() = {r, r.Header, r.Work, r.Measurement, r.Scan, r.Judgment, r.UserIF, r.CalcThSts, r.TplRcp}
        Assert.All(parts, Sub(p) Assert.True(p.Valid))
        Assert.Equal("WORK1", r.CurrentFileTitle)
        Assert.Same(r.Work, r.Judgment.Work)
    End Sub

    <Fact>
    Public Sub SaveAndReadBack()
        Dim r = NewRecipe()
        r.Header.WorkRemark = "remark"
        r.Work.PtnPitch(0, 0, 0) = 120.0
        r.CalcThSts.Sigma = 4.5F
        r.Measurement.EncoderResolution(1) = 3
        r.Judgment.Median.NoOfMedian(2) = 7
        r.Judgment.AIT.Used = True
        r.UserIF(0) = -50
        Dim strFile = NewFile("a.rcp")
        Assert.True(r.WriteToFile(strFile))
        Assert.Equal(strFile, r.CurrentPath)
        Assert.Equal("", r.PrevPath)
        Assert.True(r.DidRecipeGetChanged)
        Assert.False(r.NewKensaData)
        Assert.True(r.WriteToFile(strFile))
        Assert.False(r.DidRecipeGetChanged)
        Assert.True(r.WriteToFile(NewFile("copy.rcp"), True))
        Assert.Equal(strFile, r.CurrentPath)

        Dim rd As New clsRecipe(TestFiles.Dir, TestFiles.LogPath)
        Dim events As New List(Of String)
        AddHandler rd.OnReadRecipe, Sub(b) events.Add("read " & b)
        AddHandler rd.CannotReadRecipe, Sub() events.Add("cannot")
        Assert.True(rd.ReadFromFile(strFile))
        Assert.Equal({"read True"}, events)
        Assert.Equal(1026, rd.FileVer)
        Assert.Equal(strFile, rd.CurrentPath)
        Assert.True(rd.Valid)
        Assert.Equal({"WORK1", "remark"}, {rd.Header.WorkName, rd.Header.WorkRemark})
        Assert.Equal(120.0, rd.Work.PtnPitch(0, 0, 0))
        Assert.Equal(4.5F, rd.CalcThSts.Sigma)
        Assert.Equal(3, rd.Measurement.EncoderResolution(1))
        Assert.Equal(2S, rd.Scan.NoOfScans)
        Assert.Equal(7, rd.Judgment.Median.NoOfMedian(2))
        Assert.True(rd.Judgment.AIT.Used)
        Assert.Equal(-50, rd.UserIF(0))
        Dim strAgain = NewFile("b.rcp")
        Assert.True(rd.WriteToFile(strAgain))
        Assert.Equal(IO.File.ReadAllText(strFile), IO.File.ReadAllText(strAgain))

        events.Clear()
        Assert.False(rd.ReadFromFile(NewFile("missing.rcp")))
        Dim strShort = NewFile("short.rcp")
        IO.File.WriteAllLines(strShort, IO.File.ReadAllLines(strFile).Take(6))
        Assert.False(rd.ReadFromFile(strShort))
        Assert.Equal({"cannot", "read False"}, events)
        Assert.Equal(strAgain, rd.CurrentPath)

        ' Under a culture with a decimal comma the fractions come back.
        r.Judgment.ElimSameTime.RateOfTh = 0.25F
        r.Judgment.ElimStep.Thresh = 0.5F
        r.Judgment.Normalize.StdVoltage(0, 0) = 1.5F
        TestFiles.UnderCommaCulture(Sub()
                                        Assert.True(r.WriteToFile(strFile))
                                        Assert.True(rd.ReadFromFile(strFile))
                                    End Sub)
        Assert.Equal({0.25F, 0.5F, 1.5F, 4.5F}, {rd.Judgment.ElimSameTime.RateOfTh, rd.Judgment.ElimStep.Thresh, rd.Judgment.Normalize.StdVoltage(0, 0), rd.CalcThSts.Sigma})
    End Sub

    <Fact>
    Public Sub PeekHeaderAndCalcThSts()
        Dim r = NewRecipe()
        r.Header.WorkRemark = "remark"
        r.CalcThSts.LineRange = 4
        Dim strFile = NewFile("peek.rcp")
        r.WriteToFile(strFile)
        Assert.Equal(IO.Path.GetFileName(strFile) & ",WORK1,2,DataLine,remark", r.PeekHeader(strFile))
        Assert.Equal(4, r.PeekCalcThSts(strFile).LineRange)
        Assert.Null(r.PeekHeader(NewFile("none.rcp")))
        Assert.Null(r.PeekCalcThSts(NewFile("none.rcp")))
    End Sub

    <Fact>
    Public Sub DisplaySettingsAndScanNames()
        Dim strDir = IO.Path.Combine(TestFiles.Dir, "ini")
        IO.Directory.CreateDirectory(strDir)
        Dim r = NewRecipe(strDir)
        Assert.Equal("001 : O/S1", r.ScanNameWithNo(0))
        r.ScanTypeName(0) = "Surface"
        r.SaveSettingsToFile()
        Assert.Equal("Surface", New clsRecipe(strDir, TestFiles.LogPath).ScanTypeName(0))

        IO.File.WriteAllLines(IO.Path.Combine(strDir, "Recipe.ini"), {"[DISP]", "SenTypeName1=Pos"})
        r.LoadSettingsFromFile()
        Assert.Equal({"O/S", "Pos", "ELF"}, {r.ScanTypeName(0), r.ScanTypeName(1), r.ScanTypeName(2)})
        Assert.Equal("002 : 001", r.ScanNameWithNo(1))
    End Sub

    <Fact>
    Public Sub Sampling()
        Dim r = NewRecipe()
        Assert.Equal({2000, 1984, 5, 10000, 4000}, {r(0), r.SafeTotalLength(0), r.SamplingPitch(0), r.SamplingLength(0), r.NoOfTotalData(0, 0)})
        Dim invalid As New clsRecipe(TestFiles.Dir, TestFiles.LogPath)
        Assert.Equal({1, 0, 1, 1}, {invalid(0), invalid.SafeTotalLength(0), invalid.SamplingPitch(0), invalid.SamplingLength(0)})

        Dim env As New clsEnvVars With {.MPX = 2}
        r.Measurement.ADDataLen(0) = 16
        r.UpdateOptimalBlkLen(env)
        Assert.Equal(16, r.Measurement.ADDataLen(0))
        r.Measurement.ADLenDetUse = True
        r.Measurement.ADLenDetDist = 20
        r.UpdateOptimalBlkLen(env)
        Assert.Equal(8, r.Measurement.ADDataLen(0))
        r.Measurement.ADLenDetDist = 5
        r.UpdateOptimalBlkLen(env, 0)
        Assert.Equal(2, r.Measurement.ADDataLen(0))
    End Sub

    <Fact>
    Public Sub LinePositions()
        Dim r = NewRecipe()
        ' OS: first lines from the first-line records (cell 1 starts 15000 after cell 0), the
        ' last line one inspection length (9 pitches of 100) on in the scan direction.
        Assert.Equal({30000, 6000, 30900, 6180}, {r.FirstLinePos(0, 0, 0), r.FirstLineIdx(0, 0, 0), r.LastLinePos(0, 0, 0), r.LastLineIdx(0, 0, 0)})
        Assert.Equal(45000, r.FirstLinePos(0, 1, 1))
        Assert.Equal(1900, r.LastLinePosWith1stLinePosByAD(0, 0, 1000))
        r.Scan.ScanDir(0) = clsScan.enuLineDir.Descending
        Assert.Equal(29100, r.LastLinePos(0, 0, 0))
        Assert.Equal(100, r.LastLinePosWith1stLinePosByAD(0, 0, 1000))

        ' PDS: start offset less the sensor offset, and the crossing length.
        r.Judgment.NGPos.StartOffset(0, 0) = 5000
        r.Judgment.NGPos.NGPosDB(r.Judgment.NGPos.IdxBySenNo(0)).SensorOffset = 200
        Dim nCros = CInt(Math.Round(r.Work.CrosLen, MidpointRounding.AwayFromZero))
        Assert.Equal({4800, 4800 + nCros}, {r.FirstLinePos(1, 0, 0), r.LastLinePos(1, 0, 0)})
        r.Scan.ScanDir(1) = clsScan.enuLineDir.Descending
        Assert.Equal({4800 + nCros, 4800}, {r.FirstLinePos(1, 0, 0), r.LastLinePos(1, 0, 0)})

        Dim nScan As Short = -1
        Assert.True(r.ExistCombination(1, 1, nScan))
        Assert.Equal(0S, nScan)
        Assert.False(r.ExistCombination(1, 5, nScan))

        ' A wave of 45500: cell 0 lies inside, cell 1 ends outside, 15000 after cell 0 ends.
        r.Scan.ScanDir(0) = clsScan.enuLineDir.Ascending
        r.Scan.Distance(0) = 45500
        Assert.False(r.CanCopyAndPaste(0, 0, 1, 0, 0))
        Assert.True(r.CanCopyAndPaste(0, 0, 1, 0, 15000))
    End Sub

    <Fact>
    Public Sub ImportTemplateData()
        Dim src = NewRecipe()
        src.Measurement.EncoderResolution(1) = 7
        src.Judgment.Median.NoOfMedian(0) = 9
        src.UserIF(0) = -20
        src.CalcThSts.Sigma = 4.5F
        Dim dst As New clsRecipe(TestFiles.Dir, TestFiles.LogPath)
        dst.MakeNewRecipe("WORK2", 2, 1, 2, 10, 2, 100.0, 50.0)
        dst.Scan.AddScan(TestFiles.ScanDB(clsScan.enuSensorType.OS, 0, 1, {0S, 1S}, {0S, 1S}, 10000))
        Dim objWork = dst.Work
        Dim objScan = dst.Scan
        Dim nMask() As Integer = {0, 0}
        dst.ImportTemplateData(src, New clsEnvVars(), False, nMask, dst.Scan)

        Assert.Equal("WORK2", dst.Header.WorkName)
        Assert.Same(objWork, dst.Work)
        Assert.Same(objWork, dst.Judgment.Work)
        Assert.Same(objScan, dst.Scan)
        Assert.Equal({7, 9, -20}, {dst.Measurement.EncoderResolution(1), dst.Judgment.Median.NoOfMedian(0), dst.UserIF(0)})
        Assert.Equal(4.5F, dst.CalcThSts.Sigma)
        Assert.NotNull(dst.Judgment.ptnInfo.SearchItem(1, 1))
        src.Measurement.EncoderResolution(1) = 8
        src.Judgment.Median.NoOfMedian(0) = 3
        src.UserIF(0) = -30
        src.CalcThSts.Sigma = 2
        Assert.Equal({7, 9, -20}, {dst.Measurement.EncoderResolution(1), dst.Judgment.Median.NoOfMedian(0), dst.UserIF(0)})
        Assert.Equal(4.5F, dst.CalcThSts.Sigma)
    End Sub

    <Fact>
    Public Sub ChangeNoOfCellsShrinksTheParts()
        Dim r = NewRecipe()
        Assert.NotNull(r.Judgment.ptnInfo.SearchItem(0, 1))
        r.ChangeNoOfCells(1)
        Assert.Equal(1, r.Work.NoOfCells)
        Assert.Equal(1S, r.Scan.NoOfCells(0, 0))
        Assert.Null(r.Judgment.FirstLine.SearchItem(0, 0, 1))
        Assert.NotNull(r.Judgment.FirstLine.SearchItem(0, 0, 0))
        Assert.Equal(0, r.Judgment.NGPos.StartOffsetArray.GetUpperBound(1))
        Assert.Null(r.Judgment.ptnInfo.SearchItem(0, 1))
        Assert.NotNull(r.Judgment.ptnInfo.SearchItem(0, 0))
    End Sub

    <Fact>
    Public Sub CloneOfAWorkWithAGrownBlockHasItsOwnWork()
        Dim r = NewRecipe()
        Dim nIdx As Integer = r.Work.PtnInfoIdxByID(r.Work.AddPtnInfoDB())
        r.Work.GetDBByIdx(nIdx).AddPtnBlk()
        r.Work(nIdx) = 2                            ' block 1 has no arrays
        r.Work.PtnPitch(nIdx, 0, 0) = 5.0
        Dim c = r.Clone()
        Assert.NotSame(r.Work, c.Work)
        c.Work.PtnPitch(nIdx, 0, 0) = 7.0
        Assert.Equal(5.0, r.Work.PtnPitch(nIdx, 0, 0))
    End Sub

    <Fact>
    Public Sub CloneCloseAndDispose()
        Dim r = NewRecipe()
        Dim c = r.Clone()
        c.Header.WorkRemark = "clone"
        c.Scan.DelScan(0)
        c.Measurement.EncoderResolution(0) = 9
        Assert.Equal({"", "2", "1"}, {r.Header.WorkRemark, CStr(r.Scan.NoOfScans), CStr(r.Measurement.EncoderResolution(0))})
        Assert.Same(c.Work, c.Judgment.Work)
        Assert.NotSame(r.Work, c.Work)
        Dim n As New clsRecipe(TestFiles.Dir, TestFiles.LogPath)
        Assert.NotSame(n.Work, n.Clone().Work)      ' a work without cells

        r.CloseRecipe()
        Assert.False(r.Valid)
        Assert.Equal("", r.CurrentPath)
        Assert.Equal("WORK1", r.Header.WorkName)
        r.Dispose()
        Assert.Null(r.Header)
    End Sub
End Class
