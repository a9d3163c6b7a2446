' Helpers of the tests: a temporary folder for recipe and log files, and the write and read of
' one recipe block through a part's own WriteTo and ReadFrom.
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
        Return strDir
    End Function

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
End Class
