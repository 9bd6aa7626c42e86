''' <summary>
''' One test a job of the service, run as mono-service runs it.
''' </summary>
Public Class ServiceTests

    Private Shared ReadOnly InstallIDBytes() As Byte = Text.Encoding.UTF8.GetBytes("Change this!")

    <Fact>
    Public Sub StartsAndStopsAsAService()
        Using Run As New ServiceRun(16601, "<ServerType>Follower</ServerType>")
            Run.WaitFor("WorkFolder/Messages.log", "Started.")
            ' The event log directory holds the list of possible event IDs, among them 201 for
            ' StatusOnline.
            Assert.Contains("201" & vbTab & "StatusOnline", Run.WaitFor("events", "Possible EventIDs"))
            Threading.Thread.Sleep(2500)
            Assert.True(Run.Stop())
            Assert.Contains("Stop requested.", Run.Read("WorkFolder/Messages.log"))
            ' Binding the port succeeds only if the stopped service released its UDP socket;
            ' otherwise an exception fails the test.
            Using UDP As New UdpClient(16601)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SecondInstanceInTheSameFolderExits()
        Using Run As New ServiceRun(16602, "<ServerType>Follower</ServerType>")
            Run.WaitFor("WorkFolder/Messages.log", "Started.")
            ' A second start in the same folder, with another lock file, must exit within 15
            ' seconds and leave a single "Started." in the log.
            Assert.True(ServiceRun.Exited(Run.Start("lock2"), 15))
            Assert.Single(Text.RegularExpressions.Regex.Matches(Run.Read("WorkFolder/Messages.log"), "Started\."))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsFileMissingGivesDefaultsWrittenBack()
        ' With Nothing, no settings file is written and the run is isolated in its own network
        ' namespace, so the port number matters only to ServiceRun.
        Using Run As New ServiceRun(666, Nothing)
            Dim Written = XElement.Parse(Run.WaitFor("WorkFolder/ServerSettings.xml", "</ServerSettingsClass>"))
            Assert.Equal({"Dictator", "true", "2000", "300", "70", "120", "90", "ShutDown"},
                         {Written.<ServerType>.Value, Written.<BroadCast>.Value, Written.<ReadFromUPS_ms>.Value, Written.<SecondsOnBatteryDictator>.Value,
                          Written.<BatteryLevelDictator>.Value, Written.<SecondsOnBatteryFollower>.Value, Written.<BatteryLevelFollower>.Value, Written.<Actions>.<ActionEnum>.Value})
        End Using
    End Sub

    <Fact>
    Public Sub SettingsOutOfRangeAreLimitedAndWrittenBack()
        Using Run As New ServiceRun(16604, "<ServerType>Follower</ServerType><InstallID>  A very long install ID  </InstallID><ReadFromUPS_ms>20</ReadFromUPS_ms>" &
                                    "<Actions><ActionEnum>Sleep</ActionEnum><ActionEnum>Script</ActionEnum><ActionEnum>Hibernate</ActionEnum><ActionEnum>ShutDown</ActionEnum></Actions>" &
                                    "<BatteryLevelFollower>150</BatteryLevelFollower><SecondsOnBatteryDictator>5</SecondsOnBatteryDictator>")
            Run.WaitFor("WorkFolder/Messages.log", "Started.")
            Dim Written = XElement.Parse(Run.Read("WorkFolder/ServerSettings.xml"))
            ' The install ID is trimmed and cut to 16 characters, ending in the "…" marker: the
            ' first 15 characters plus the marker. The interval 20 rises to 50, the level 150
            ' falls to 100, and 5 seconds rises to 10.
            Assert.Equal({"A very long ins…", "50", "100", "10"}, {Written.<InstallID>.Value, Written.<ReadFromUPS_ms>.Value, Written.<BatteryLevelFollower>.Value, Written.<SecondsOnBatteryDictator>.Value})
            ' Of the four actions given, ShutDown is gone from the list written back.
            Assert.Equal({"Sleep", "Script", "Hibernate"}, Written.<Actions>.<ActionEnum>.Select(Function(E) E.Value))
        End Using
    End Sub

    <Fact>
    Public Sub DictatorLogsEachChangeOfTheUPS()
        ' A level of 0 keeps the Dictator from acting on the battery level, so going offline only
        ' logs and alerts.
        Using Run As New ServiceRun(16605, "<BatteryLevelDictator>0</BatteryLevelDictator>")
            Run.WaitFor("WorkFolder/BatteryStatus.log", "Service started.")
            Run.Write("WorkFolder/UPS.txt", "Offline 40")
            Dim Lines = Run.WaitFor("WorkFolder/BatteryStatus.log", "Offline" & vbTab & "40%").Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            ' The first line is written at start with the UPS reading "Online 100" and the source
            ' "Localhost"; the second line follows the change to the UPS file.
            Assert.EndsWith("Online" & vbTab & "100%" & vbTab & "Localhost" & vbTab & "Service started.", Lines(0))
            Assert.EndsWith("Offline" & vbTab & "40%" & vbTab & "Localhost", Lines(1))
            Run.WaitFor("WorkFolder/Messages.log", "Alert" & vbTab & "Warning" & vbTab & "201" & vbTab & "UPS status changed.")
        End Using
    End Sub

    <Fact>
    Public Sub DictatorSendsSignedStatusToTargets()
        Using Receiver As New UdpClient(New IPEndPoint(IPAddress.Loopback, 16606)), Run As New ServiceRun(16606, "<BatteryLevelDictator>0</BatteryLevelDictator>", "Offline 40")
            Receiver.Client.ReceiveTimeout = 15000
            Dim Status = Work.BatteryStatusClass.FromBytes(Receiver.Receive(Nothing), InstallIDBytes)
            Assert.Equal({False, True}, {Status.Online, Status.BatteryPercent = 40})
        End Using
    End Sub

    <Fact>
    Public Sub FollowerTakesOnlySignedStatusOfItsInstall()
        Using Run As New ServiceRun(16607, "<ServerType>Follower</ServerType><BatteryLevelFollower>0</BatteryLevelFollower>")
            Run.SendStatusUntil(Work.BatteryStatusClass.ToBytes(False, 40, InstallIDBytes), "40%")
            Dim Changed = Work.BatteryStatusClass.ToBytes(False, 50, InstallIDBytes)
            ' Changing byte 1 after signing must make the Follower drop this packet, which is why
            ' "20%" must never appear in the log.
            Changed(1) = 20
            Run.SendStatus(Work.BatteryStatusClass.ToBytes(False, 10, Text.Encoding.UTF8.GetBytes("Another install")))
            Run.SendStatus(Changed)
            ' Waiting for 50%, sent after the two bad packets, gives them time to be handled
            ' before the log is checked.
            Run.SendStatusUntil(Work.BatteryStatusClass.ToBytes(False, 50, InstallIDBytes), "50%")
            Dim Log = Run.Read("WorkFolder/BatteryStatus.log")
            Assert.Contains("Offline" & vbTab & "40%" & vbTab & "127.0.0.1", Log)
            Assert.DoesNotContain("10%", Log)
            Assert.DoesNotContain("20%", Log)
        End Using
    End Sub

    <Fact>
    Public Sub GUIGetsStatusLines()
        Using Run As New ServiceRun(16608, "<ServerType>Follower</ServerType><BatteryLevelFollower>0</BatteryLevelFollower>")
            Run.WaitFor("WorkFolder/Messages.log", "Started.")
            Threading.Thread.Sleep(3000)
            Using GUI As New TcpClient("127.0.0.1", 16608), Reader As New StreamReader(GUI.GetStream)
                GUI.ReceiveTimeout = 5000
                ' Before any status packet arrives, the third field of the first line reports that
                ' there is no UPS communication.
                Assert.Equal("No UPS communication!", Reader.ReadLine.Split(ASCII30RecordSeparator)(2))
                Run.SendStatusUntil(Work.BatteryStatusClass.ToBytes(False, 40, InstallIDBytes), "40%")
                Dim Fields() As String = {}
                ' Up to three lines are read, since lines sent before the packet was taken can
                ' still report the old state.
                For I = 1 To 3
                    Fields = Reader.ReadLine.Split(ASCII30RecordSeparator)
                    If Fields(2) = "UPS communication OK." Then Exit For
                Next
                Assert.Equal({"UPS communication OK.", "Offline!", "Battery percent: 40", "Dictator address: 127.0.0.1"}, Fields.Skip(2).Take(4))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub OfflineBelowLevelRunsActionsInOrderUntilOnline()
        ' At 40%, the UPS is below the level of 50, so Hibernate, Sleep and ShutDown are tried in
        ' that order until one is recorded in shutdown.log.
        Using Run As New ServiceRun(16609, "<BatteryLevelDictator>50</BatteryLevelDictator><Actions><ActionEnum>Hibernate</ActionEnum><ActionEnum>Sleep</ActionEnum><ActionEnum>ShutDown</ActionEnum></Actions>", "Offline 40")
            Assert.Contains("shutdown.exe /s", Run.WaitFor("shutdown.log", "shutdown.exe"))
            Run.WaitFor("WorkFolder/Messages.log", "Alert" & vbTab & "Warning" & vbTab & "202" & vbTab & "Offline. BatteryPercent: 40")
            Run.Write("WorkFolder/UPS.txt", "Online 100")
            Run.WaitFor("WorkFolder/Messages.log", "Online. BatteryPercent: 100")
            Dim Shutdowns = Run.Read("shutdown.log")
            Threading.Thread.Sleep(4000)
            ' After the UPS is back online, four seconds pass with no new shutdown record, so no
            ' action runs while online.
            Assert.Equal(Shutdowns, Run.Read("shutdown.log"))
        End Using
    End Sub

    <Fact>
    Public Sub AlertsAreMailedAndSentAsSMS()
        Dim MailDir = Path.Combine(Path.GetTempPath(), "sbs-mail-" & Guid.NewGuid.ToString("N"))
        ' A local SMTP server stores each received mail as a file in the "new" folder of MailDir.
        Using SMTP = Process.Start("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.1:16610 -c aiosmtpd.handlers.Mailbox " & MailDir),
              Run As New ServiceRun(16611, "<OutgoingMessagesSettings><SMTPServer>127.0.0.1</SMTPServer><SMTPPort>16610</SMTPPort><MailFrom>ups@example.com</MailFrom>" &
                                           "<MailTo>admin@example.com</MailTo><SMSTo>4790000000@sms.example.com</SMSTo></OutgoingMessagesSettings><BatteryLevelDictator>0</BatteryLevelDictator>", "Offline 40")
            Try
                Run.WaitFor("WorkFolder/Messages.log", "Offline. BatteryPercent: 40")
                Run.WaitFor("events", "UPS status changed.")
                Dim Mails = Directory.GetFiles(Path.Combine(MailDir, "new")).Select(AddressOf File.ReadAllText).Where(Function(M) M.Contains("Subject: UPS status changed.")).ToList
                Assert.Contains(Mails, Function(M) M.Contains("To: admin@example.com") AndAlso M.Contains("Online:False - BatteryPercent:40"))
                ' The SMS copy goes to the gateway address with only the subject, so the battery
                ' text from the body must not appear.
                Assert.Contains(Mails, Function(M) M.Contains("To: 4790000000@sms.example.com") AndAlso Not M.Contains("BatteryPercent"))
                Assert.DoesNotContain("Mail failed", Run.Read("WorkFolder/Messages.log"))
            Finally
                ' Finally stops the SMTP server and deletes its folder even when an assertion
                ' fails.
                SMTP.Kill()
                Directory.Delete(MailDir, True)
            End Try
        End Using
    End Sub

End Class
