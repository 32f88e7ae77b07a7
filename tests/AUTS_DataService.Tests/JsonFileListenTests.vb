''' <summary>
''' Feeds JsonFileListen.ReadFile a file of JSON lines against a fresh local SQLite database, then
''' uploads the resulting queue to the remote side with DbSynchronizer. It also checks that ReadFile
''' throws for a missing file. Finally it runs ListenJsonFileServiceTask once with a local database
''' that cannot be opened. The local ProjectList and StationList rows map project P to 3 and station
''' S to 5, so good records land in TestLog_3_5.
''' </summary>
Public Class JsonFileListenTests
    <Fact>
    Public Sub ReadFile_StoresGoodRecordsQueuedForUpload()
        Using remote = TestDb.Remote(), local = TestDb.Local(TestDb.NewLocalConnString())
            remote.ExecuteNonQuery("DROP TABLE IF EXISTS uts_customer.TestLog_3_5")
            local.ExecuteNonQuery("CREATE TABLE ProjectList (ID integer, ProjectName text); INSERT INTO ProjectList VALUES (3, 'P');
                CREATE TABLE StationList (ID integer, ProjectID integer, StationName text); INSERT INTO StationList VALUES (5, 3, 'S')")
            Dim file = Path.GetTempFileName()
            ' Of the five lines, the test expects only the three with project P to be stored. The
            ' line that is not JSON and the line for the unknown project Q are skipped, yet
            ' ReadFile still returns True and empties the file.
            IO.File.WriteAllLines(file, {
                "{""ProjectName"":""P"",""StationName"":""S"",""SN"":""A1"",""OrderID"":"""",""Log"":""C:\it's""}",
                "not json",
                "{""ProjectName"":""Q"",""StationName"":""S"",""SN"":""B1""}",
                "{""ProjectName"":""P"",""StationName"":""S"",""SN"":""A2"",""Result"":""Pass""}",
                "{""ProjectName"":""P"",""StationName"":""S"",""SN"":""A3"",""Log"":""D:\\b \""q\""""}"})

            Assert.True(New JsonFileListen().ReadFile(local, file))
            Assert.Equal("", IO.File.ReadAllText(file))
            Assert.Equal("A1,A2,A3", TestDb.Scalar(local, "SELECT group_concat(SN) FROM TestLog_3_5"))
            Assert.Equal("D:\b ""q""", TestDb.Scalar(local, "SELECT Log FROM TestLog_3_5 WHERE SN = 'A3'"))
            ' A1's OrderID is an empty string, and no OrderID column appears, so the test expects
            ' empty values to be left out of the row.
            Assert.False(local.ExecuteDataTable("SELECT * FROM TestLog_3_5").Columns.Contains("OrderID"))

            ' The queue makes the same table, columns and rows on the remote side.
            Call New DbSynchronizer(Nothing).SyncDatabase(local, remote, UtsDb.RemotePublicDb, UtsDb.RemotePrivateDb)
            Assert.Equal("0", TestDb.Scalar(local, "SELECT count(*) FROM CacheTable"))
            ' A1's Log contains an apostrophe, which must survive the SQL text queued for upload.
            Assert.Equal("C:\it's", TestDb.Scalar(remote, "SELECT Log FROM uts_customer.TestLog_3_5 WHERE SN = 'A1'"))
            Assert.Equal("Pass", TestDb.Scalar(remote, "SELECT Result FROM uts_customer.TestLog_3_5 WHERE SN = 'A2'"))

            ' A missing file is expected to throw, not to return False.
            Assert.ThrowsAny(Of Exception)(Function() New JsonFileListen().ReadFile(local, file & ".missing"))

            ' The task's pass on a local database that can't be opened is logged and leaves the file as it is.
            IO.File.WriteAllText(file, "{}")
            Dim localConn = UtsDb.LocalConnString
            ' LocalConnString is shared settings state, so it is restored in Finally even when the
            ' task fails. This keeps the unopenable path from leaking into other tests.
            UtsDb.LocalConnString = "Data Source=/nonexistent/uts.db"
            Try
                Dim task As New ListenJsonFileServiceTask("F", New Dictionary(Of String, String) From {{"Interval", "0"}, {"Path", file}})
                task.Start()
                ' With Interval 0, 300 ms gives the task time for at least one pass before Stop.
                Threading.Thread.Sleep(300)
                task.Stop()
            Finally
                UtsDb.LocalConnString = localConn
            End Try
            Assert.Equal("{}", IO.File.ReadAllText(file))
        End Using
    End Sub
End Class
