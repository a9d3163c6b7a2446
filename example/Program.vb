' Creates a recipe, saves it, reads it back into a second recipe and prints what it read.
Module Program
    ''' <summary>
    ''' Creates the example folder under the temp path; CreateDirectory does nothing when the folder
    ''' already exists, so a rerun reuses the same folder, log and recipe file.
    ''' </summary>
    Sub Main()
        Dim strDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "RecipeExample")
        IO.Directory.CreateDirectory(strDir)
        Dim strLog As String = IO.Path.Combine(strDir, "Recipe.log")
        Dim strFile As String = IO.Path.Combine(strDir, "WORK1.rcp")

        Dim objRecipe As New clsRecipe(strDir, strLog)
        objRecipe.MakeNewRecipe("WORK1", 4, 1, 2, 100, 10, 1.0, 5.0)
        objRecipe.Header.WorkRemark = "example"
        Console.WriteLine("saved {0}: {1}", strFile, objRecipe.WriteToFile(strFile))

        ' A second, separate recipe reads the file, so every value printed below comes from disk
        ' rather than from objRecipe's memory.
        Dim objRead As New clsRecipe(strDir, strLog)
        Console.WriteLine("read: {0}", objRead.ReadFromFile(strFile))
        Console.WriteLine("version {0}, file {1}", objRead.FileVer, objRead.CurrentFileTitle)
        Console.WriteLine("work {0} ({1}), cells {2}, scans {3}", objRead.Header.WorkName, objRead.Header.WorkRemark,
                          objRead.Work.NoOfCells, objRead.Scan.NoOfScans)
        Console.WriteLine("header: {0}", objRead.PeekHeader(strFile))
    End Sub
End Module
