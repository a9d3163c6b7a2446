' Helpers of the tests: a temporary folder for recipe and log files, removed when the run ends;
' the write and read of one recipe block through a part's own WriteTo and ReadFrom; new parts and
' scans.
Public Class TestFiles
    Public Shared ReadOnly Dir As String = MakeDir()

    Public Shared ReadOnly Property LogPath() As String
        Get
            Return IO.Path.Combine(Dir, "test.log")
        End Get
    End Property

    Private Shared Function MakeDir() As String
        Dim strDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "RecipeTests" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(strDir)
        AddHandler AppDomain.CurrentDomain.DomainUnload, AddressOf RemoveDir
        AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf RemoveDir
        Return strDir
    End Function

    Private Shared Sub RemoveDir(ByVal sender As Object, ByVal e As EventArgs)
        Try
            IO.Directory.Delete(Dir, True)
        Catch ex As IO.IOException
        End Try
    End Sub

    ' The text that WriteTo writes.
    Public Shared Function Write(ByVal writeTo As Func(Of IO.StreamWriter, Boolean)) As String
        Dim strFile As String = IO.Path.Combine(Dir, Guid.NewGuid().ToString("N") & ".txt")
        Dim bRet As Boolean
        Using sw As New IO.StreamWriter(strFile)
            bRet = writeTo(sw)
        End Using
        Assert.True(bRet)
        Return IO.File.ReadAllText(strFile)
    End Function

    Public Shared Function Reader(ByVal strText As String) As IO.StringReader
        Return New IO.StringReader(strText)
    End Function

    ' Writes the part's block and reads it into read, which must take it; the reader is left
    ' where the read stopped.
    Public Shared Function RoundTrip(Of T As clsRecipeBase)(ByVal part As T, ByVal read As T, Optional ByVal nVersion As Integer = 1026) As IO.StringReader
        Dim tfp As IO.StringReader = Reader(Write(Function(sw) part.WriteTo(sw)))
        Assert.True(read.ReadFrom(tfp, nVersion))
        Return tfp
    End Function

    ' Runs act under a culture whose decimal separator is a comma.
    Public Shared Sub UnderCommaCulture(ByVal act As Action)
        Dim ci As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            act()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = ci
        End Try
    End Sub

    Public Shared Sub MakeNew(ByVal part As clsRecipeBase)
        part.MakeNewRecipe("WORK1", 2, 1, 2, 10, 2, 1.0, 1.0)
    End Sub

    ' A scan of nChs channels linked to scan nLink; channel 0 holds the given cells and sensors.
    Public Shared Function ScanDB(ByVal enmType As clsScan.enuSensorType, ByVal nLink As Short, Optional ByVal nChs As Short = 1,
                                  Optional ByVal nCells() As Short = Nothing, Optional ByVal nSensors() As Short = Nothing,
                                  Optional ByVal nDistance As Integer = 0) As clsScan.clsScanDB
        Dim d As New clsScan.clsScanDB
        d.SensorType = enmType
        d.LinkedScanNo = nLink
        d.NoOfChs = nChs
        d.Distance = nDistance
        For Each n As Short In If(nCells, New Short() {})
            d.AddCell(0, n)
        Next
        For Each n As Short In If(nSensors, New Short() {})
            d.AddSensor(0, n)
        Next
        Return d
    End Function

    ' A valid scan list that holds the given scans.
    Public Shared Function NewScan(ByVal ParamArray arrDBs() As clsScan.clsScanDB) As clsScan
        Dim sc As New clsScan(Dir, LogPath)
        MakeNew(sc)
        For Each d As clsScan.clsScanDB In arrDBs
            sc.AddScan(d)
        Next
        Return sc
    End Function
End Class
