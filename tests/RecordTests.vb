''' <summary>
''' Covers the usual runs: a video stream with an init segment, audio beside the video, playlists
''' addressed by number, and the log that -Debug writes. Each stream goes offline 3 s after its last
''' segment, which ends the run by itself.
''' </summary>
Public Class RecordTests
    <Fact>
    Public Sub Records_the_video_in_order_and_ends_when_the_stream_goes_offline()
        Using Site As Live = Live.Segments("video/init.mp4", "video/s1.ts", "video/s2.ts", "video/s3.ts")
            Dim Run = Site.Record("-Name:Test", "-File:rec.ts", "-M3U8:" & Site.Url("video.m3u8"))
            Assert.Equal(0, Run.Code)
            Assert.Contains("Name: Test", Run.Output)
            Assert.Contains("File: rec.ts", Run.Output)
            Assert.Contains("No video files found", Run.Output)
            Assert.Equal("video/init.mp4;video/s1.ts;video/s2.ts;video/s3.ts;", Site.Recorded("rec.ts"))
            ' The segment files are gone once appended, and no log is written without -Debug.
            Assert.Equal({"data\rec.ts"}, Directory.GetFiles(Site.Folder).Select(AddressOf Path.GetFileName))
        End Using
    End Sub

    <Fact>
    Public Sub Records_the_audio_beside_the_video()
        Using Site As Live = Live.Segments("video/s1.ts", "video/s2.ts", "video/s3.ts", "audio/s1.ts", "audio/s2.ts", "audio/s3.ts")
            Dim Run = Site.Record("-File:rec.ts", "-M3U8:" & Site.Url("video.m3u8"), "-Audio:" & Site.Url("audio.m3u8"))
            Assert.Equal(0, Run.Code)
            Assert.Equal("video/s1.ts;video/s2.ts;video/s3.ts;", Site.Recorded("rec.ts"))
            Assert.Equal("audio/s1.ts;audio/s2.ts;audio/s3.ts;", Site.Recorded("rec.tsa"))
        End Using
    End Sub

    <Fact>
    Public Sub Records_from_numbered_playlists()
        Using Site As Live = Live.Segments("video/s1.ts", "video/s2.ts", "video/s3.ts", "video/s4.ts")
            Dim Run = Site.Record("-File:rec.ts", "-M3U8:" & Site.Url("video/"), "-Squence:{0}.m3u8")
            Assert.Contains("Squence: {0}.m3u8", Run.Output)
            Assert.Equal("video/s1.ts;video/s2.ts;video/s3.ts;video/s4.ts;", Site.Recorded("rec.ts"))
            Assert.Matches("/video/[1-9][0-9]*\.m3u8", String.Join(vbLf, Site.Requests))
        End Using
    End Sub

    <Fact>
    Public Sub Logs_the_arguments_and_segments_with_Debug()
        Using Site As Live = Live.Segments("video/s1.ts", "video/s2.ts")
            Site.Record("-File:rec.ts", "-M3U8:" & Site.Url("video.m3u8"), "-Debug:True")
            Dim Log As String = Site.Recorded("rec.ts.log")
            Assert.Contains("-M3U8:" & Site.Url("video.m3u8"), Log)
            Assert.Contains(Site.Url("video/s1.ts"), Log)
            Assert.Contains(Site.Url("video/s2.ts"), Log)
        End Using
    End Sub
End Class
