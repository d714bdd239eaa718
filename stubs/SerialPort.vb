' Stand-in for System.IO.Ports.SerialPort, compiled into the updater where the framework's serial
' port doesn't work (Mono). The port is its device file, opened for reading and writing; a reader
' thread queues the bytes as they come and raises DataReceived.
Namespace Global.System.IO.Ports
    Public Class SerialPort
        Private ReadOnly portName As String
        Private stream As FileStream
        Private ReadOnly received As New Collections.Concurrent.BlockingCollection(Of Byte)

        Public Event DataReceived(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs)
        Public Property DataBits As Integer
        Public Property DiscardNull As Boolean
        Public Property DtrEnable As Boolean

        Public Sub New(ByVal portName As String)
            Me.portName = portName
        End Sub

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return stream IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property BytesToRead As Integer
            Get
                Return received.Count
            End Get
        End Property

        Public Sub Open()
            stream = New FileStream(portName, FileMode.Open, FileAccess.ReadWrite)
            Dim reader As New Threading.Thread(AddressOf ReadLoop)
            reader.IsBackground = True
            ' The reader has a FileStream of its own on the port's handle: a FileStream's buffer
            ' can't serve a blocked read and a write at once.
            reader.Start(New FileStream(stream.SafeFileHandle, FileAccess.Read))
        End Sub

        Public Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            stream.Write(buffer, offset, count)
            stream.Flush()
        End Sub

        Public Function ReadByte() As Integer
            Return received.Take()
        End Function

        Public Sub Close()
            stream.Close()
            stream = Nothing
        End Sub

        Private Sub ReadLoop(ByVal source As Object)
            Dim buffer(4095) As Byte
            Try
                Dim count As Integer = source.Read(buffer, 0, buffer.Length)
                While count > 0
                    For i As Integer = 0 To count - 1
                        received.Add(buffer(i))
                    Next
                    RaiseEvent DataReceived(Me, Nothing)
                    count = source.Read(buffer, 0, buffer.Length)
                End While
            Catch ex As Exception
                ' the port was closed, or its device went away
            End Try
        End Sub
    End Class
End Namespace
