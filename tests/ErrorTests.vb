''' <summary>
''' Each test serves a chosen set of segment files, runs the recorder against them and checks what
''' it leaves behind. The cases are a playlist or segment that does not answer, and two runs that
''' share one -Data folder.
''' </summary>
Public Class ErrorTests
    <Fact>
    Public Sub A_playlist_that_does_not_answer_ends_the_run_without_output()
        Using Site As Live = Live.Segments()
            Dim Run = Site.Record("-File:rec.ts", "-M3U8:" & Site.Url("video.m3u8"))
            Assert.Equal(0, Run.Code)
            Assert.Contains("No video files found", Run.Output)
            Assert.Null(Site.Recorded("rec.ts"))
        End Using
    End Sub

    <Fact>
    Public Sub An_audio_address_that_does_not_answer_still_records_the_video()
        ' Only video segments exist, so the audio playlist answers 404 while the video is still
        ' recorded.
        Using Site As Live = Live.Segments("video/s1.ts", "video/s2.ts")
            Dim Run = Site.Record("-File:rec.ts", "-M3U8:" & Site.Url("video.m3u8"), "-Audio:" & Site.Url("audio.m3u8"))
            Assert.Equal(0, Run.Code)
            Assert.Equal("video/s1.ts;video/s2.ts;", Site.Recorded("rec.ts"))
            Assert.Null(Site.Recorded("rec.tsa"))
        End Using
    End Sub

    <Fact>
    Public Sub A_segment_that_fails_to_download_is_passed_over()
        ' "?" starts the query of the address, so the stand-in is asked for video/s2 and answers 404.
        Using Site As Live = Live.Segments("video/s1.ts", "video/s2?.ts", "video/s3.ts")
            Site.Record("-File:rec.ts", "-M3U8:" & Site.Url("video.m3u8"))
            ' s2 is missing because its download returned False, and WC_Collect dropped that index
            ' without appending it.
            Assert.Equal("video/s1.ts;video/s3.ts;", Site.Recorded("rec.ts"))
        End Using
    End Sub

    <Fact>
    Public Sub Two_recordings_into_one_Data_folder_keep_their_own_segments()
        ' Both runs number their segments from 1; the recording name in each segment file keeps
        ' one run from appending the other's files.
        Using Site As Live = Live.Segments("one/s1.ts", "one/s2.ts", "two/s1.ts", "two/s2.ts")
            Dim One = Task.Run(Function() Site.Record("-File:one.ts", "-M3U8:" & Site.Url("one.m3u8")))
            Dim Two = Task.Run(Function() Site.Record("-File:two.ts", "-M3U8:" & Site.Url("two.m3u8")))
            Task.WaitAll(One, Two)
            Assert.Equal("one/s1.ts;one/s2.ts;", Site.Recorded("one.ts"))
            Assert.Equal("two/s1.ts;two/s2.ts;", Site.Recorded("two.ts"))
        End Using
    End Sub
End Class
