
''' <summary>
''' Runs the service in process and drives it over TCP as a client would. Ask frames a command with
''' one UtsWebPacket and reads whole packets off the same stream until one matches the request by
''' command and serial number. The single test walks the task, log-level, file, app-status and
''' heartbeat commands in turn, then stops the service and checks that the added task was saved to
''' the settings file.
''' </summary>
Public Class UtsServiceTests
    ''' <summary>
    ''' Sends a command and reads packets until its answer, past the UploadTaskStatus that the
    ''' service pushes.
    ''' </summary>
    Private Shared Function Ask(client As TcpClient, packet As UtsWebPacket, cmd As UtsWebPacket.Commands, param As String) As String
        Dim request = packet.FillPacket(cmd, Text.Encoding.UTF8.GetBytes(param))
        client.GetStream().Write(request, 0, request.Length)
        Dim reader As New BinaryReader(client.GetStream())
        Do
            ' The head is read first because the parameter length it carries says how many bytes
            ' remain in this packet; ToUInt16 reads those two bytes low byte first.
            Dim head = reader.ReadBytes(UtsWebPacket.PacketBits.Param)
            Dim answer = head.Concat(reader.ReadBytes(BitConverter.ToUInt16(head, UtsWebPacket.PacketBits.ParamLength))).ToArray
            Assert.True(packet.CheckPacket(answer))
            If answer(UtsWebPacket.PacketBits.Command) = cmd Then
                ' The answer must echo the request's serial number, which ties it to this call.
                Assert.Equal(request(UtsWebPacket.PacketBits.SerialNumber), answer(UtsWebPacket.PacketBits.SerialNumber))
                Return Text.Encoding.UTF8.GetString(answer, UtsWebPacket.PacketBits.Param, answer.Length - UtsWebPacket.PacketBits.Param)
            End If
        Loop
    End Function

    <Fact>
    Public Sub Service_AnswersOverTcpAndKeepsItsTasks()
        ' Each run uses a new temporary local database file and removes any saved settings, so the
        ' service starts with none.
        UtsDb.LocalConnString = TestDb.NewLocalConnString()
        Dim settingsPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ServiceSettings.xml")
        File.Delete(settingsPath)
        Dim taskFile = Path.GetTempFileName()
        Dim service As New UtsService
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
        ' OnStart and OnStop are not public, so they are called by reflection, and OnStart gets an
        ' empty argument array.
        GetType(UtsService).GetMethod("OnStart", flags).Invoke(service, {New String() {}})
        Try
            Using client As New TcpClient("127.0.0.1", CInt(Configuration.ConfigurationManager.AppSettings("ServicePort")))
                Dim packet As New UtsWebPacket
                Assert.Contains("""Name"":""F1""", Ask(client, packet, UtsWebPacket.Commands.AddServiceTask, "{""Type"":""watchFile"",""Name"":""F1"",""Interval"":""60"",""Path"":" & Newtonsoft.Json.JsonConvert.ToString(taskFile) & "}"))
                Dim list = Ask(client, packet, UtsWebPacket.Commands.GetServiceTask, "")
                Assert.Contains("DbSync_Default", list)
                Assert.Contains("F1", list)
                ' Task X was never added, so an answer starting with Error: is expected.
                Assert.StartsWith("Error:", Ask(client, packet, UtsWebPacket.Commands.StartServiceTask, "X"))

                Assert.Equal("Warning", Ask(client, packet, UtsWebPacket.Commands.SetLogType, "Warning"))
                Assert.Equal("Warning", Ask(client, packet, UtsWebPacket.Commands.GetLogType, ""))
                Assert.Equal("Debug", Ask(client, packet, UtsWebPacket.Commands.SetLogType, "Debug"))

                ' The JSON text decodes to {}, a newline and {}, which is five characters, the
                ' size that both this answer and ReadFileSize report.
                Assert.Equal("5", Ask(client, packet, UtsWebPacket.Commands.UploadFile, "{""Name"":""F1"",""Text"":""{}\n{}""}"))
                Assert.Equal("5", Ask(client, packet, UtsWebPacket.Commands.ReadFileSize, "F1"))
                Assert.StartsWith("Error:", Ask(client, packet, UtsWebPacket.Commands.UploadFile, "{""Name"":""X"",""Text"":""{}""}"))

                Assert.Equal("", Ask(client, packet, UtsWebPacket.Commands.UploadAppStatus, "{""Name"":""App1"",""Status"":""Started"",""Version"":""2""}"))
                Assert.Contains("{""Name"":""App1"",""ProjectName"":"""",""StationName"":"""",""TestPlan"":"""",""Version"":""2"",""Status"":""Started""}", Ask(client, packet, UtsWebPacket.Commands.GetAppStatus, ""))

                ' A packet with a bad check value is dropped; the next one is answered.
                Dim bad = packet.FillPacket(UtsWebPacket.Commands.Heartbeat, New Byte() {})
                ' Adding one to the check value, wrapped to a byte, makes the packet fail its
                ' check without changing its length.
                bad(UtsWebPacket.PacketBits.CheckValue) = CByte((bad(UtsWebPacket.PacketBits.CheckValue) + 1) And &HFF)
                client.GetStream().Write(bad, 0, bad.Length)
                Assert.Equal("1", Ask(client, packet, UtsWebPacket.Commands.Heartbeat, ""))
            End Using
        Finally
            ' Cleanup runs even if an assertion failed, and OnStop runs before the settings file
            ' is read.
            ServiceLog.LogType = ServiceLog.LogTypeEnum.Debug
            GetType(UtsService).GetMethod("OnStop", flags).Invoke(service, Nothing)
            File.Delete(taskFile)
        End Try
        Assert.Contains("<TaskName>F1</TaskName>", File.ReadAllText(settingsPath))
    End Sub
End Class
