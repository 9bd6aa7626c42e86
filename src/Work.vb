Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.ServiceProcess
Imports System.Text
Imports System.Timers
Imports System.Windows.Forms

''' <summary>
''' Monitors UPS power and makes each machine act on it. A Dictator reads the local power status and
''' broadcasts it over UDP, while a Follower receives those packets into the same shared status
''' object. Three self-restarting timers drive the work: one reads the UPS, one sends or receives
''' status and then decides whether to act, and one pushes the status text to local TCP clients.
''' Start must run first, because it loads the settings these timers read. Stop closes the UDP
''' listeners, and StatusLock serializes every access to the status object across the timer threads.
''' </summary>
Module Work

    ''' <summary>
    ''' Built when the module initializes, before any settings exist; Start passes the loaded
    ''' outgoing-message settings to it afterwards.
    ''' </summary>
    Private ReadOnly OGM As New OutgoingMessagesClass(WorkFolder(), Nothing)

    ''' <summary>
    ''' Holds the defaults until Start replaces it with the settings loaded from the XML file in the
    ''' work folder.
    ''' </summary>
    Private ServerSettings As New ServerSettingsClass

    ''' <summary>
    ''' Timers.Timer handlers run on thread-pool threads, so every read or write of Status from the
    ''' three timers goes through this lock.
    ''' </summary>
    Private ReadOnly StatusLock As New Object
    ''' <summary>
    ''' The one live status snapshot, written by the UPS timer on a Dictator or by the network
    ''' receive on a Follower, and read for sending, action decisions and the local GUI.
    ''' </summary>
    Private ReadOnly Status As New BatteryStatusClass

    Public Sub Start()

        ' A second instance exits with code 1 before it loads settings or starts any timer.
        If Not AmIFirst(WorkFolder() & "SingleInstanceToken", 6) Then Environment.Exit(1)

        ' Settings must be loaded before the timers start, because every handler reads ServerType,
        ' Port and the thresholds from them.
        ServerSettings = LoadServerSettings()
        OGM.SetSettings(ServerSettings.OutgoingMessagesSettings)

        ' AutoReset is False and the handler calls Start again at its end, so a slow send, receive
        ' or action never overlaps the next tick.
        With BatteryStatusRecSendReactTimer
            .AutoReset = False
            .Interval = 1900
            .Start()
        End With

        With UpdateLocalGUITimer
            .AutoReset = False
            .Interval = 2000
            .Start()
        End With


        ' Only a Dictator reads the local power status; a Follower gets its status solely from
        ' received UDP packets.
        If ServerSettings.ServerType = ServerTypeEnum.Dictator Then

            With UpdateStatusFromUPSTimer
                .AutoReset = False
                .Interval = ServerSettings.ReadFromUPS_ms
                .Start()
            End With

        End If

        OGM.Log(OutgoingMessagesClass.MessageTypeEnum.Administrative,
                "Started.",
                "Release build: 2026-09-08" & vbNewLine &
                "Possible EventIDs: " & vbNewLine &
                GetEventLogIDs(),
                EventLogEntryType.Information,
                EventID.System)

    End Sub

    Private Function GetEventLogIDs() As String

        Dim Output As New StringBuilder()
        ' Writes one line per EventID member as the numeric value, a tab, then the name, for
        ' example "201", a tab, "StatusOnline".
        For I = 0 To [Enum].GetValues(GetType(EventID)).Length - 1
            Dim EventIDValue As Integer = [Enum].GetValues(GetType(EventID))(I)
            Output.Append(EventIDValue)
            Output.Append(vbTab)
            Output.AppendLine([Enum].GetName(GetType(EventID), [Enum].GetValues(GetType(EventID))(I)))
        Next

        Return Output.ToString()

    End Function

    ''' <summary>
    ''' Closes both UDP listeners. A slot that is Nothing is skipped, and a failed close is logged
    ''' as a warning without stopping the loop.
    ''' </summary>
    Public Sub [Stop]()

        OGM.Log(OutgoingMessagesClass.MessageTypeEnum.Administrative,
                "Stop requested.", "",
                EventLogEntryType.Information,
                EventID.System)

        For Each UDPC In UDPCs
            Try
                If UDPC IsNot Nothing Then UDPC.Close()
            Catch ex As Exception
                OGM.Log(OutgoingMessagesClass.MessageTypeEnum.Administrative,
                        "Error closing UDPC.", ex.Message,
                        EventLogEntryType.Warning,
                        EventID.System)
            End Try
        Next

    End Sub

