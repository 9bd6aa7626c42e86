''' <summary>
''' Holds one machine's settings as properties with categories and descriptions for a property grid,
''' each backed by a private h-prefixed field. Setters clamp numbers into ranges, trim strings, keep
''' at most three Actions, and keep derived values in step: InstallIDBytes follows InstallID, and
''' TargetIPs is rebuilt from the range text plus, while BroadCast is on, hNetwork.BroadCastIPs.
''' TargetIPs is left out of XML and hidden from browsing, so it only comes from those two setters.
''' Either order of setting BroadCast and TargetIPsAndRanges ends with the same list, because each
''' rebuild reads the stored range text and the current flag.
''' </summary>
Public Class ServerSettingsClass

    Public Sub New()

    End Sub


#Region "Settings"
#Region "Variables"
    Dim hOutgoingMessagesSettings As New OutgoingMessagesClass.MessageSettingsClass()

    Dim hServerType As ServerTypeEnum = ServerTypeEnum.Dictator

    Dim hInstallID As String = "Change this!"
    ''' <summary>
    ''' Filled from the default InstallID above, and kept in step with InstallID by its setter.
    ''' </summary>
    Public InstallIDBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(hInstallID)

    Dim hPort As UShort = 666
    Dim hBroadCast As Boolean = True
    Dim hTargetIPsAndRanges As String = String.Empty
    Dim hTargetIPs As New List(Of Net.IPAddress)

    Dim hOfflineBeep As Boolean = True
    ''' <summary>
    ''' Starts as a one-element array whose entry is ShutDown, the enum's first value.
    ''' </summary>
    Dim hActions(0) As ActionEnum
    Dim hActionScript As String = String.Empty

    Dim hReadFromUPS_ms As Integer = 2000
    Dim hSecondsOnBatteryDictator As Integer = 300
    Dim hBatteryLevelDictator As Integer = 70

    Dim hSecondsOnBatteryFollower As Integer = 120
    Dim hBatteryLevelFollower As Integer = 90

    Public Enum ActionEnum
        ShutDown
        Hibernate
        Sleep
        Script
    End Enum


#End Region

    <ComponentModel.Category("Notification mail + SMS + log")>
    <ComponentModel.Description("Settings for outgoing messages and Windows Eventlog. Not all settings are relevant for all applications.")>
    <ComponentModel.TypeConverterAttribute(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property OutgoingMessagesSettings() As OutgoingMessagesClass.MessageSettingsClass
        Get
            Return hOutgoingMessagesSettings
        End Get
        Set(ByVal value As OutgoingMessagesClass.MessageSettingsClass)
            hOutgoingMessagesSettings = value
        End Set
    End Property


    Public Enum ServerTypeEnum
        Dictator
        Follower
    End Enum

    <ComponentModel.Category("Network")>
    <ComponentModel.Description("Dictator has UPS connected and sends status to Followers.")>
    Public Property ServerType() As ServerTypeEnum
        Get
            Return hServerType
        End Get
        Set(ByVal value As ServerTypeEnum)
            hServerType = value
        End Set
    End Property

    <ComponentModel.Category("Network")>
    <ComponentModel.Description("All machines on the same UPS must have the same InstallID.")>
    Public Property InstallID() As String
        Get
            Return hInstallID
        End Get
        Set(ByVal value As String)
            ' The trimmed text goes through hString.AtMostStart with limit 16 and marker "…", and
            ' InstallIDBytes is then encoded from that stored result rather than from the raw
            ' input.
            hInstallID = hString.AtMostStart(value.Trim, 16, "…")
            InstallIDBytes = System.Text.Encoding.UTF8.GetBytes(hInstallID)
        End Set
    End Property


    <ComponentModel.Category("Network")>
    <ComponentModel.Description("UDP port for machine to macine communication. TCP port (Localhost) for Servive to GUI communication.")>
    Public Property Port() As UShort
        Get
            Return hPort
        End Get
        Set(ByVal value As UShort)
            hPort = value
            ' UShort cannot go negative, so only 0 is raised here, and it becomes 1.
            If hPort < 1 Then hPort = 1
        End Set
    End Property

    <ComponentModel.Category("Network")>
    <ComponentModel.Description("Use broadcast addresses.")>
    Public Property BroadCast() As Boolean
        Get
            Return hBroadCast
        End Get
        Set(ByVal value As Boolean)
            hBroadCast = value
            ' The address list is rebuilt from the already stored range text, so turning BroadCast
            ' off drops the broadcast addresses and turning it on adds them, with no need to set
            ' the ranges again.
            TargetIPs = hNetwork.UserIPRangesToIPs(hTargetIPsAndRanges)
        End Set
    End Property


    <ComponentModel.Category("Network")>
    <ComponentModel.Description("Send to these addresses and ranges. Fex:
10.0.0.20, 192.168.0.2-192.168.0.35")>
    Public Property TargetIPsAndRanges() As String
        Get
            Return hTargetIPsAndRanges
        End Get
        Set(ByVal value As String)
            ' The list is built from the trimmed text before that text is stored; the TargetIPs
            ' setter it passes through reads only hBroadCast, not the stored string.
            TargetIPs = hNetwork.UserIPRangesToIPs(value.Trim)
            hTargetIPsAndRanges = value.Trim
        End Set
    End Property

    <Xml.Serialization.XmlIgnore>
    <ComponentModel.Browsable(False)>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Property TargetIPs() As List(Of Net.IPAddress)
        Get
            Return hTargetIPs
        End Get
        Set(ByVal value As List(Of Net.IPAddress))
            hTargetIPs = value
            If hBroadCast Then
                ' This goes through the getter, which now returns the list just passed in, so the
                ' broadcast addresses are appended to the caller's own list object.
                TargetIPs.AddRange(hNetwork.BroadCastIPs())
            End If
        End Set
    End Property

    <ComponentModel.Category("Reaction")>
    <ComponentModel.Description("Beep and speak if offline.")>
    Public Property OfflineBeep() As Boolean
        Get
            Return hOfflineBeep
        End Get
        Set(ByVal value As Boolean)
            hOfflineBeep = value
        End Set
    End Property

    <ComponentModel.Category("Reaction")>
    <ComponentModel.Description("More than one can be given. Tried in order if one action is not supported.")>
    Public Property Actions() As ActionEnum()
        Get
            Return hActions
        End Get
        Set(ByVal value As ActionEnum())
            ' Only the first three entries are kept: for example, four entries become a new
            ' three-element array with the first three in order. Three or fewer are stored as the
            ' same array reference.
            If value.Length > 3 Then
                ReDim hActions(2)
                Array.Copy(value, hActions, 3)
            Else
                hActions = value
            End If
        End Set
    End Property

    <ComponentModel.Category("Reaction")>
    <ComponentModel.Description("Script (.bat, .exe, etc) to run.")>
    Public Property ActionScript() As String
        Get
            Return hActionScript
        End Get
        Set(ByVal value As String)
            hActionScript = value.Trim
        End Set
    End Property

    <ComponentModel.Category("UPS")>
    <ComponentModel.Description("Read from UPS interval [ms]. Leave at default 2000 unless debugging short outages on devices not on UPS.
If so value as low as 50 can be tried. Windows or your UPS may not like it.
This setting only affects logging, not fex network.")>
    Public Property ReadFromUPS_ms() As Integer
        Get
            Return hReadFromUPS_ms
        End Get
        Set(ByVal value As Integer)
            hReadFromUPS_ms = value
            ' Clamped to 50..10000: 20 becomes 50 and 60000 becomes 10000.
            If hReadFromUPS_ms < 50 Then hReadFromUPS_ms = 50
            If hReadFromUPS_ms > 10000 Then hReadFromUPS_ms = 10000

        End Set
    End Property

    <ComponentModel.Category("Reaction")>
    <ComponentModel.Description("Do actions at this threshhold. Dictator should be more tolerant than Followers.")>
    Public Property SecondsOnBatteryDictator() As Integer
        Get
            Return hSecondsOnBatteryDictator
        End Get
        Set(ByVal value As Integer)
            hSecondsOnBatteryDictator = value
            ' Only a floor of 10 seconds is applied; there is no upper limit.
            If hSecondsOnBatteryDictator < 10 Then hSecondsOnBatteryDictator = 10
        End Set
    End Property

    <ComponentModel.Category("Reaction")>
    <ComponentModel.Description("Do actions at this threshhold. Dictator should be more tolerant than Followers.")>
    Public Property BatteryLevelDictator() As Integer
        Get
            Return hBatteryLevelDictator
        End Get
        Set(ByVal value As Integer)
            hBatteryLevelDictator = value
            ' Clamped to 0..100, so 120 becomes 100 and -5 becomes 0.
            If hBatteryLevelDictator > 100 Then
                hBatteryLevelDictator = 100
            End If
            If hBatteryLevelDictator < 0 Then
                hBatteryLevelDictator = 0
            End If
        End Set
    End Property

    <ComponentModel.Category("Reaction")>
    <ComponentModel.Description("Do actions at this threshhold. Dictator should be more tolerant than Followers.")>
    Public Property SecondsOnBatteryFollower() As Integer
        Get
            Return hSecondsOnBatteryFollower
        End Get
        Set(ByVal value As Integer)
            hSecondsOnBatteryFollower = value
            ' Same 10-second floor as the Dictator value, with no upper limit.
            If hSecondsOnBatteryFollower < 10 Then hSecondsOnBatteryFollower = 10
        End Set
    End Property

    <ComponentModel.Category("Reaction")>
    <ComponentModel.Description("Do actions at this threshhold. Dictator should be more tolerant than Followers.")>
    Public Property BatteryLevelFollower() As Integer
        Get
            Return hBatteryLevelFollower
        End Get
        Set(ByVal value As Integer)

            hBatteryLevelFollower = value
            ' Clamped to 0..100 like the Dictator level.
            If hBatteryLevelFollower > 100 Then
                hBatteryLevelFollower = 100
            End If
            If hBatteryLevelFollower < 0 Then
                hBatteryLevelFollower = 0
            End If
        End Set
    End Property

#End Region


End Class
