''' <summary>
''' Runs DbSynchronizer against the configured remote MySQL databases and a fresh local SQLite
''' database for each test. Sync builds the parameters for one pass from the UtsDb settings plus the
''' test's local connection string. Queue puts statements into the local CacheTable as pending
''' uploads. The first test walks one pair of tables through four passes: first copy, same revision,
''' new revision, and an unreadable row. The second checks that a failing statement halts the
''' upload. Both tests change shared uts_customer tables, so they depend on tests never running in
''' parallel.
''' </summary>
Public Class DbSynchronizerTests
    ''' <summary>
    ''' p is declared without New and its fields are set directly. This works only while SyncParam
    ''' is a structure; if it were a class, p would be Nothing here.
    ''' </summary>
    Private Shared Sub Sync(localConn As String)
        Dim p As DbSynchronizer.SyncParam
        p.LocalType = DbExecutor.DbTypeEnum.Sqlite
        p.LocalConnString = localConn
        p.RemoteType = DbExecutor.DbTypeEnum.Mysql
        p.RemoteConnString = UtsDb.RemoteConnString
        p.PublicDb = UtsDb.RemotePublicDb
        p.PrivateDb = UtsDb.RemotePrivateDb
        ' In VB a statement cannot begin with New, so Call is needed to run SyncDatabase on the
        ' new object.
        Call New DbSynchronizer(p).SyncDatabase()
    End Sub

    ''' <summary>
    ''' CreateTableString is run before each batch so that the insert finds the table. Each
    ''' statement becomes one row holding only SqlText, and the rows keep their insert order. The
    ''' second test reads that order back from the IDs.
    ''' </summary>
    Private Shared Sub Queue(local As DbExecutor, ParamArray statements() As String)
        local.ExecuteNonQuery(DbTableModel.LocalPrivate.CacheTable.CreateTableString())
        For Each statement In statements
            local.ExecuteNonQuery(local.CmdHelper.Insert("CacheTable", New Dictionary(Of String, String) From {{"SqlText", statement}}))
        Next
    End Sub

    <Fact>
    Public Sub SyncDatabase_UploadsQueueAndBringsDownRegisteredTables()
        Dim conn = TestDb.NewLocalConnString()
        Using remote = TestDb.Remote(), local = TestDb.Local(conn)
            ' T_All is registered with sync type all and T_New with sync type new, both at
            ' revision 1. The LIKE pattern escapes the underscore, so only SyncList rows that
            ' start with T_ are removed. T_New gets an UpdateTime column, which later steps push
            ' one minute ahead to mark rows as changed.
            remote.ExecuteNonQuery("DROP TABLE IF EXISTS uts_customer.T_All, uts_customer.T_New;
                CREATE TABLE uts_customer.T_All (ID BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY, Name VARCHAR(20));
                CREATE TABLE uts_customer.T_New (ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, Name VARCHAR(20), UpdateTime DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP);
                INSERT INTO uts_customer.T_All (Name) VALUES ('a'), ('b');
                INSERT INTO uts_customer.T_New (Name) VALUES ('x');
                DELETE FROM uts_customer.SyncList WHERE TableName LIKE 'T\_%';
                INSERT INTO uts_customer.SyncList VALUES ('T_All', '1', 'all'), ('T_New', '1', 'new')")
            Queue(local, "INSERT INTO uts_customer.T_All (Name) VALUES ('up')")

            Sync(conn)
            ' A count of 0 means every queued statement was uploaded and then removed from
            ' CacheTable.
            Assert.Equal("0", TestDb.Scalar(local, "SELECT count(*) FROM CacheTable"))
            Assert.Equal("3", TestDb.Scalar(local, "SELECT count(*) FROM T_All WHERE Name IN ('a', 'b', 'up')"))
            Assert.Equal("x", TestDb.Scalar(local, "SELECT Name FROM T_New"))
            Assert.Equal("1", TestDb.Scalar(local, "SELECT RevisionID FROM SyncList WHERE TableName = 'T_New'"))

            ' While the revision is the same nothing comes down again.
            remote.ExecuteNonQuery("UPDATE uts_customer.T_New SET Name = 'y', UpdateTime = NOW() + INTERVAL 1 MINUTE;
                INSERT INTO uts_customer.T_New (Name, UpdateTime) VALUES ('z', NOW() + INTERVAL 1 MINUTE);
                INSERT INTO uts_customer.T_All (Name) VALUES ('c')")
            Sync(conn)
            ' The remote T_All now holds a, b, up and c, but the local copy keeps 3 rows because
            ' the revision is still 1.
            Assert.Equal("3", TestDb.Scalar(local, "SELECT count(*) FROM T_All"))
            Assert.Equal("x", TestDb.Scalar(local, "SELECT group_concat(Name) FROM T_New"))

            ' A new revision copies an "all" table whole and brings a "new" table's changed and added rows.
            remote.ExecuteNonQuery("UPDATE uts_customer.SyncList SET RevisionID = '2' WHERE TableName LIKE 'T\_%'")
            Sync(conn)
            ' Revision 2 copies T_All whole: a, b, up and c give 4 rows.
            Assert.Equal("4", TestDb.Scalar(local, "SELECT count(*) FROM T_All"))
            ' In T_New, x was renamed to y under the same ID and z was added. Ordered by ID, the
            ' list reads y,z, so the changed row replaced x rather than being added beside it.
            Assert.Equal("y,z", TestDb.Scalar(local, "SELECT group_concat(Name) FROM (SELECT Name FROM T_New ORDER BY ID)"))
            Assert.Equal("2", TestDb.Scalar(local, "SELECT RevisionID FROM SyncList WHERE TableName = 'T_All'"))

            ' A row that can't be read stops the copy; the local table and its revision stay as they were.
            remote.ExecuteNonQuery("ALTER TABLE uts_customer.T_All ADD COLUMN Made DATETIME;
                UPDATE uts_customer.T_All SET Made = '0000-00-00' WHERE Name = 'c';
                UPDATE uts_customer.SyncList SET RevisionID = '3' WHERE TableName = 'T_All'")
            Sync(conn)
            Assert.Equal("4", TestDb.Scalar(local, "SELECT count(*) FROM T_All"))
            Assert.Equal("2", TestDb.Scalar(local, "SELECT RevisionID FROM SyncList WHERE TableName = 'T_All'"))
            ' Removing T_All from SyncList keeps later passes from meeting the unreadable row
            ' again.
            remote.ExecuteNonQuery("DELETE FROM uts_customer.SyncList WHERE TableName = 'T_All'")
        End Using
    End Sub

    <Fact>
    Public Sub SyncDatabase_FailingStatementStopsUploadAndStaysQueued()
        Dim conn = TestDb.NewLocalConnString()
        Using remote = TestDb.Remote(), local = TestDb.Local(conn)
            ' A duplicate column (1060) is passed over; the missing table stops the upload.
            Queue(local, "ALTER TABLE uts_customer.ProjectList ADD COLUMN ProjectName TEXT",
                  "INSERT INTO uts_customer.NoSuchTable VALUES (1)",
                  "UPDATE uts_customer.SyncList SET SyncType = SyncType")
            Sync(conn)
            ' The queue holds IDs 1 to 3. ID 1 hits the duplicate column and is dropped as done.
            ' ID 2 fails and stops the upload, so 3 is never tried and 2,3 stay queued.
            Assert.Equal("2,3", TestDb.Scalar(local, "SELECT group_concat(ID) FROM CacheTable"))
        End Using
    End Sub
End Class