#Region "Timers"

    Private WithEvents BatteryStatusRecSendReactTimer As New Timers.Timer
    ''' <summary>
    ''' On each tick it first refreshes or sends the status, then evaluates it, so the decision uses
    ''' the newest data.
    ''' </summary>
    Private Sub BatteryStatusRecSendReactTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles BatteryStatusRecSendReactTimer.Elapsed

        Static TimerLock As New Object()

        SyncLock TimerLock

            ' A Dictator sends its local reading to the targets; a Follower drains any packets
            ' that have arrived.
            If ServerSettings.ServerType = ServerTypeEnum.Dictator Then SendStatus() Else UpdateStatusFromNetwork()

            ' Clearing ScriptStarted whenever no action is needed lets the script run again the
            ' next time the power condition returns.
            If IsActionNeeded() Then TakeAction() Else ScriptStarted = False

            ' Restarting at the end keeps the interval measured from the end of the previous run,
            ' not from its start.
            BatteryStatusRecSendReactTimer.Start()

        End SyncLock

    End Sub

    Private WithEvents UpdateLocalGUITimer As New Timers.Timer
    ''' <summary>
    ''' Every 2 seconds it accepts new local GUI connections and writes the current status to each
    ''' of them.
    ''' </summary>
    Private Sub UpdateLocalGUITimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles UpdateLocalGUITimer.Elapsed

        Static TimerLock As New Object()

        SyncLock TimerLock

            UpdateLocalGUI()

            UpdateLocalGUITimer.Start()

        End SyncLock

    End Sub

    Private WithEvents UpdateStatusFromUPSTimer As New Timers.Timer
    ''' <summary>
    ''' Runs only on a Dictator, at the interval set by ReadFromUPS_ms, and records the Windows
    ''' power status as if it came from a dictator at "Localhost".
    ''' </summary>
    Private Sub UpdateStatusFromUPSTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles UpdateStatusFromUPSTimer.Elapsed

        SyncLock StatusLock

            ' BatteryLifePercent is a fraction from 0 to 1, so a reading of 0.87 becomes 87 after
            ' the multiplication and the integer conversion.
            Status.Update(
            Online:=SystemInformation.PowerStatus.PowerLineStatus = PowerLineStatus.Online,
            BatteryPercent:=SystemInformation.PowerStatus.BatteryLifePercent * 100,
            DictatorIP:="Localhost")

            UpdateStatusFromUPSTimer.Start()

        End SyncLock

    End Sub

