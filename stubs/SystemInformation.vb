''' <summary>
''' Stand-in for the UPS as Windows shows it through System.Windows.Forms.SystemInformation.PowerStatus,
''' which Mono does not implement. Compiled in only when not building on Windows. Each call reads
''' WorkFolder\UPS.txt, a line such as "Offline 40": the power line status and the battery percent,
''' written by a try or test. Without the file the UPS reads "Online 100".
''' </summary>
Public Class SystemInformation

    Public Shared ReadOnly Property PowerStatus() As PowerStatusClass
        Get
            Dim UPSFile = ApplicationFolder() & "WorkFolder\UPS.txt"
            Dim Fields = If(File.Exists(UPSFile), File.ReadAllText(UPSFile), "Online 100").Split({" "c, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
            Return New PowerStatusClass With {
                .PowerLineStatus = [Enum].Parse(GetType(PowerLineStatus), Fields(0), True),
                .BatteryLifePercent = CInt(Fields(1)) / 100}
        End Get
    End Property

    Public Class PowerStatusClass
        Public PowerLineStatus As PowerLineStatus
        Public BatteryLifePercent As Single
    End Class

End Class
