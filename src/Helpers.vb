''' <summary>
''' Helpers shared by the service's parts.
''' </summary>
Public Module Helpers

    Public ReadOnly DateTimeUndefined As Date = Date.MinValue

    Public Const ASCII30RecordSeparator As Char = ChrW(30)

    Private SingleInstanceToken As FileStream

    ''' <summary>
    ''' Locks the token file for the life of the process; False when another process holds it
    ''' for longer than WaitSeconds.
    ''' </summary>
    Public Function AmIFirst(ByVal TokenFile As String, ByVal WaitSeconds As Integer) As Boolean
        SingleInstanceToken = New FileStream(TokenFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
        For I = 0 To WaitSeconds
            Try
                SingleInstanceToken.Lock(0, 1)
                Return True
            Catch ex As IOException
                Threading.Thread.Sleep(1000)
            End Try
        Next
        Return False
    End Function

    ''' <summary>
    ''' The folder of the program's own exe, with its trailing separator.
    ''' </summary>
    Public Function ApplicationFolder() As String
        Return Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location) & Path.DirectorySeparatorChar
    End Function

    Public Sub ObjectFromXMLFile(Of T)(ByRef Obj As T, ByVal FileName As String)
        Using Reader As New StreamReader(FileName, Text.Encoding.UTF8)
            Obj = New Xml.Serialization.XmlSerializer(GetType(T)).Deserialize(Reader)
        End Using
    End Sub

    Public Sub ObjectToXMLFile(ByVal Obj As Object, ByVal FileName As String)
        Using Writer As New StreamWriter(FileName, False, Text.Encoding.UTF8)
            Dim Serializer As New Xml.Serialization.XmlSerializer(Obj.GetType)
            Serializer.Serialize(Writer, Obj)
        End Using
    End Sub

    Public Function DateTimeToStdString(ByVal Value As Date) As String
        Return Value.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function DateTimeToXMLString(ByVal Value As Date) As String
        Return Xml.XmlConvert.ToString(Value, Xml.XmlDateTimeSerializationMode.RoundtripKind)
    End Function

    Public Function SameContentByteArray(ByVal A() As Byte, ByVal B() As Byte) As Boolean
        Return A.SequenceEqual(B)
    End Function

End Module
