''' <summary>
''' Every message is appended to the text log in the folder given and written to the event log;
''' Alert messages are also mailed, and sent as SMS through mail-to-SMS gateway addresses.
''' </summary>
Public Class OutgoingMessagesClass

    ''' <summary>
    ''' Both types go to the text log and the event log; only Alert goes on to mail and SMS, as the
    ''' test at the top of Log decides.
    ''' </summary>
    Public Enum MessageTypeEnum
        Administrative
        Alert
    End Enum

    ''' <summary>
    ''' Saved inside ServerSettings.xml. Recipients are separated by commas.
    ''' </summary>
    Public Class MessageSettingsClass

        <ComponentModel.Description("SMTP server. Leave empty to send no mail or SMS.")>
        Public Property SMTPServer As String = String.Empty
        <ComponentModel.Description("SMTP port.")>
        Public Property SMTPPort As Integer = 25
        <ComponentModel.Description("Use SSL to the SMTP server.")>
        Public Property SMTPSSL As Boolean = False
        <ComponentModel.Description("SMTP user. Leave empty to send without credentials.")>
        Public Property SMTPUser As String = String.Empty
        <ComponentModel.Description("SMTP password.")>
        Public Property SMTPPassword As String = String.Empty
        <ComponentModel.Description("Sender address.")>
        Public Property MailFrom As String = String.Empty
        <ComponentModel.Description("Mail recipients. Alerts are mailed with subject and body.")>
        Public Property MailTo As String = String.Empty
        <ComponentModel.Description("Mail-to-SMS gateway addresses. Alerts are sent with the subject only.")>
        Public Property SMSTo As String = String.Empty
        <ComponentModel.Description("Windows Eventlog source.")>
        Public Property EventLogSource As String = "SharedBatteryService"

    End Class

    ''' <summary>
    ''' Prefixed to "Messages.log" by plain concatenation, so it has to end with a path separator
    ''' for the log to land inside the folder.
    ''' </summary>
    Private ReadOnly LogFolder As String
    ''' <summary>
    ''' Replaced as a whole by SetSettings, which is why it is not ReadOnly and why Log copies it
    ''' before use.
    ''' </summary>
    Private Settings As MessageSettingsClass
    ''' <summary>
    ''' Makes concurrent Log calls on this instance append one at a time, so two lines are not
    ''' written to Messages.log at once.
    ''' </summary>
    Private ReadOnly TextLogLock As New Object

    Public Sub New(ByVal LogFolder As String, ByVal Settings As MessageSettingsClass)
        Me.LogFolder = LogFolder
        SetSettings(Settings)
    End Sub

    ''' <summary>
    ''' Nothing keeps the defaults until the settings are loaded.
    ''' </summary>
    Public Sub SetSettings(ByVal Settings As MessageSettingsClass)
        ' A Nothing argument becomes a fresh MessageSettingsClass, so Log can read every setting
        ' without checking for Nothing.
        Me.Settings = If(Settings, New MessageSettingsClass)
    End Sub

    ''' <summary>
    ''' Never throws: what fails is written to the text log.
    ''' </summary>
    Public Sub Log(ByVal MessageType As MessageTypeEnum, ByVal Subject As String, ByVal Body As String, ByVal EntryType As EventLogEntryType, ByVal EventID As Integer)

        ' Read once into a local, so a SetSettings call on another thread during this Log cannot
        ' mix old and new settings within one message.
        Dim MSettings = Settings

        ' The text log comes first, before the steps that can fail or wait on the network; its
        ' fields are tab-separated, such as "Alert", "Warning", "201", "UPS status changed." and
        ' the body.
        WriteTextLog(MessageType.ToString & vbTab & EntryType.ToString & vbTab & EventID & vbTab & Subject & vbTab & Body)

        Try
            ' A failure here, for example an event source that cannot be written, is logged to the
            ' text file and does not stop the mail step.
            EventLog.WriteEntry(MSettings.EventLogSource, Subject & vbNewLine & Body, EntryType, EventID)
        Catch ex As Exception
            WriteTextLog("Event log failed: " & ex.Message)
        End Try

        ' Administrative messages end here, and so does every message while SMTPServer is empty.
        If MessageType <> MessageTypeEnum.Alert OrElse MSettings.SMTPServer = String.Empty Then Exit Sub

        Try
            Using Client As New Mail.SmtpClient(MSettings.SMTPServer, MSettings.SMTPPort)
                Client.EnableSsl = MSettings.SMTPSSL
                If MSettings.SMTPUser <> String.Empty Then Client.Credentials = New NetworkCredential(MSettings.SMTPUser, MSettings.SMTPPassword)
                If MSettings.MailTo <> String.Empty Then Client.Send(MSettings.MailFrom, MSettings.MailTo, Subject, Body)
                ' Both sends share one Try, so a failing mail send also skips the SMS; the SMS
                ' carries the subject and an empty body.
                If MSettings.SMSTo <> String.Empty Then Client.Send(MSettings.MailFrom, MSettings.SMSTo, Subject, String.Empty)
            End Using
        Catch ex As Exception
            WriteTextLog("Mail failed: " & Subject & vbTab & ex.Message)
        End Try

    End Sub

    Private Sub WriteTextLog(ByVal Line As String)
        Try
            SyncLock TextLogLock
                ' Each line starts with the UTC time in round-trip XML form; the empty Catch keeps
                ' a failing write from leaving Log, which is how Log never throws.
                File.AppendAllText(LogFolder & "Messages.log", DateTimeToXMLString(Date.UtcNow) & vbTab & Line & vbNewLine, Text.Encoding.UTF8)
            End SyncLock
        Catch
        End Try
    End Sub

End Class
