''' <summary>
''' Checks three separate pieces. UtsAppManager's app registry and client binding are checked first.
''' ServiceGroupManager's list of live services, ordered by index and aged out by LastTime, comes
''' next. Last is ServiceConfig.UpdateServiceInfo writing its row to uts_manage.DataServiceList,
''' including an error recorded through ServiceError.
''' </summary>
Public Class ManagerTests
    <Fact>
    Public Sub UtsAppManager_BindsClientsToApps()
        Dim apps As New UtsAppManager
        Dim first As New UtsApp With {.Name = "A", .Version = "1"}
        apps.AddApp(first)
        ' A second app named A does not replace the first: GetApp still returns the first object.
        apps.AddApp(New UtsApp With {.Name = "A", .Version = "2"})
        Assert.Same(first, apps.GetApp("A"))
        Assert.Equal("", apps.GetApp("B").Name)
        Assert.True(apps.AppExists("B"))

        Dim client As New TcpClient
        first.Status = UtsApp.AppStatus.Started
        first.Client = client
        apps.BindClientAndApp(client, first)
        ' Binding an already bound client to another app leaves the first bind in place.
        apps.BindClientAndApp(client, apps.GetApp("B"))
        Assert.Same(first, apps.GetClientBindApp(client))

        apps.CancelClientBind(client)
        Assert.Null(apps.GetClientBindApp(client))
        ' Cancelling the bind also marks the app Closed and drops its Client.
        Assert.Equal(UtsApp.AppStatus.Closed, first.Status)
        Assert.Null(first.Client)
        Assert.Equal(2, apps.GetAllApps.Count)
    End Sub

    <Fact>
    Public Sub ServiceGroupManager_KeepsAliveServicesInOrder()
        Dim group As New ServiceGroupManager
        Dim stale As New OtherService(7, 1)
        group.Add(stale)
        group.Add(New OtherService(2, 1))
        group.Add(New OtherService(5, 9))
        group.Add(New OtherService(5, 10))
        Assert.True(group.CheckServiceSendIndex(5, 9))
        Assert.False(group.CheckServiceSendIndex(4, 9))
        ' The indexes come out sorted and without duplicates. Services added as 7, 2, 5 and 5 give
        ' 2,5,7.
        Assert.Equal("2,5,7", group.GetAliveServiceIndexString)

        ' A LastTime 31 seconds old makes CheckAliveService drop service 7; adding index 7 again
        ' brings it back.
        stale.LastTime = Now.AddSeconds(-31)
        group.CheckAliveService()
        Assert.Equal("2,5", group.GetAliveServiceIndexString)
        group.Add(New OtherService(7, 2))
        Assert.Equal("2,5,7", group.GetAliveServiceIndexString)
    End Sub

    <Fact>
    Public Sub ServiceConfig_UpdateServiceInfo_WritesRowAndSendsErrorOnce()
        Dim config As New ServiceConfig With {.CacheCount = 4, .NetworkNeiborhood = "2,5"}
        ' ServiceError.RecodeError reaches the config only through this field, so it must be set
        ' before the error is recorded.
        ServiceError.Config = config
        ServiceError.RecodeError("DbSync", "boom")
        config.UpdateServiceInfo()
        Using remote = TestDb.Remote()
            Const row = "SELECT concat_ws('|', ver, cache, neiborhood, errMsg) FROM uts_manage.DataServiceList WHERE sIndex = 1"
            ' The error is sent as type and message joined by a comma, beside version, cache count
            ' 4 and neighborhood 2,5.
            Assert.Equal($"{config.DsVerString}|4|2,5|DbSync,boom", TestDb.Scalar(remote, row))
            remote.ExecuteNonQuery("UPDATE uts_manage.DataServiceList SET errMsg = '' WHERE sIndex = 1")
            config.UpdateServiceInfo()
            ' After the remote errMsg is cleared, a second update leaves it empty, so a recorded
            ' error is sent only once.
            Assert.Equal($"{config.DsVerString}|4|2,5|", TestDb.Scalar(remote, row))
        End Using
    End Sub
End Class
