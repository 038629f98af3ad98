''' <summary>
''' Main builds a Record from the arguments, subscribes to Record_Close and parks its own thread for
''' good. On Record_Close, each existing downloader appends the segments already finished, and
''' ffmpeg merges the outputs into an MP4 when Pri_Convert is set. Environment.Exit then ends the
''' process with code 0, even though Main never returns.
''' </summary>
Module Program
    Private Rec As Record
    Sub Main(OpenArgs As String())
        Rec = New Record(OpenArgs)
        AddHandler Rec.Record_Close, AddressOf Record_Close
        ' Record works on its timer threads until it raises Record_Close.
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
    Private Sub Record_Close()
        ' WC_Collect stops at the first segment still downloading, so only segments that have
        ' finished reach the output here.
        Rec.CD?.WC_Collect()
        Rec.AD?.WC_Collect()
        If Pri_Convert Then Convert()
        Environment.Exit(0)
    End Sub
    ' Copies the recorded streams, without re-encoding, into one MP4 beside the video file.
    Private Sub Convert()
        Try
            Dim ffmpeg As New ProcessStartInfo("ffmpeg")
            ffmpeg.ArgumentList.Add("-y")
            For Each Downloader As Class_Downloader In {Rec.CD, Rec.AD}
                If Downloader IsNot Nothing Then
                    ffmpeg.ArgumentList.Add("-i")
                    ffmpeg.ArgumentList.Add(Downloader.Output_File)
                End If
            Next
            ffmpeg.ArgumentList.Add("-c")
            ffmpeg.ArgumentList.Add("copy")
            ' The MP4 takes CD's output name with the extension changed, so rec.ts becomes
            ' rec.mp4.
            ffmpeg.ArgumentList.Add(Path.ChangeExtension(Rec.CD.Output_File, ".mp4"))
            Using Process_ffmpeg As Process = Process.Start(ffmpeg)
                Process_ffmpeg.WaitForExit()
                Console.WriteLine("Convert: ffmpeg exit code " & Process_ffmpeg.ExitCode & " " & ffmpeg.ArgumentList.Last)
                If Process_ffmpeg.ExitCode <> 0 Then Error_Message(New Exception("ffmpeg exit code " & Process_ffmpeg.ExitCode), "Convert")
            End Using
        Catch ex As Exception
            Console.WriteLine("Convert: " & ex.Message)
            Error_Message(ex, "Convert")
        End Try
    End Sub
End Module
