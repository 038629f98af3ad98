' Runs the recorder as its own process, as its users do, against the stand-in from stubs/LiveStream,
' serving segment files that a test writes into a new folder.
Public Class Live
    Implements IDisposable
    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory("crstreamrec").FullName
    ' What the stand-in printed, a line each, filled on its reader thread.
    Public ReadOnly Requests As New Concurrent.ConcurrentQueue(Of String)
    Private ReadOnly Port As Integer
    Private ReadOnly Server As Process

    ' Make writes the streams' segment files into the folder it is given; then the stand-in starts on it.
    Public Sub New(Make As Action(Of String))
        Make(Path.Combine(Folder, "streams"))
        Dim Free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Free.Start()
        Port = CType(Free.LocalEndpoint, Net.IPEndPoint).Port
        Free.Stop()
        Server = Start("LiveStream.dll", Port.ToString, Path.Combine(Folder, "streams"))
        AddHandler Server.OutputDataReceived, Sub(s, e) Requests.Enqueue(e.Data)
        Server.BeginOutputReadLine()
        Threading.SpinWait.SpinUntil(Function() Requests.Any(Function(Line) Line?.StartsWith("Listening")), 10000)
    End Sub

    ' Segment files that hold their own name, such as "video/s1.ts".
    Public Shared Function Segments(ParamArray Names As String()) As Live
        Return New Live(Sub(Streams)
                            For Each Name As String In Names
                                Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(Streams, Name)))
                                File.WriteAllText(Path.Combine(Streams, Name), Name & ";")
                            Next
                        End Sub)
    End Function

    Public Function Url(Address As String) As String
        Return "http://127.0.0.1:" & Port & "/" & Address
    End Function

    ' Runs the recorder with -TS at the stand-in and -Data in the folder until it ends by itself.
    Public Function Record(ParamArray Args As String()) As (Code As Integer, Output As String)
        Using Recorder As Process = Start("CRStreamRec.dll", Args.Concat({"-TS:" & Url(""), "-Data:" & Folder & "/data"}).ToArray)
            Dim Output As Task(Of String) = Recorder.StandardOutput.ReadToEndAsync()
            If Not Recorder.WaitForExit(90000) Then Recorder.Kill()
            Return (Recorder.ExitCode, Output.Result)
        End Using
    End Function

    ' A file that the recorder wrote, as -Data and the name are joined by it; Nothing if it is not there.
    Public Function Recorded(Name As String) As String
        Dim File_Name As String = Folder & "/data\" & Name
        Return If(File.Exists(File_Name), File.ReadAllText(File_Name), Nothing)
    End Function

    Private Shared Function Start(Program As String, ParamArray Args As String()) As Process
        Dim Info As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True}
        Info.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, Program))
        For Each item As String In Args
            Info.ArgumentList.Add(item)
        Next
        Return Process.Start(Info)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Server.Dispose()
        Directory.Delete(Folder, True)
    End Sub
End Class
