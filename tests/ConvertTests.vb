''' <summary>
''' Builds a real three-second video stream and audio stream with ffmpeg, records both with
''' -Convert:True, then asks ffprobe which streams the MP4 holds.
''' </summary>
Public Class ConvertTests
    <Fact>
    Public Sub Converts_the_recording_to_an_MP4_with_Convert()
        Using Site As New Live(Sub(Streams)
                                   For Each Stream As String In {"video", "audio"}
                                       Directory.CreateDirectory(Path.Combine(Streams, Stream))
                                   Next
                                   ' At 10 frames a second, -g 10 puts a keyframe every second, so
                                   ' each one-second cut of the segment muxer lands on one.
                                   Tool("ffmpeg", "-f lavfi -i testsrc=duration=3:size=160x120:rate=10 -c:v libx264 -g 10 -f segment -segment_time 1 video/s%d.ts", Streams)
                                   Tool("ffmpeg", "-f lavfi -i sine=duration=3 -c:a aac -f segment -segment_time 1 audio/s%d.ts", Streams)
                               End Sub)
            Dim Run = Site.Record("-File:rec.ts", "-M3U8:" & Site.Url("video.m3u8"), "-Audio:" & Site.Url("audio.m3u8"), "-Convert:True")
            Assert.Equal(0, Run.Code)
            Dim Streams As String = Tool("ffprobe", "-show_entries stream=codec_type -of csv=p=0 """ & Site.Folder & "/data\rec.mp4""", Site.Folder)
            ' Video comes before audio because Convert passes the inputs in that order.
            Assert.Equal({"video", "audio"}, Streams.Split(vbLf, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Trim))
        End Using
    End Sub

    Private Shared Function Tool(Program As String, Args As String, Folder As String) As String
        ' -v error keeps the tool quiet except for errors, and stdout is read to the end before
        ' waiting, so a full pipe cannot stall it.
        Using Running As Process = Process.Start(New ProcessStartInfo(Program, "-v error " & Args) With {.WorkingDirectory = Folder, .RedirectStandardOutput = True})
            Dim Output As String = Running.StandardOutput.ReadToEnd()
            Running.WaitForExit()
            Return Output
        End Using
    End Function
End Class
