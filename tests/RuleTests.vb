''' <summary>
''' The rules the jobs rest on: the status packet, and the action thresholds of each role.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' Packets signed with these bytes are accepted by the services below, none of whose settings
    ''' set an InstallID.
    ''' </summary>
    Private Shared ReadOnly InstallIDBytes() As Byte = Text.Encoding.UTF8.GetBytes("Change this!")

    <Fact>
    Public Sub StatusPacketIsSignedForItsInstall()
        Dim Packet = Work.BatteryStatusClass.ToBytes(False, 40, InstallIDBytes)
        Dim Status = Work.BatteryStatusClass.FromBytes(Packet, InstallIDBytes)
        Assert.Equal({False, True}, {Status.Online, Status.BatteryPercent = 40})

        Assert.Null(Work.BatteryStatusClass.FromBytes(Packet, Text.Encoding.UTF8.GetBytes("Change that!")))
        Dim Changed = Packet.ToArray
        ' Flipping one bit just past the first 2 + InstallID-length bytes must make FromBytes
        ' return Nothing.
        Changed(2 + InstallIDBytes.Length) = Changed(2 + InstallIDBytes.Length) Xor CByte(1)
        Assert.Null(Work.BatteryStatusClass.FromBytes(Changed, InstallIDBytes))
        ' In VB, the bound is the highest index, so this all-zero packet is one byte longer than
        ' MaxMessageLength and must be rejected.
        Assert.Null(Work.BatteryStatusClass.FromBytes(New Byte(Work.BatteryStatusClass.MaxMessageLength) {}, InstallIDBytes))
    End Sub

    ''' <summary>
    ''' Each role acts on its own level and its own seconds on battery, not the other role's.
    ''' </summary>
    <Fact>
    Public Sub DictatorActsOnItsOwnThresholds()
        ' The UPS reads 40%, which is above the Dictator's 30 but below the Follower's 90. The
        ' Dictator must therefore wait its own 10 seconds on battery, not act at once on the
        ' Follower's level.
        Using Run As New ServiceRun(16621, "<BatteryLevelDictator>30</BatteryLevelDictator><SecondsOnBatteryDictator>10</SecondsOnBatteryDictator>" &
                                           "<BatteryLevelFollower>90</BatteryLevelFollower><SecondsOnBatteryFollower>300</SecondsOnBatteryFollower>", "Offline 40")
            Run.WaitFor("WorkFolder/Messages.log", "Offline. BatteryPercent: 40")
            ' Six seconds into the 10, no shutdown may be recorded; WaitFor then allows up to 20
            ' more seconds for it.
            Threading.Thread.Sleep(6000)
            Assert.Equal(String.Empty, Run.Read("shutdown.log"))
            Run.WaitFor("shutdown.log", "shutdown.exe /s")
        End Using
    End Sub

    <Fact>
    Public Sub FollowerActsOnItsOwnThresholdsThroughItsScript()
        Using Run As New ServiceRun(16622, "<ServerType>Follower</ServerType><ActionScript>{Folder}/action.sh</ActionScript><Actions><ActionEnum>Sleep</ActionEnum><ActionEnum>Script</ActionEnum></Actions>" &
                                           "<BatteryLevelFollower>30</BatteryLevelFollower><SecondsOnBatteryFollower>10</SecondsOnBatteryFollower>" &
                                           "<BatteryLevelDictator>90</BatteryLevelDictator><SecondsOnBatteryDictator>300</SecondsOnBatteryDictator>")
            Run.Write("action.sh", "#!/bin/sh" & vbLf & "echo ran >> " & Run.Folder & "/script.ran" & vbLf)
            Process.Start("chmod", "+x " & Run.Folder & "/action.sh").WaitForExit()
            ' At 40%, the packet is above the Follower's level of 30, so the script may run only
            ' after the Follower's 10 seconds, not the Dictator's 300.
            Run.SendStatusUntil(Work.BatteryStatusClass.ToBytes(False, 40, InstallIDBytes), "40%")
            Threading.Thread.Sleep(6000)
            Assert.False(File.Exists(Run.Folder & "/script.ran"))
            Run.WaitFor("script.ran", "ran")
            Threading.Thread.Sleep(4000)
            ' Four seconds after the script's first run, the file still holds one line, so the
            ' script runs only once.
            Assert.Equal("ran" & vbLf, Run.Read("script.ran"))
        End Using
    End Sub

End Class
