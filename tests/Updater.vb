' Runs the updater as the program starts it, My.MyApplication on a UI thread of its own, with a
' ports table of its own for the WMI stand-in, and plugs in the board's stand-in.
Public Class Updater
    Implements IDisposable

    Public ReadOnly PortsTable As String = IO.Path.GetTempFileName()
    Public Form As Form1
    Private ReadOnly ui As New Threading.Thread(AddressOf Run)
    Private board As Process

    Public Sub New(ByVal ParamArray ports() As String)
        IO.File.WriteAllLines(PortsTable, ports)
        Environment.SetEnvironmentVariable("SELVIMEX_PORTS", PortsTable)
        ui.SetApartmentState(Threading.ApartmentState.STA)
        ui.Start()
        While Form Is Nothing
            Threading.Thread.Sleep(50)
        End While
    End Sub

    Private Sub Run()
        AddHandler Application.Idle, AddressOf Started
        Call New Global.SelviMex.My.MyApplication().Run(New String() {})
    End Sub

    ' The form that the program shows, once its message loop runs: the UI thread's My.Forms.Form1.
    Private Sub Started(ByVal sender As Object, ByVal e As EventArgs)
        RemoveHandler Application.Idle, AddressOf Started
        Form = Global.SelviMex.My.MyProject.Forms.Form1
    End Sub

    Public Sub PlugBoard(ByVal serial As UInt32, ByVal hwversion As UInt32, ByVal image As String)
        Dim start As New ProcessStartInfo("mono", String.Join(" ", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GalretraBoard.exe"), serial, hwversion, image))
        start.UseShellExecute = False
        start.RedirectStandardInput = True
        board = Process.Start(start)
    End Sub

    ' Sends the board's stand-in a signal: STOP pauses it, CONT resumes it.
    Public Sub Signal(ByVal name As String)
        Process.Start("kill", "-" & name & " " & board.Id).WaitForExit()
    End Sub

    ' Reads the form on its own thread.
    Public Function Shown(Of T)(ByVal read As Func(Of Form1, T)) As T
        Return Form.Invoke(read, Form)
    End Function

    ' Waits up to 10 s for what the form shows to satisfy the condition.
    Public Function WaitFor(ByVal condition As Func(Of Form1, Boolean)) As Boolean
        Dim timeout As Date = Date.Now.AddSeconds(10)
        While Not Shown(condition)
            If Date.Now > timeout Then Return False
            Threading.Thread.Sleep(50)
        End While
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Form.Invoke(New Action(AddressOf Form.Close))
            ui.Join()
        Finally
            If board IsNot Nothing Then
                Signal("CONT")
                board.StandardInput.Close()
                board.WaitForExit()
            End If
            IO.File.Delete(PortsTable)
        End Try
    End Sub
End Class