#End Region

    ''' <summary>
    ''' Sends nothing while the status is stale. Followers therefore stop getting updates, and their
    ''' own status turns stale too.
    ''' </summary>
    Private Sub SendStatus()

        ' Shared across calls. It is only reassigned under the lock and is then read outside the
        ' lock for the sends.
        Static StatusBytes() As Byte

        SyncLock StatusLock

            If Not Status.Fresh Then Exit Sub

            ' The packet is built under the lock so the Online and BatteryPercent values it
            ' carries belong to the same update.
            StatusBytes = BatteryStatusClass.ToBytes(Status.Online, Status.BatteryPercent, ServerSettings.InstallIDBytes)

        End SyncLock

        ' Sends from every local address to every target of the same address family, so IPv4 and
        ' IPv6 targets each go out through matching interfaces.
        For Each IPAI In hNetwork.GetLocalIPs(100, False, AddressFamily.Unspecified)

            For Each MTargetIP In ServerSettings.TargetIPs

                If MTargetIP.AddressFamily = IPAI.Address.AddressFamily Then

                    Try
                        ' Each send binds a new socket to that local address with port 0, which
                        ' lets the system pick the source port. The socket is disposed right after
                        ' the send.
                        Using Sck As New UdpClient(New IPEndPoint(IPAI.Address, 0))
                            Sck.Ttl = Byte.MaxValue
                            If Environment.OSVersion.Platform = PlatformID.Win32NT Then Sck.AllowNatTraversal(True)
                            ' Broadcast is enabled so that a target address may be a broadcast
                            ' address.
                            Sck.EnableBroadcast = True
                            Sck.Send(StatusBytes, StatusBytes.Length, New IPEndPoint(MTargetIP, ServerSettings.Port))
                        End Using
                    Catch ex As Exception
                        OGM.Log(OutgoingMessagesClass.MessageTypeEnum.Administrative,
                                "SendStatus", IPAI.Address.ToString & "->" & MTargetIP.ToString & vbNewLine & ex.Message,
                                EventLogEntryType.Error,
                                EventID.System)
                    End Try

                End If

            Next

        Next

    End Sub

    ''' <summary>
    ''' Two slots, index 0 for the IPv4 listener and index 1 for the IPv6 listener, both on
    ''' ServerSettings.Port. A Nothing slot means the listener is closed and will be reopened on the
    ''' next tick.
    ''' </summary>
    Private ReadOnly UDPCs(1) As UdpClient

    ''' <summary>
    ''' Opens any missing listener and then reads every datagram already queued, without blocking. A
    ''' socket that fails is closed and set to Nothing so the next tick rebuilds it.
    ''' </summary>
    Private Sub UpdateStatusFromNetwork()

        ' If opening fails, for example because the port is in use, the slot stays Nothing and the
        ' open is retried about 1.9 s later.
        If UDPCs(0) Is Nothing Then

            Try
                UDPCs(0) = New UdpClient(ServerSettings.Port, AddressFamily.InterNetwork)
                If Environment.OSVersion.Platform = PlatformID.Win32NT Then UDPCs(0).AllowNatTraversal(True)
                UDPCs(0).EnableBroadcast = True
            Catch ex As Exception
                Try
                    UDPCs(0).Close()
                Catch ex2 As Exception
                    OGM.Log(OutgoingMessagesClass.MessageTypeEnum.Administrative,
                            "UpdateStatusFromNetwork IPV4 close UDP", ex.Message,
                            EventLogEntryType.Warning,
                            EventID.System)
                End Try
                UDPCs(0) = Nothing
                OGM.Log(OutgoingMessagesClass.MessageTypeEnum.Administrative,
                        "UpdateStatusFromNetwork IPV4 open UDP", ex.Message,
                        EventLogEntryType.Error,
                        EventID.System)
            End Try

        End If

        If UDPCs(1) Is Nothing Then

            Try
                UDPCs(1) = New UdpClient(ServerSettings.Port, AddressFamily.InterNetworkV6)
                If Environment.OSVersion.Platform = PlatformID.Win32NT Then UDPCs(1).AllowNatTraversal(True)
                UDPCs(1).EnableBroadcast = True
            Catch ex As Exception
                Try
                    UDPCs(1).Close()
                Catch ex2 As Exception
                    OGM.Log(OutgoingMessagesClass.MessageTypeEnum.Administrative,
                            "UpdateStatusFromNetwork IPV6 closing UDP", ex.Message,
                            EventLogEntryType.Warning,
                            EventID.System)
                End Try
                UDPCs(1) = Nothing
                OGM.Log(OutgoingMessagesClass.MessageTypeEnum.Administrative,
                        "UpdateStatusFromNetwork IPV6 opening UDP", ex.Message,
                        EventLogEntryType.Error,
                        EventID.System)
            End Try

        End If

        For I = 0 To 1

            Try

                ' Available above zero means a datagram is queued, so Receive returns at once
                ' instead of waiting.
                Do While UDPCs(I) IsNot Nothing AndAlso UDPCs(I).Available > 0
                    Dim Remote As IPEndPoint
                    Dim Data() As Byte = UDPCs(I).Receive(Remote)
                    ' Packets with the wrong length, bad fields, another install ID or a
                    ' mismatched hash decode to Nothing and are dropped without logging.
                    Dim BSC = BatteryStatusClass.FromBytes(Data, ServerSettings.InstallIDBytes)
                    If BSC IsNot Nothing Then
                        SyncLock StatusLock
                            ' The sender's address is stored as DictatorIP, so the GUI shows which
                            ' machine supplied the status.
                            Status.Update(BSC.Online, BSC.BatteryPercent, Remote.Address.ToString)
                        End SyncLock
                    End If
                Loop

            Catch ex As Exception
                Try
                    UDPCs(I).Close()
                Catch ex2 As Exception
                    OGM.Log(OutgoingMessagesClass.MessageTypeEnum.Administrative,
                            "UpdateStatusFromNetwork Closing UDP after failed read", ex.Message,
                            EventLogEntryType.Warning,
                            EventID.System)
                End Try
                ' Clearing the slot after any read error makes the next tick reopen the listener.
                UDPCs(I) = Nothing
                OGM.Log(OutgoingMessagesClass.MessageTypeEnum.Administrative,
                        "UpdateStatusFromNetwork Read failed", ex.Message,
                        EventLogEntryType.Error,
                        EventID.System)
            End Try

        Next

    End Sub

    ''' <summary>
    ''' The TCP listener and its client list live in Static locals, so they persist between ticks.
    ''' The listener binds only to loopback, so only processes on this machine can connect.
    ''' </summary>
    Private Sub UpdateLocalGUI()

        '  - if GUI on local TCP socket connected - persistently send last processed status as unicast

        Static Listen As TcpListener = Nothing
        Static Clients As New List(Of TcpClient)

        Try

            ' The listener is created lazily. It uses the same number as the UDP port, which does
            ' not clash because TCP and UDP ports are separate.
            If Listen Is Nothing Then
                Listen = New TcpListener(IPAddress.Parse("127.0.0.1"), ServerSettings.Port)
                Listen.Start()
            End If

        Catch ex As Exception
            Listen = Nothing
            Clients.Clear()
            OGM.Log(OutgoingMessagesClass.MessageTypeEnum.Administrative,
                    "UpdateLocalGUI, start TCPL.", ex.Message,
                    EventLogEntryType.Error,
                    EventID.System)
        End Try

        Try
            ' Pending is checked first, so AcceptTcpClient never blocks the timer thread.
            Do While Listen.Pending
                Dim NewClient = Listen.AcceptTcpClient
                ' The one-second timeouts limit how long a stalled GUI client can hold up a tick.
                NewClient.ReceiveTimeout = 1000
                NewClient.SendTimeout = 1000
                Clients.Add(NewClient)
            Loop
        Catch ex As Exception
            OGM.Log(OutgoingMessagesClass.MessageTypeEnum.Administrative,
                    "UpdateLocalGUI, accept client.", ex.Message,
                    EventLogEntryType.Error,
                    EventID.System)
        End Try

        ' Disconnected clients are removed by index. The index only advances when nothing was
        ' removed, so the element that shifts into place is still checked.
        Dim I = 0
        Do While I < Clients.Count
            ' Connected reflects the last socket operation, so a client whose write failed on an
            ' earlier tick is removed here.
            If Not Clients(I).Connected Then
                Try
                    Clients(I).Close()
                Catch ex As Exception
                    OGM.Log(OutgoingMessagesClass.MessageTypeEnum.Administrative,
                            "UpdateLocalGUI, close client.", ex.Message,
                            EventLogEntryType.Error,
                            EventID.System)
                End Try
                Clients.RemoveAt(I)
            Else
                I += 1
            End If
        Loop

        If Clients.Count > 0 Then

            Dim LastStatus As String

            ' The string is built under the lock, and the writes to clients happen after the lock
            ' is released.
            SyncLock StatusLock
                LastStatus = Status.ToString
            End SyncLock

            For Each MClient In Clients

                Try
                    ' leaveOpen is True, so disposing the writer flushes the line without closing
                    ' the client's network stream. Each tick sends one line whose fields are
                    ' separated by ASCII30RecordSeparator.
                    Using srClient As New StreamWriter(MClient.GetStream(), Encoding.UTF8, 1024, True)
                        srClient.WriteLine(LastStatus)
                    End Using
                Catch ex As Exception
                    OGM.Log(OutgoingMessagesClass.MessageTypeEnum.Administrative,
                            "UpdateLocalGUI, send to client.", ex.Message,
                            EventLogEntryType.Error,
                            EventID.System)
                    ' A client that failed is closed here and removed from the list on a later
                    ' tick, once it reports itself as not connected.
                    Try
                        MClient.Close()
                    Catch ex2 As Exception
                        OGM.Log(OutgoingMessagesClass.MessageTypeEnum.Administrative,
                                "UpdateLocalGUI, close client.", ex2.Message,
                                EventLogEntryType.Error,
                                EventID.System)
                    End Try
                End Try

            Next

        End If

    End Sub

    ''' <summary>
    ''' Decides, under StatusLock, whether the power condition calls for action, and logs each
    ''' online/offline transition once.
    ''' </summary>
    Private Function IsActionNeeded() As Boolean

        SyncLock StatusLock

            ' A stale status never triggers an action, so losing contact with the Dictator alone
            ' does not shut the machine down.
            If Not Status.Fresh Then Return False

            ' While offline with beeping enabled, it beeps at 3000 Hz for 300 ms on every tick,
            ' which is roughly every 1.9 s.
            If Not Status.Online AndAlso ServerSettings.OfflineBeep Then Console.Beep(3000, 300)

            ' It starts at True, so the first offline status after start-up is logged as a
            ' transition, while a first online status is not.
            Static OnlineLast As Boolean = True
            If Not Status.Online = OnlineLast Then
                OnlineLast = Status.Online
                If Status.Online Then
                    OGM.Log(OutgoingMessagesClass.MessageTypeEnum.Alert,
                            "Online. BatteryPercent: " & Status.BatteryPercent.ToString, "",
                            EventLogEntryType.Information,
                            EventID.StatusOnline)
                Else
                    OGM.Log(OutgoingMessagesClass.MessageTypeEnum.Alert,
                            "Offline. BatteryPercent: " & Status.BatteryPercent.ToString, "",
                            EventLogEntryType.Warning,
                            EventID.StatusOffline)
                End If
            End If

            If Status.Online Then

                '  - if last known status received from UPS is ONLINE - do not act
                Return False

            Else

                ' For example, a Follower with BatteryLevelFollower set to 50 acts when the
                ' battery reads 40, or when OfflineForSeconds goes past SecondsOnBatteryFollower,
                ' whichever happens first.
                If ServerSettings.ServerType = ServerTypeEnum.Dictator Then

                    '  - if own status = Dictator and battery level is too low - action is needed
                    If Status.BatteryPercent < ServerSettings.BatteryLevelDictator Then Return True

                    '  - if own status = Dictator and offline for too long - action is needed
                    If Status.OfflineForSeconds > ServerSettings.SecondsOnBatteryDictator Then Return True

                Else

                    '  - if own status = Follower and battery level is too low - action is needed
                    If Status.BatteryPercent < ServerSettings.BatteryLevelFollower Then Return True

                    '  - if own status = Follower and offline for too long - action is needed
                    If Status.OfflineForSeconds > ServerSettings.SecondsOnBatteryFollower Then Return True

                End If

            End If

        End SyncLock

        Return False

    End Function

    ''' <summary>
    ''' Set once the script has been launched, and cleared by the timer handler on any tick where no
    ''' action is needed.
    ''' </summary>
    Private ScriptStarted As Boolean

    ''' <summary>
    ''' Tries the configured actions in list order. The first power action that succeeds ends the
    ''' loop, and a failed one falls through to the next entry as a fallback.
    ''' </summary>
    Private Sub TakeAction()

        For Each MAction In ServerSettings.Actions
            Select Case MAction
                Case ServerSettingsClass.ActionEnum.Shutdown

                    ' A return of String.Empty ends the method. Any other returned text lets the
                    ' loop go on to the next configured action.
                    If hSystemPower.Shutdown = String.Empty Then

                        '  - if Shutdown. Order a controlled unattended shutdown if enabled and if needed.
                        Exit Sub

                    End If

                Case ServerSettingsClass.ActionEnum.Hibernate

                    If hSystemPower.Hibernate(True) = String.Empty Then

                        Exit Sub

                    End If

                Case ServerSettingsClass.ActionEnum.Sleep

                    If hSystemPower.Sleep(True) = String.Empty Then

                        Exit Sub

                    End If

                Case ServerSettingsClass.ActionEnum.Script

                    '  - if Script - run the script, once while action is needed.
                    Try
                        ' ScriptStarted is set only if Process.Start does not throw, so a launch
                        ' failure is retried on the next tick.
                        If Not ScriptStarted Then Process.Start(ServerSettings.ActionScript)
                        ScriptStarted = True
                    Catch ex As Exception
                        OGM.Log(OutgoingMessagesClass.MessageTypeEnum.Administrative,
                                "Error running ActionScript.", ex.Message,
                                EventLogEntryType.Warning,
                                EventID.System)
                    End Try

            End Select
        Next

    End Sub

#Region "Local file system"

    ''' <summary>
    ''' Every call builds the path and creates the folder if it is absent, so later file writes
    ''' never fail on a missing directory.
    ''' </summary>
    Private Function WorkFolder() As String

        '  - use this folder for working files
        '    save ServerSettings.xml, log last batterystatus, log all messages to text files

        Dim MWorkFolder = ApplicationFolder() & "WorkFolder\"
        Directory.CreateDirectory(MWorkFolder)
        Return MWorkFolder

    End Function

    Private Function SettingsFile() As String
        Return WorkFolder() & "ServerSettings.xml"
    End Function

    Private Function BatteryStatusLogFile() As String
        Return WorkFolder() & "BatteryStatus.log"
    End Function

    ''' <summary>
    ''' Reads the XML into a default object, so fields missing from the file keep their defaults. It
    ''' then saves the result back, which adds those fields to the file.
    ''' </summary>
    Private Function LoadServerSettings() As ServerSettingsClass

        Try

            Dim ServerSettings As New ServerSettingsClass
            ObjectFromXMLFile(ServerSettings, SettingsFile)

            ' Saving right after loading also creates the file on the first run.
            SaveServerSettings(ServerSettings)
            Return ServerSettings

        Catch ex As Exception
            OGM.Log(OutgoingMessagesClass.MessageTypeEnum.Administrative,
                    "Error loading ServerSettings. Using default.", ex.ToString,
                    EventLogEntryType.Error,
                    EventID.System)
            ' After a load error it writes the defaults, which replaces the unreadable file with
            ' one that can be edited.
            Dim ServerSettings As New ServerSettingsClass
            SaveServerSettings(ServerSettings)
            Return ServerSettings
        End Try

    End Function

    ''' <summary>
    ''' A save failure is only logged, and the caller goes on using the settings held in memory.
    ''' </summary>
    Private Sub SaveServerSettings(ByVal ServerSettings As ServerSettingsClass)
        Try
            ObjectToXMLFile(ServerSettings, SettingsFile)
        Catch ex As Exception
            OGM.Log(OutgoingMessagesClass.MessageTypeEnum.Administrative,
                    "Error saving ServerSettings.", ex.ToString,
                    EventLogEntryType.Error,
                    EventID.System)
        End Try
    End Sub

    ''' <summary>
    ''' Carries one UPS reading, the time it arrived and when the power went off. Its shared methods
    ''' encode and decode the UDP packet format.
    ''' </summary>
    <Serializable()>
    Public Class BatteryStatusClass

        ''' <summary>
        ''' These defaults describe a healthy supply until the first Update replaces them.
        ''' </summary>
        Public Online As Boolean = True
        Public BatteryPercent As Integer = 100
        Public DictatorIP As String = String.Empty

        ''' <summary>
        ''' OfflineAtUTC stays DateTimeUndefined while online and holds the moment the status
        ''' changed from online to offline.
        ''' </summary>
        Private OfflineAtUTC As Date = DateTimeUndefined
        Private LastUpdateUTC As Date = DateTimeUndefined

        ''' <summary>
        ''' Builds the text sent to GUI clients: a service timestamp, the last update time,
        ''' communication state, power state, battery percent and dictator address, each field ended
        ''' by ASCII30RecordSeparator.
        ''' </summary>
        Public Overrides Function ToString() As String

            Dim Output As New StringBuilder(128)

            Output.Append("Service: ")
            Output.Append(DateTimeToStdString(Date.UtcNow))
            Output.Append(ASCII30RecordSeparator)

            Output.Append("Updated: ")
            Output.Append(DateTimeToStdString(LastUpdateUTC))
            Output.Append(ASCII30RecordSeparator)

            If Me.Fresh() Then
                Output.Append("UPS communication OK.")
            Else
                Output.Append("No UPS communication!")
            End If
            Output.Append(ASCII30RecordSeparator)

            If Online Then
                Output.Append("Online.")
            Else
                Output.Append("Offline!")
            End If
            Output.Append(ASCII30RecordSeparator)

            Output.Append("Battery percent: ")
            Output.Append(BatteryPercent.ToString)
            Output.Append(ASCII30RecordSeparator)

            Output.Append("Dictator address: ")
            Output.Append(DictatorIP)
            Output.Append(ASCII30RecordSeparator)

            Return Output.ToString

        End Function

        ''' <summary>
        ''' If the power went off 90 seconds ago this returns 90. It returns 0 whenever the status
        ''' is online.
        ''' </summary>
        Public Function OfflineForSeconds() As Integer

            If OfflineAtUTC = DateTimeUndefined Then Return 0

            Return (Date.UtcNow - OfflineAtUTC).TotalSeconds

        End Function

        ''' <summary>
        ''' A status counts as fresh for 100 seconds after the last Update. SendStatus,
        ''' IsActionNeeded and the GUI text all depend on this check.
        ''' </summary>
        Public Function Fresh() As Boolean

            Return LastUpdateUTC + TimeSpan.FromSeconds(100) > Date.UtcNow 'WARNING - This value is hardcoded!

        End Function

        ''' <summary>
        ''' The parameters are compared with the stored fields before the fields are overwritten,
        ''' which is what detects a change and a new offline period.
        ''' </summary>
        Public Sub Update(ByVal Online As Boolean, ByVal BatteryPercent As Integer, ByVal DictatorIP As String)

            LastUpdateUTC = Date.UtcNow

            ' A change to either the power state or the percent is logged and written to the
            ' battery log; a change of DictatorIP alone is not.
            If Not Online = Me.Online OrElse
            Not BatteryPercent = Me.BatteryPercent Then

                OGM.Log(OutgoingMessagesClass.MessageTypeEnum.Alert,
                        "UPS status changed.",
                        "Online:" & Online.ToString & " - BatteryPercent:" & BatteryPercent.ToString & " - DictatorIP:" & DictatorIP,
                        EventLogEntryType.Warning,
                        EventID.StatusOnline)

                LogBatteryStatus(LastUpdateUTC, Online, BatteryPercent, DictatorIP, Nothing)

            End If

            ' In an instance method a Static local belongs to each instance, so the first Update
            ' on this object writes the "Service started." line.
            Static FirstRun As Boolean = True
            If FirstRun Then
                FirstRun = False
                LogBatteryStatus(LastUpdateUTC, Online, BatteryPercent, DictatorIP, "Service started.")
            End If

            ' The offline time is set only on the online-to-offline transition, so repeated
            ' offline updates keep the first timestamp and the duration keeps growing.
            If Online Then
                OfflineAtUTC = DateTimeUndefined
            ElseIf Me.Online Then
                OfflineAtUTC = LastUpdateUTC
            End If

            Me.Online = Online
            Me.BatteryPercent = BatteryPercent
            Me.DictatorIP = DictatorIP

        End Sub

        ''' <summary>
        ''' Appends one line to BatteryStatus.log: a timestamp, Online or Offline, the percent with
        ''' a "%" sign and the dictator address, all separated by tabs, plus the note when one is
        ''' given.
        ''' </summary>
        Private Sub LogBatteryStatus(ByVal TimeStamp As Date, ByVal Online As Boolean, ByVal BatteryPercent As Integer, ByVal DictatorIP As String, ByVal Note As String)

            Try
                Using srBatteryStatusLogFile As New StreamWriter(BatteryStatusLogFile, True, Encoding.UTF8)
                    srBatteryStatusLogFile.Write(DateTimeToXMLString(TimeStamp))
                    srBatteryStatusLogFile.Write(vbTab)
                    If Online Then
                        srBatteryStatusLogFile.Write("Online")
                    Else
                        srBatteryStatusLogFile.Write("Offline")
                    End If
                    srBatteryStatusLogFile.Write(vbTab)
                    srBatteryStatusLogFile.Write(BatteryPercent.ToString)
                    srBatteryStatusLogFile.Write("%")
                    srBatteryStatusLogFile.Write(vbTab)
                    srBatteryStatusLogFile.Write(DictatorIP)
                    If Note IsNot Nothing Then
                        srBatteryStatusLogFile.Write(vbTab)
                        srBatteryStatusLogFile.Write(Note)
                    End If
                    srBatteryStatusLogFile.WriteLine()
                End Using
            Catch ex As Exception
                OGM.Log(OutgoingMessagesClass.MessageTypeEnum.Administrative,
                        "LogBatteryStatus error.", ex.Message,
                        EventLogEntryType.Information,
                        22)
            End Try

        End Sub

#Region "Status encoding and decoding"

        ''' <summary>
        ''' Random bytes placed in each packet make identical statuses produce different packets and
        ''' hashes.
        ''' </summary>
        Private Shared Function FourRandomBytes() As Byte()

            Static MRandom As New Random()

            Dim Output(3) As Byte

            MRandom.NextBytes(Output)

            Return Output

        End Function

        ''' <summary>
        ''' These bytes are part of the hash input on both sides but are never sent; the hash
        ''' overwrites them in the packet.
        ''' </summary>
        Private Shared ReadOnly ThreeSecretBytes() As Byte = New Byte() {&H0, &H0, &H0}

        ''' <summary>
        ''' Sets the starting capacity of the encoding stream and the largest packet FromBytes
        ''' accepts.
        ''' </summary>
        Public Const MaxMessageLength As Integer = 64

        ''' <summary>
        ''' Layout: an online byte, a percent byte, the install ID, four random bytes, then a
        ''' 20-byte SHA-1 hash. With a 16-byte install ID the packet is 2+16+4+20 = 42 bytes.
        ''' </summary>
        Public Shared Function ToBytes(ByVal Online As Boolean, ByVal BatteryPercent As Integer, ByVal InstallIDBytes() As Byte) As Byte()

            Static MSHA As SHA1 = SHA1.Create()

            Using MStream As New MemoryStream(MaxMessageLength)

                If Not Online Then
                    MStream.WriteByte(0)
                Else
                    MStream.WriteByte(1)
                End If

                ' The percent is clamped into 0 to 100 so it fits the single byte that FromBytes
                ' validates.
                If BatteryPercent < 0 Then
                    MStream.WriteByte(0)
                ElseIf BatteryPercent > 100 Then
                    MStream.WriteByte(100)
                Else
                    MStream.WriteByte(BatteryPercent)
                End If

                MStream.Write(InstallIDBytes, 0, InstallIDBytes.Length)

                MStream.Write(FourRandomBytes(), 0, 4)

                MStream.Write(ThreeSecretBytes, 0, 3)

                ' Rewinding lets ComputeHash read the whole stream, including the three
                ' ThreeSecretBytes.
                MStream.Position = 0

                Dim Hash() As Byte = MSHA.ComputeHash(MStream)

                ' ComputeHash leaves the position at the end, so stepping back 3 makes the hash
                ' overwrite ThreeSecretBytes instead of following them.
                MStream.Position -= 3

                MStream.Write(Hash, 0, Hash.Length)

                Return MStream.ToArray

            End Using

        End Function

        ''' <summary>
        ''' Returns Nothing for any packet that is too long, has an out-of-range field, carries
        ''' another install ID or fails the hash check. Otherwise it returns a status object with
        ''' Online and BatteryPercent set.
        ''' </summary>
        Public Shared Function FromBytes(ByVal Bytes() As Byte, ByVal InstallIDBytes() As Byte) As BatteryStatusClass

            Using MStream As New MemoryStream

                MStream.Write(Bytes, 0, Bytes.Length)

                Static MSHA As SHA1 = SHA1.Create()

                ' The length is checked before parsing, so oversized packets are rejected without
                ' any hashing.
                If MStream.Length > MaxMessageLength Then Return Nothing
                MStream.Position = 0

                Dim Output As New BatteryStatusClass

                Dim MByte As Integer

                MByte = MStream.ReadByte
                ' ReadByte returns -1 at the end of the stream, so an empty packet falls into Case
                ' Else and is rejected.
                Select Case MByte
                    Case 0 : Output.Online = False
                    Case 1 : Output.Online = True
                    Case Else : Return Nothing
                End Select

                MByte = MStream.ReadByte
                Select Case MByte
                    Case 0 To 100 : Output.BatteryPercent = MByte
                    Case Else : Return Nothing
                End Select

                Dim MInstallIDBytes(InstallIDBytes.Length - 1) As Byte
                MStream.Read(MInstallIDBytes, 0, InstallIDBytes.Length)
                If Not SameContentByteArray(InstallIDBytes, MInstallIDBytes) Then Return Nothing

                ' Skips the four random bytes, which are checked only indirectly through the hash.
                MStream.Position += 4

                Dim Hash(CInt(MSHA.HashSize / 8 - 1)) As Byte
                MStream.Read(Hash, 0, Hash.Length)

                ' Writes ThreeSecretBytes over the start of the received hash, so the buffer up to
                ' the new position holds exactly the bytes the sender hashed.
                MStream.Position -= Hash.Length
                MStream.Write(ThreeSecretBytes, 0, 3)

                ' GetBuffer avoids a copy, and hashing only up to Position leaves out the
                ' remaining 17 hash bytes still in the buffer.
                If Not SameContentByteArray(Hash, MSHA.ComputeHash(MStream.GetBuffer(), 0, MStream.Position)) Then Return Nothing

                Return Output

            End Using

        End Function

#End Region

    End Class

#End Region

    ''' <summary>
    ''' GetEventLogIDs lists these values in the startup log entry.
    ''' </summary>
    Public Enum EventID As Integer
        System = 100
        Status = 200
        StatusOnline = 201
        StatusOffline = 202
    End Enum

End Module
