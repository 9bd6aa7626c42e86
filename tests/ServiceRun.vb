''' <summary>
''' The built service, started by mono-service from a copy of its output folder with its own settings
''' (broadcast off, targets 127.0.0.1 only) and its own UPS file, stubs/ on PATH; stopped by its process id.
''' </summary>
Public Class ServiceRun
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "sbs-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Port As Integer
    Private ReadOnly Pid As Integer

    ''' <summary>
    ''' {Folder} in the settings stands for the run's folder. Settings Nothing starts with no
    ''' ServerSettings.xml, in a network namespace of its own.
    ''' </summary>
    Public Sub New(ByVal Port As Integer, ByVal Settings As String, Optional ByVal UPS As String = "Online 100")
        Me.Port = Port
        Directory.CreateDirectory(Path.Combine(Folder, "WorkFolder"))
        For Each Name In {"SharedBatteryService.exe", "SharedBatteryService.exe.config"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Name), Path.Combine(Folder, Name))
        Next
        If Settings IsNot Nothing Then Write("WorkFolder/ServerSettings.xml",
            "<ServerSettingsClass><Port>" & Port & "</Port>" & Settings.Replace("{Folder}", Folder) &
            "<BroadCast>false</BroadCast><TargetIPsAndRanges>127.0.0.1</TargetIPsAndRanges></ServerSettingsClass>")
        Write("WorkFolder/UPS.txt", UPS)
        Pid = Start("lock", Settings Is Nothing)
    End Sub

    Public Function Start(ByVal LockName As String, Optional ByVal Isolated As Boolean = False) As Integer
        Dim Arguments = "-l:" & Path.Combine(Folder, LockName) & " " & Path.Combine(Folder, "SharedBatteryService.exe")
        Dim Info As New ProcessStartInfo(If(Isolated, "unshare", "mono-service"), If(Isolated, "-n mono-service ", "") & Arguments) With {.UseShellExecute = False}
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Info.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Path.Combine(Folder, "events")
        Info.EnvironmentVariables("SHUTDOWN_RECORD") = Path.Combine(Folder, "shutdown.log")
        Info.EnvironmentVariables("PATH") = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs")) & ":" & Environment.GetEnvironmentVariable("PATH")
        Process.Start(Info).WaitForExit()
        WaitFor(LockName, "")
        Dim Pid As Integer
        Do Until Integer.TryParse(Read(LockName), Pid)
            Threading.Thread.Sleep(100)
        Loop
        Return Pid
    End Function

    Public Shared Function Exited(ByVal Pid As Integer, ByVal Seconds As Integer) As Boolean
        For I = 0 To Seconds * 10
            If Not Directory.Exists("/proc/" & Pid) Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    Public Sub Write(ByVal RelativePath As String, ByVal Text As String)
        File.WriteAllText(Path.Combine(Folder, RelativePath), Text)
    End Sub

    ''' <summary>
    ''' The file's text, or all the event log's entries for "events"; empty while there is none.
    ''' </summary>
    Public Function Read(ByVal RelativePath As String) As String
        Dim FullPath = Path.Combine(Folder, RelativePath)
        If Directory.Exists(FullPath) Then Return String.Join(vbLf, Directory.GetFiles(FullPath, "*", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText))
        Return If(File.Exists(FullPath), File.ReadAllText(FullPath), String.Empty)
    End Function

    Public Function WaitFor(ByVal RelativePath As String, ByVal Text As String, Optional ByVal Seconds As Integer = 20) As String
        Dim Deadline = Date.UtcNow.AddSeconds(Seconds)
        Do
            Dim Content = Read(RelativePath)
            Dim FullPath = Path.Combine(Folder, RelativePath)
            If (File.Exists(FullPath) OrElse Directory.Exists(FullPath)) AndAlso Content.Contains(Text) Then Return Content
            If Date.UtcNow > Deadline Then Throw New TimeoutException(RelativePath & " never held """ & Text & """:" & vbLf & Content)
            Threading.Thread.Sleep(200)
        Loop
    End Function

    ''' <summary>
    ''' Sends a status packet as a Dictator would, from and to 127.0.0.1.
    ''' </summary>
    Public Sub SendStatus(ByVal Packet() As Byte)
        Using Sender As New UdpClient(AddressFamily.InterNetwork)
            Sender.Send(Packet, Packet.Length, New IPEndPoint(IPAddress.Loopback, Port))
        End Using
    End Sub

    ''' <summary>
    ''' Sends the packet again until BatteryStatus.log holds Expected, since a Follower opens its
    ''' socket only at its first tick.
    ''' </summary>
    Public Sub SendStatusUntil(ByVal Packet() As Byte, ByVal Expected As String)
        For I = 1 To 40
            SendStatus(Packet)
            If Read("WorkFolder/BatteryStatus.log").Contains(Expected) Then Exit Sub
            Threading.Thread.Sleep(500)
        Next
        Throw New TimeoutException("BatteryStatus.log never held " & Expected)
    End Sub

    ''' <summary>
    ''' SIGTERM, as a user stops it; the process id is in mono-service's lock file.
    ''' </summary>
    Public Function [Stop]() As Boolean
        Process.Start("kill", "-TERM " & Pid).WaitForExit()
        If Exited(Pid, 10) Then Return True
        Process.Start("kill", "-KILL " & Pid).WaitForExit()
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Exited(Pid, 0) Then [Stop]()
        Directory.Delete(Folder, True)
    End Sub

End Class
