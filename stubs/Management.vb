' Stand-in for WMI (System.Management), compiled into the updater where WMI can't be had. It
' answers "SELECT * FROM Win32_SerialPort" from a plain text ports table, a line a port: its
' DeviceID, a tab and its PNPDeviceID. The table is the file that the environment variable
' SELVIMEX_PORTS names, by default selvimex-ports.txt in the temp folder; no table means no ports.
Namespace Global.System.Management
    Public Class ManagementObjectSearcher
        Private ReadOnly query As String

        Public Sub New(ByVal scope As String, ByVal query As String)
            Me.query = query
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            If query <> "SELECT * FROM Win32_SerialPort" Then Throw New ManagementException("Invalid class")
            Dim ports As New ManagementObjectCollection
            Dim table As String = Environment.GetEnvironmentVariable("SELVIMEX_PORTS")
            If table Is Nothing Then table = IO.Path.Combine(IO.Path.GetTempPath(), "selvimex-ports.txt")
            If IO.File.Exists(table) Then
                For Each line As String In IO.File.ReadAllLines(table)
                    Dim fields() As String = line.Split(ControlChars.Tab)
                    If fields.Length = 2 Then ports.Add(New ManagementObject(fields(0), fields(1)))
                Next
            End If
            Return ports
        End Function

        ' The table is read whole, so there is nothing to release.
        Public Sub Dispose()
        End Sub
    End Class

    Public Class ManagementObjectCollection
        Inherits List(Of ManagementObject)

        Public Sub Dispose()
        End Sub
    End Class

    Public Class ManagementObject
        Private ReadOnly properties As New Dictionary(Of String, Object)

        Friend Sub New(ByVal deviceID As String, ByVal pnpDeviceID As String)
            properties("DeviceID") = deviceID
            properties("PNPDeviceID") = pnpDeviceID
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return properties(name)
            End Get
        End Property
    End Class

    Public Class ManagementException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace
