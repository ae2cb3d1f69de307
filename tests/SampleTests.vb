' Starts each sample program through the entry point of its built exe, on the bitmaps of
' stubs/Data laid out under the names that it opens, and checks what it writes.
Public Class SampleTests
    Private Shared ReadOnly Data As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data")
    ' Sample.vb's folders: under Mono each is a prefix of file names in the working folder.
    Private Const VbData As String = "\Program Files\IDKit\Samples\Data\"
    Private Const VbDir As String = "\Program Files\IDKit\Samples\VB\"

    ' The programs never close their writers, so their results are read while still open.
    Private Shared Function ReadShared(file As String) As String
        Using reader As New StreamReader(New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return reader.ReadToEnd()
        End Using
    End Function

    ' Runs Sample.vb in a new working folder, its database file holding database when given,
    ' closes its message box and returns its output.txt.
    Private Shared Function RunSample(Optional database As String = Nothing) As String
        Directory.SetCurrentDirectory(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName)
        For Each bmp In Directory.GetFiles(Data)
            File.Copy(bmp, VbData & Path.GetFileName(bmp))
        Next
        If database IsNot Nothing Then File.WriteAllText(VbDir & "idkit.db", database)
        Dim originalOut = Console.Out
        Using closer As New Timer With {.Interval = 300, .Enabled = True}
            AddHandler closer.Tick, Sub() Array.ForEach(Application.OpenForms.Cast(Of Form).ToArray(), Sub(f) f.Close())
            Try
                Assembly.Load("App").EntryPoint.Invoke(Nothing, Nothing)
            Finally
                Console.SetOut(originalOut)
            End Try
        End Using
        Return ReadShared(VbDir & "output.txt")
    End Function

    ' Runs Sample1.cs beside its exe, on a new database file or one holding database, and returns
    ' the lines of its sample_result.txt: one writer serves every run in this process, so the
    ' last lines are this run's.
    Private Shared Function RunSample1(Optional database As String = Nothing) As String()
        Dim program = Assembly.Load("Sample1")
        Dim folder = Path.GetDirectoryName(program.Location) & "\"
        For Each bmp In Directory.GetFiles(Data)
            File.Copy(bmp, folder & Path.GetFileName(bmp), True)
        Next
        File.Delete(folder & "sample.db")
        If database IsNot Nothing Then File.WriteAllText(folder & "sample.db", database)
        program.EntryPoint.Invoke(Nothing, {New String() {}})
        Return ReadShared(folder & "sample_result.txt").TrimEnd().Split({Environment.NewLine}, StringSplitOptions.None)
    End Function

    <Fact>
    Public Sub SampleEnrolsMatchesAndFinds()
        Dim output = RunSample()
        Assert.Contains("Extracted fingerprint template 4096 bytes long.", output)
        Assert.Matches("Fingerprints fp1.bmp and fp12.bmp match with similarity score \d+\.", output)
        Assert.Contains("Registered the user under ID 1.", output)
        Assert.Contains("Registered second user under ID 2.", output)
        Assert.Matches("Fingerprint fp2.bmp matches user with ID 2. Similarity score is \d+\.", output)
        Assert.Contains("Best matching fingerprint has index 1 and position RIGHT_INDEX.", output)
        Assert.Contains("User's name is Larry Page, address Mountain View, SSN 987-65-4321.", output)
        Assert.Contains("Saved the matching fingerprint in file found.bmp.", output)
        Using found As New Bitmap(VbDir & "found.bmp"), print As New Bitmap(Path.Combine(Data, "fp22.bmp"))
            For y = 0 To print.Height - 1
                For x = 0 To print.Width - 1
                    Assert.Equal(print.GetPixel(x, y).ToArgb(), found.GetPixel(x, y).ToArgb())
                Next
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Sample1RegistersAndSearches()
        Dim lines = RunSample1()
        Assert.Equal({
            "Creating first user... ",
            "Registering the user... (ID = 1)",
            "",
            "Creating second user... ",
            "Searching for the user in database... not registered.",
            "",
            "Loading new fingerprint... ",
            "Searching for the fingerprint in database... (User ID = 1, Score = 100, Best Index = 0)"},
            lines.Skip(lines.Length - 8))
    End Sub

    <Fact>
    Public Sub FileThatIsNoDatabaseIsReported()
        Dim output = RunSample("not a database")
        Assert.Matches("Opening database idkit.db.\r?\n.+ \(code BAD_DATABASE = 2\)\r?\n$", output)
        Assert.Matches(".+\. \(Error Code 2\)$", RunSample1("not a database").Last())
    End Sub
End Class
