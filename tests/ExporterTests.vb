''' <summary>
''' Each test works in a fresh folder under the temp path: Run fills a SQLite file, writes a task
''' file and the settings of its map sources, then calls JflToOleExporter.GenerateBatchJFLS on that
''' folder. The test then checks what the exporter left under outbox and wmscache, and the progress
''' messages gathered in _messages. xUnit makes a new instance for each test, so each test gets its
''' own _root and an empty message list.
''' </summary>
Public Class ExporterTests
    ''' <summary>
    ''' The "N" format gives a folder name of hex digits only, different for each instance.
    ''' </summary>
    Private ReadOnly _root As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Private ReadOnly _messages As New List(Of String)

    ' Makes roads.db from the statements, a task file naming WMS1 to WMS3, and runs the task.
    Private Function Run(ByVal sStatements As String, Optional ByVal sDatabase As String = "roads.db") As Boolean
        IO.Directory.CreateDirectory(_root)
        Using cn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & PathOf("roads.db"))
            cn.Open()
            ' The test's statements follow the CREATE in the same command, so the table exists
            ' before its rows are inserted or it is altered.
            Using cmd As New Mono.Data.Sqlite.SqliteCommand("CREATE TABLE roads (FOID TEXT, UserName TEXT, Name TEXT, GEOM TEXT);" & sStatements, cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' sDatabase only changes the file the task connects to; roads.db is always built, so a
        ' test can point the task at a file that is absent.
        IO.File.WriteAllLines(PathOf("task.txt"), {
            "CONNECTION=Provider=SQLOLEDB;Data Source=" & PathOf(sDatabase),
            "SQL=SELECT FOID, UserName, Name, GEOM FROM roads WHERE Name <> 'x'",
            "FEATURE=Road", "WMS1=Streets", "WMS2=Aerial", "WMS3=Topo"})
        ' Aerial gets no settings file. Streets has empty TILEM and TILEPIX, and the request test
        ' expects 89.6 and 256 for them.
        IO.File.WriteAllLines(PathOf("Streets.txt"), {"ROOTURL=http://localhost/wms?l=\''s\''", "TILEM=", "TILEPIX="})
        IO.File.WriteAllLines(PathOf("Topo.txt"), {"ROOTURL=http://localhost/topo", "TILEM=1", "TILEPIX=2"})
        Dim exporter As New miveVel.JflToOleExporter
        AddHandler exporter.eProgress, Sub(sMsg) _messages.Add(sMsg)
        Return exporter.GenerateBatchJFLS(_root, "task.txt")
    End Function

    Private Function PathOf(ParamArray sParts As String()) As String
        Return IO.Path.Combine(_root, IO.Path.Combine(sParts))
    End Function

    <Fact>
    Public Sub EachRowBecomesAJobFile()
        Assert.True(Run("INSERT INTO roads VALUES ('F1', 'alice', 'Main ""St"" \ 1', 'LINESTRING (1 2, 3 4)');"))
        Assert.Equal({
            "{""_JOBID"":""F1"",""_DESCRIPTION"":""Master Console Generated Job"",""_USERNAME"":""alice"",""_PRIORITY"":"""",""_DUEDATE"":""""},",
            "{""_CLASS"":""Road"",""_FOID"":""F1"",""UserName"":""alice"",""Name"":""Main \""St\"" \\ 1"",""_GEOM"":""LINESTRING(1 2,3 4)""},"},
            IO.File.ReadAllLines(PathOf("outbox", "alice", "F1.JFL")))
        Assert.Equal("F1 generated", _messages(0))
    End Sub

    <Fact>
    Public Sub RequestsGoToEachSourceUntilTheListBreaks()
        Assert.True(Run("INSERT INTO roads VALUES ('F1', 'alice', 'a', 'LINESTRING (100 200, 300 400)'), ('F2', 'bob', 'b', 'POINT (5 6)');"))
        ' The box grows by 50 on X and Y but not Z: the line spans 100..300 by 200..400, which
        ' gives 50,150 to 350,450, and the point 5 6 gives -45,-44 to 55,56.
        Assert.Equal({"50,150,0,350,450,0", "http://localhost/wms?l=""s""", "Streets", "89.6", "256"},
                     IO.File.ReadAllLines(PathOf("wmscache", "alice", "F1$Streets.wmsreq")))
        Assert.Equal("-45,-44,0,55,56,0", IO.File.ReadAllLines(PathOf("wmscache", "bob", "F2$Streets.wmsreq"))(0))
        ' Aerial has no .txt file, so Topo after it is never reached.
        Assert.Equal(2, IO.Directory.GetFiles(PathOf("wmscache"), "*", IO.SearchOption.AllDirectories).Length)
        Assert.Equal({"F1 generated", "Queuing F1 Streets", "F2 generated", "Queuing F2 Streets"}, _messages)
    End Sub

    <Fact>
    Public Sub RerunKeepsTheJobAndRewritesItsRequestsOverAllItsFeatures()
        ' The job file already exists, so the exporter leaves it untouched. Its request box comes
        ' from every _GEOM in that file, not from the database row.
        Dim sJob As String = PathOf("outbox", "alice", "F1.JFL")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sJob))
        Dim sLines As String() = {"{""_JOBID"":""F1""},",
            "{""_GEOM"":""LINESTRING(0 0,10 10)""},",
            "{""_GEOM"":""POLYGON ((20 -5, 30 -5, 30 5, 20 -5))""},",
            "{""_GEOM"":""POINT (15 40 2)""},"}
        IO.File.WriteAllLines(sJob, sLines)
        Assert.True(Run("INSERT INTO roads VALUES ('F1', 'alice', 'a', 'POINT (999 999)');"))
        Assert.Equal(sLines, IO.File.ReadAllLines(sJob))
        ' The vertices span X 0..30, Y -5..40 and Z 0..2; growing X and Y by 50 gives -50,-55,0 to
        ' 80,90,2.
        Assert.Equal("-50,-55,0,80,90,2", IO.File.ReadAllLines(PathOf("wmscache", "alice", "F1$Streets.wmsreq"))(0))
        Assert.Equal({"F1 skipped", "Queuing F1 Streets"}, _messages)
    End Sub

    <Fact>
    Public Sub ConnectionThatCannotOpenWritesNothing()
        ' ShowError writes to Console.Error. The Finally restores the old writer so later tests
        ' keep real error output.
        Dim errors As New IO.StringWriter
        Dim oldError As IO.TextWriter = Console.Error
        Console.SetError(errors)
        Try
            Assert.False(Run("INSERT INTO roads VALUES ('F1', 'alice', 'a', 'POINT (1 1)');", "missing.db"))
        Finally
            Console.SetError(oldError)
        End Try
        Assert.StartsWith("CONNECT FAIL:", errors.ToString)
        Assert.False(IO.Directory.Exists(PathOf("outbox")))
        ' The connection asks for FailIfMissing, so the failed Open must not create the file.
        Assert.False(IO.File.Exists(PathOf("missing.db")))
    End Sub

    <Fact>
    Public Sub FailingQueryStillClosesTheDatabase()
        ' After the rename the task's SELECT fails. The check reads /proc/self/fd, which exists
        ' only on Linux, to find any descriptor still open on roads.db.
        Assert.ThrowsAny(Of Exception)(Function() Run("ALTER TABLE roads RENAME TO streets;"))
        Dim openFiles = From f In IO.Directory.GetFiles("/proc/self/fd") Let link = New Mono.Unix.UnixSymbolicLinkInfo(f)
                        Where link.Exists Select link.ContentsPath
        Assert.DoesNotContain(PathOf("roads.db"), openFiles)
    End Sub

    <Fact>
    Public Sub RowWithoutUserNameOrFoidGivesNoJob()
        ' An empty UserName and a NULL FOID each give no job, no request and no message, and the
        ' run still reports success.
        Assert.True(Run("INSERT INTO roads VALUES ('F1', '', 'a', 'POINT (1 1)'), (NULL, 'bob', 'b', 'POINT (1 1)');"))
        Assert.Empty(IO.Directory.GetFiles(PathOf("outbox"), "*", IO.SearchOption.AllDirectories))
        Assert.False(IO.Directory.Exists(PathOf("wmscache")))
        Assert.Empty(_messages)
    End Sub
End Class
