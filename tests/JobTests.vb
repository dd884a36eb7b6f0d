Imports Npgsql

''' <summary>
''' Runs the built OCRJpg.exe under mono as the job server does, against the database that
''' setup.sh creates. pages.tif has two pages: two paragraphs, then one.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' The built program is four folders up from the test output, under src/bin/Debug/net48.
    ''' LogEntry writes OCRJpg.log into the program's own folder, so LogFile is read from there.
    ''' </summary>
    Private Shared ReadOnly ExeFolder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src", "bin", "Debug", "net48"))
    Private Shared ReadOnly LogFile As String = Path.Combine(ExeFolder, "OCRJpg.log")
    Private Shared ReadOnly Pages As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "pages.tif")

    ''' <summary>
    ''' Opens a fresh connection for each call. Values bind positionally to $1, $2 and so on. Each
    ''' row comes back as an array of its column values, and statements that return nothing give an
    ''' empty list.
    ''' </summary>
    Private Shared Function Query(ByVal Sql As String, ParamArray Values() As Object) As List(Of Object())
        Dim rows As New List(Of Object())
        Using conn As New NpgsqlConnection("Host=localhost;Username=ocrjpg;Password=ocrjpg;Database=ocrjpg")
            conn.Open()
            Using cmd As New NpgsqlCommand(Sql, conn)
                For Each v In Values
                    cmd.Parameters.Add(New NpgsqlParameter With {.Value = v})
                Next
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        reader.GetValues(row)
                        rows.Add(row)
                    End While
                End Using
            End Using
        End Using
        Return rows
    End Function

    ''' <summary>Puts a new Jobs row in, runs the program with it and returns the row afterwards.</summary>
    Private Shared Function RunJob(ParamArray Args() As String) As Object()
        ' A new GUID gives each run its own Jobs row. Each argument is wrapped in quotes so that a
        ' path with spaces stays one argument.
        Dim guid As String = System.Guid.NewGuid.ToString
        Query("INSERT INTO Jobs (GUID, Status) VALUES ($1, 'Queued')", guid)
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(ExeFolder, "OCRJpg.exe") & """ " & guid & " " & String.Join(" ", Args.Select(Function(a) """" & a & """")))
        start.UseShellExecute = False
        Using p = Process.Start(start)
            p.WaitForExit()
        End Using
        ' Indexing (0) assumes the program left the row in place. The column order is what the
        ' tests' Take(2) and Take(3) rely on.
        Return Query("SELECT Status, StatusPercent, CurrentPage, LastAccessed FROM Jobs WHERE GUID = $1", guid)(0)
    End Function

    Private Shared Function NewCatalogID() As String
        Return CStr(New Random().Next(1000000, 2000000000))
    End Function

    <Fact>
    Public Sub RecognisesEveryPageIntoSpots()
        Dim catalogID As String = NewCatalogID()
        Dim tempFiles = Directory.GetFiles(ExeFolder, "*-*-*-*-*.xml")
        Dim job = RunJob(Pages, catalogID, "5")

        ' Assert.Equal compares the boxed values, so StatusPercent must read back as a Single and
        ' CurrentPage as an Integer.
        Assert.Equal({"Finished", 100.0F, 6}, job.Take(3).ToArray())
        Dim spots = Query("SELECT PageNo, X1, Y1, X2, Y2, Text FROM Spots WHERE CatalogID = $1 ORDER BY PageNo, Y1", CInt(catalogID))
        ' Page numbers start at the given 5: the first page has two paragraphs and the second has
        ' one.
        Assert.Equal({5, 5, 6}, spots.Select(Function(s) CInt(s(0))).ToArray())
        Assert.Equal("Page one starts with a paragraph about winter roads.", spots(0)(5))
        Assert.Equal("Its second paragraph speaks of summer gardens.", spots(1)(5))
        Assert.Equal("Page two holds a single paragraph on autumn leaves.", spots(2)(5))
        For Each s In spots
            ' InRange is inclusive, so the -1 requires X1 < X2 and Y1 < Y2. Every box must also
            ' lie within 445 by 576.
            Assert.InRange(CInt(s(1)), 0, CInt(s(3)) - 1)
            Assert.InRange(CInt(s(3)), 0, 445)
            Assert.InRange(CInt(s(2)), 0, CInt(s(4)) - 1)
            Assert.InRange(CInt(s(4)), 0, 576)
        Next
        Assert.Equal(tempFiles, Directory.GetFiles(ExeFolder, "*-*-*-*-*.xml"))
    End Sub

    ''' <summary>
    ''' Covers a missing image and a catalog ID that is not a number. Both runs must end as Error at
    ''' 100 percent.
    ''' </summary>
    <Theory>
    <InlineData("missing.jpg", "1")>
    <InlineData("pages.tif", "abc")>
    Public Sub MarksAFailedJob(ByVal FileName As String, ByVal CatalogID As String)
        Dim job = RunJob(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, FileName), CatalogID)

        Assert.Equal({"Error", 100.0F}, job.Take(2).ToArray())
    End Sub

    <Fact>
    Public Sub KeepsARunLog()
        Dim catalogID As String = NewCatalogID()
        Dim before As Integer = If(File.Exists(LogFile), File.ReadAllLines(LogFile).Length, 0)

        RunJob(Path.Combine(ExeFolder, "missing.jpg"), catalogID)

        Dim added = File.ReadAllLines(LogFile).Skip(before).ToArray()
        ' Only lines added by this run are checked. A log line is time, level and message joined
        ' by tabs, so the first one must end with the catalog ID.
        Assert.EndsWith(vbTab & catalogID, added(0))
        Assert.Contains(added, Function(l) l.Contains("missing.jpg"))
    End Sub

    <Fact>
    Public Sub RunWithTwoArgumentsLeavesJobAndLogAlone()
        Dim before As String = If(File.Exists(LogFile), File.ReadAllText(LogFile), "")

        Dim job = RunJob(Pages)

        ' With only the file argument, the row stays Queued and the other three columns stay NULL,
        ' read back as DBNull.
        Assert.Equal({"Queued", DBNull.Value, DBNull.Value, DBNull.Value}, job)
        Assert.Equal(before, If(File.Exists(LogFile), File.ReadAllText(LogFile), ""))
    End Sub

    ''' <summary>
    ''' 2000x1000 scales by min(0.2, 0.576) = 0.2 to 400x200. For 200x100, min(2.225, 5.76) is
    ''' capped at 1. For 100x200 with enlarging allowed, min(4.45, 2.88) gives 288x576.
    ''' </summary>
    <Theory>
    <InlineData(2000, 1000, 400, 576, False, 400, 200)>
    <InlineData(200, 100, 445, 576, False, 200, 100)>
    <InlineData(100, 200, 445, 576, True, 288, 576)>
    Public Sub ProportionallyResizeFitsKeepingTheRatio(ByVal Width As Integer, ByVal Height As Integer, ByVal MaxWidth As Integer, ByVal MaxHeight As Integer, ByVal AllowEnlarge As Boolean, ByVal ExpectedWidth As Integer, ByVal ExpectedHeight As Integer)
        Dim newWidth, newHeight As Integer
        ProportionallyResize(Width, Height, MaxWidth, MaxHeight, newWidth, newHeight, AllowEnlarge)

        Assert.Equal({ExpectedWidth, ExpectedHeight}, {newWidth, newHeight})
    End Sub

End Class
