
''' <summary>
''' Checks ServiceTasks as a registry of named tasks built from string dictionaries. It checks the
''' AddTask, UpdateTask, DelTask and ClearTask events, the error messages of Add, and that GetParams
''' output fed back to Add rebuilds each task. It also checks that ServiceSettings survives an
''' XmlSerializer round trip with both task types.
''' </summary>
Public Class ServiceTasksTests
    ''' <summary>
    ''' Takes alternating keys and values: Info("Type", "dbSync", "Name", "S1") gives {Type: dbSync,
    ''' Name: S1}. An odd count fails at pairs(i + 1), and a repeated key fails in Dictionary.Add.
    ''' </summary>
    Private Shared Function Info(ParamArray pairs() As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i = 0 To pairs.Length - 1 Step 2
            d.Add(pairs(i), pairs(i + 1))
        Next
        Return d
    End Function

    <Fact>
    Public Sub Add_FromDictionaryOfEachType_AndBackFromGetParams()
        Dim tasks As New ServiceTasks
        Dim events As New List(Of String)
        AddHandler tasks.AddTask, Sub(p) events.Add("add " & p("Name"))
        AddHandler tasks.UpdateTask, Sub(p) events.Add("update " & p("Interval"))
        AddHandler tasks.DelTask, Sub(name) events.Add("del " & name)
        AddHandler tasks.ClearTask, Sub() events.Add("clear")

        tasks.Add(Info("Type", "dbSync", "Name", "S1", "Interval", "7"), False)
        tasks.Add(Info("Type", "watchFile", "Name", "F1", "Interval", "2", "Path", "/tmp/f1"), False)
        Assert.Equal("SyncTask", tasks.GetTaskParams("S1")("Type"))
        Assert.Equal("7", tasks.GetTaskParams("S1")("Interval"))
        Assert.Equal("/tmp/f1", tasks.GetTaskParams("F1")("Path"))

        ' GetParams, passed back to Add, restores each task.
        Dim copy As New ServiceTasks
        For Each p In tasks.GetAllTasksParam
            copy.Add(p, False)
        Next
        Assert.Equal(tasks.GetTaskParams("F1"), copy.GetTaskParams("F1"))
        Assert.Equal("7", copy.GetTaskParams("S1")("Interval"))

        tasks.SetTaskParams("S1", Info("Interval", "9"))
        ' Interval "ten" is rejected with an Exception and Interval stays 9. Since the expected
        ' events hold only one update, the failed call raises no UpdateTask.
        Assert.Throws(Of Exception)(Sub() tasks.SetTaskParams("S1", Info("Interval", "ten")))
        Assert.Equal("9", tasks.GetTaskParams("S1")("Interval"))
        tasks.RemoveAt("F1")
        tasks.Clear()
        ' The events are expected exactly in call order. Add with False still raises AddTask, and
        ' RemoveAt and Clear each raise their own event once.
        Assert.Equal({"add S1", "add F1", "update 9", "del F1", "clear"}, events)
    End Sub

    <Fact>
    Public Sub Add_Errors()
        Dim tasks As New ServiceTasks
        tasks.Add(Info("Type", "dbSync", "Name", "S1"), False)
        Assert.Equal("AddTask Invalid TaskInfo", Assert.Throws(Of Exception)(Sub() tasks.Add(Info("Type", "dbSync"), False)).Message)
        Assert.Equal("Unknown Type:ftp", Assert.Throws(Of Exception)(Sub() tasks.Add(Info("Type", "ftp", "Name", "X"), False)).Message)
        ' Task names must be unique across types: a watchFile task cannot reuse the name of a
        ' dbSync task.
        Assert.Equal("TaskName S1 already exists!", Assert.Throws(Of Exception)(Sub() tasks.Add(Info("Type", "watchFile", "Name", "S1"), False)).Message)
        Assert.Throws(Of Exception)(Sub() tasks.GetTaskParams("X"))
    End Sub

    <Fact>
    Public Sub ServiceSettings_XmlRoundTripHoldsBothTaskTypes()
        Dim settings As New ServiceSettings
        ' Tasks is typed by the base class. XmlSerializer must know the derived types to write
        ' them, and the asserts check that each one comes back as its own type with Interval and
        ' FilePath.
        settings.Tasks.Add(New DbSyncServiceTask("S1", Info("Interval", "3")))
        settings.Tasks.Add(New ListenJsonFileServiceTask("F1", Info("Interval", "4", "Path", "/tmp/f1")))
        Dim serializer As New XmlSerializer(GetType(ServiceSettings))
        Dim text As New StringWriter
        serializer.Serialize(text, settings)
        Dim back As ServiceSettings = serializer.Deserialize(New StringReader(text.ToString))

        Dim sync = Assert.IsType(Of DbSyncServiceTask)(back.Tasks(0))
        Assert.Equal("S1", sync.TaskName)
        Assert.Equal(3, sync.Interval)
        Dim file = Assert.IsType(Of ListenJsonFileServiceTask)(back.Tasks(1))
        Assert.Equal("/tmp/f1", file.FilePath)
        Assert.Equal(4, file.Interval)
    End Sub
End Class
