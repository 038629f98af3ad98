''' <summary>
''' Records a live stream by polling an HLS playlist, and optionally a separate audio playlist, and
''' handing the segment URLs it finds to Class_Downloader objects. The constructor parses the launch
''' arguments into Functionen's shared fields, builds the downloaders, polls once and then starts
''' two timers. Timer_M3U8 re-polls both playlists every 2 seconds and Timer_Merge calls WC_Collect
''' on each downloader every second; each handler stops its own timer while it works. Error_Counter,
''' shared by both polls, counts empty results, and past its limits the timers stop and Close raises
''' Record_Close.
''' </summary>
Public Class Record
    Friend Timer_M3U8 As New System.Timers.Timer
    Friend Timer_Merge As New System.Timers.Timer
    Friend CD As Class_Downloader
    Friend AD As Class_Downloader
    Friend Event Record_Close()
    ''' <summary>
    ''' Raised by empty video and audio polls alike and reset by either one when it finds segments,
    ''' so both limits act on one count.
    ''' </summary>
    Private Error_Counter As Integer = 0
    ''' <summary>
    ''' Fills the {0} of Pri_Sequence when playlists are fetched per sequence; it jumps to follow
    ''' the server and rises by one after each video poll with segments.
    ''' </summary>
    Private Sequenz_ID As Integer = 0
    ''' <summary>
    ''' Each argument is matched by its -Key prefix, and its value is the item with "-Key:" removed
    ''' and trimmed, so "-Name: abc " gives "abc"; -Convert and -Debug are True only for the exact
    ''' text True.
    ''' </summary>
    Public Sub New(OpenArgs As String())
        Try
            Timer_M3U8 = New System.Timers.Timer(2000)
            AddHandler Timer_M3U8.Elapsed, AddressOf Timer_M3U8_Elapsed
            Timer_Merge = New System.Timers.Timer(1000)
            AddHandler Timer_Merge.Elapsed, AddressOf Timer_Merge_Elapsed
            Try
                Dim x_args As String = ""
                For Each item As String In OpenArgs
                    x_args &= item & vbNewLine
                    If item.StartsWith("-Name") Then
                        Pri_Channel_Name = item.Replace("-Name:", "").Trim
                        Console.WriteLine("Name: " & Pri_Channel_Name)
                    End If
                    If item.StartsWith("-Res") Then
                        Select Case item.Replace("-Res:", "").Trim
                            Case "0"
                                Console.WriteLine("Resolution: Best")
                            Case "1"
                                Console.WriteLine("Resolution: Minimal")
                            Case "2" ' sd
                                Console.WriteLine("Resolution: SD")
                            Case "3" ' hd
                                Console.WriteLine("Resolution: HD")
                            Case "4" ' full hd
                                Console.WriteLine("Resolution: Full HD")
                        End Select
                    End If
                    If item.StartsWith("-M3U8") Then
                        Pro_Channel_M3U8 = item.Replace("-M3U8:", "").Trim
                    End If
                    If item.StartsWith("-Audio") Then
                        Pri_Channel_Audio = item.Replace("-Audio:", "").Trim
                    End If
                    If item.StartsWith("-TS") Then
                        Pri_Channel_TS = item.Replace("-TS:", "").Trim
                    End If
                    If item.StartsWith("-Site") Then
                        Pri_Website = item.Replace("-Site:", "").Trim
                        Console.WriteLine("Website: " & Pri_Website)
                    End If
                    If item.StartsWith("-File") Then
                        Pri_Channel_File = item.Replace("-File:", "").Trim
                        Console.WriteLine("File: " & Pri_Channel_File)
                    End If
                    If item.StartsWith("-Data") Then
                        Pri_Data = item.Replace("-Data:", "").Trim
                    End If
                    If item.StartsWith("-Convert") Then
                        Pri_Convert = item.Replace("-Convert:", "").Trim = "True"
                    End If
                    If item.StartsWith("-Debug") Then
                        Pri_Debug = item.Replace("-Debug:", "").Trim = "True"
                    End If
                    If item.StartsWith("-Squence") Then
                        Pri_Sequence = item.Replace("-Squence:", "").Trim
                        Console.WriteLine("Squence: " & Pri_Sequence)
                    End If
                Next
                ' Logged after the loop, so the -Debug value from these same arguments already
                ' decides whether it is written.
                Error_Message(Nothing, "Record.New " & vbCrLf & x_args)
            Catch ex As Exception
                Error_Message(ex, "Record.New " & Pri_Channel_Name & vbCrLf & "m3u8: " & Pro_Channel_M3U8)
                Console.WriteLine("SL_New The launch arguments are flawed")
                For Each item As String In OpenArgs
                    Console.WriteLine(item)
                Next
                Console.WriteLine("SL_New " & ex.HResult & " - " & ex.Message)
                Console.WriteLine("SL_New " & ex.Source)
            End Try
            Try
                ' A Nothing audio URL makes the test False and AndAlso skips the load; AD is
                ' created only when loading the URL returns non-empty text.
                If Pri_Channel_Audio?.Length > 0 AndAlso VParse.HTML_Load(Pri_Channel_Audio, True).Result <> "" Then
                    AD = New Class_Downloader(Pri_Data, "Audio") With {.Pri_Debug = Pri_Debug, .Output_File = Pri_Data & "\" & Pri_Channel_File & "a"}
                End If
                CD = New Class_Downloader(Pri_Data, "Video") With {.Pri_Debug = Pri_Debug, .Output_File = Pri_Data & "\" & Pri_Channel_File}
            Catch ex As Exception
                Error_Message(ex, "SL_New Start Downloader Error File: " & Pri_Data & "\" & Pri_Channel_File)
            End Try
            ' The first poll runs at once instead of after the first 2-second tick.
            M3U8_Get()
            Audio_Get()
            Timer_M3U8.Start()
            Timer_Merge.Start()
            Console.WriteLine("Openargs")
            For Each item As String In OpenArgs
                Console.WriteLine(item)
            Next
        Catch ex As Exception
            Error_Message(ex, "SL_New")
        End Try
    End Sub
    Private Sub Timer_M3U8_Elapsed(sender As Object, e As EventArgs)
        Timer_M3U8.Stop()
        M3U8_Get()
        Audio_Get()
        Timer_M3U8.Start()
    End Sub
    Private Sub M3U8_Get()
        Try
            Dim x_lines As String()
            ' The URL is Pro_Channel_M3U8 plus Pri_Sequence formatted with Sequenz_ID; a format of
            ' ?s={0} with Sequenz_ID 7 appends ?s=7.
            If Pri_Sequence?.Length > 0 Then
                Error_Message(Nothing, "M3U8_Get " & Pro_Channel_M3U8 & String.Format(Pri_Sequence, Sequenz_ID))
                x_lines = VParse.GetPOST(Pro_Channel_M3U8 & String.Format(Pri_Sequence, Sequenz_ID), Nothing).Result.Split(vbLf)
                For Each item In x_lines
                    If item?.StartsWith("#EXT-X-MEDIA-SEQUENCE:") Then
                        ' The tag is 22 characters, so the rest is the server's sequence number;
                        ' non-numeric text throws and is logged by the Catch below.
                        Dim x_Sequenz_ID As Integer = item?.Substring(22)
                        ' The fetched list is kept if the server's number plus 3 is at most
                        ' Sequenz_ID; otherwise Sequenz_ID becomes that number plus 2 and is
                        ' refetched, e.g. 0 against 100 loads 102.
                        If x_Sequenz_ID + 3 <= Sequenz_ID Then
                            Exit For
                        End If
                        Sequenz_ID = x_Sequenz_ID + 2
                        x_lines = VParse.GetPOST(Pro_Channel_M3U8 & String.Format(Pri_Sequence, Sequenz_ID), Nothing).Result.Split(vbLf)
                        Exit For
                    End If
                Next
            Else
                Error_Message(Nothing, "M3U8_Get " & Pro_Channel_M3U8)
                x_lines = VParse.GetPOST(Pro_Channel_M3U8, Nothing).Result.Split(vbLf)
                ' A reply of fewer than two lines is loaded again through HTML_Load.
                If x_lines.Count < 2 Then
                    x_lines = VParse.HTML_Load(Pro_Channel_M3U8, True).Result.Split(vbLf)
                End If
            End If
            Dim Files As New List(Of String)
            For Each item As String In x_lines
                ' An #EXT-X-MAP URI is taken only as the first entry and only while CD.URL_Index
                ' is 0.
                If Files?.Count = 0 And CD?.URL_Index = 0 And item?.StartsWith("#EXT-X-MAP:URI=") Then
                    Dim x_file As String = item.Replace("#EXT-X-MAP:URI=", "").Replace("""", "")
                    Files.Add(IIf(x_file.StartsWith("http"), x_file, Pri_Channel_TS & x_file))
                End If
                ' Segment lines start with http or media or contain .ts or .pts and are not
                ' #EXT-X- tags; splitting on LF leaves the CR that is stripped next.
                If (item.StartsWith("http") Or item.StartsWith("media") Or item.IndexOf(".ts") > -1 Or item.IndexOf(".pts") > -1) And Not item.StartsWith("#EXT-X-") Then
                    Dim x_m3u8 As String = item.Replace(vbCr, "")
                    ' Everything from &nc= on is dropped, so seg.ts?a=1&nc=5 becomes seg.ts?a=1.
                    If x_m3u8.IndexOf("&nc=") > -1 Then
                        x_m3u8 = x_m3u8.Substring(0, x_m3u8.IndexOf("&nc="))
                    End If
                    ' For a line holding URI="...", keep the text between the first URI=" and
                    ' the last quote.
                    If x_m3u8.IndexOf("URI=""") > 0 Then
                        x_m3u8 = x_m3u8.Substring(x_m3u8.IndexOf("URI=""") + 5, x_m3u8.LastIndexOf("""") - (x_m3u8.IndexOf("URI=""") + 5))
                    End If
                    If x_m3u8.Length > 0 Then
                        ' Relative names get Pri_Channel_TS in front: seg5.ts with B/ becomes
                        ' B/seg5.ts.
                        Files.Add(IIf(x_m3u8.StartsWith("http"), x_m3u8, Pri_Channel_TS & x_m3u8))
                    End If
                End If
            Next
            ' Tested before this poll's result is counted, so once the count exceeds 4 the
            ' recording closes whatever this poll found.
            If Error_Counter > 4 Then
                Timer_M3U8.Stop()
                Timer_Merge.Stop()
                Console.WriteLine("No video files found")
                Me.Close()
                Exit Sub
            End If
            If Files.Count = 0 And Error_Counter < 10 Then
                Error_Counter += 1
                Exit Sub
            End If
            If Files.Count > 0 Then
                Error_Counter = 0
                CD.DownloadFiles(Files)
                Sequenz_ID += 1
            End If
        Catch ex As Exception
            Error_Message(ex, "M3U8_Get")
        End Try
    End Sub
    Private Sub Audio_Get()
        Try
            If String.IsNullOrEmpty(Pri_Channel_Audio) Then Exit Sub
            Dim x_lines As String() = VParse.GetPOST(Pri_Channel_Audio, "").Result.Split(vbLf)
            Dim ADfiles As New List(Of String)
            For Each item As String In x_lines
                ' Audio lines are filtered and rewritten as in M3U8_Get, without sequence handling
                ' or the HTML_Load retry.
                If (ADfiles.Count = 0 AndAlso AD.URL_Index = 0) And item.StartsWith("#EXT-X-MAP:URI=") Then
                    Dim x_file As String = item.Replace("#EXT-X-MAP:URI=", "").Replace("""", "")
                    ADfiles.Add(IIf(x_file.StartsWith("http"), x_file, Pri_Channel_TS & x_file))
                End If
                If (item.StartsWith("http") Or item.StartsWith("media") Or item.IndexOf(".ts") > -1 Or item.IndexOf(".pts") > -1) And Not item.StartsWith("#EXT-X-") Then
                    Dim x_m3u8 As String = item.Replace(vbCr, "")
                    If x_m3u8.IndexOf("&nc=") > -1 Then
                        x_m3u8 = x_m3u8.Substring(0, x_m3u8.IndexOf("&nc="))
                    End If
                    If x_m3u8.IndexOf("URI=""") > 0 Then
                        x_m3u8 = x_m3u8.Substring(x_m3u8.IndexOf("URI=""") + 5, x_m3u8.LastIndexOf("""") - (x_m3u8.IndexOf("URI=""") + 5))
                    End If
                    If x_m3u8.Length > 0 Then
                        ADfiles.Add(IIf(x_m3u8.StartsWith("http"), x_m3u8, Pri_Channel_TS & x_m3u8))
                    End If
                End If
            Next
            ' Running right after M3U8_Get on the shared count, two ticks with both lists empty
            ' end here: 0 to 1 to 2, then video makes it 3 and 3 > 2 closes.
            If ADfiles.Count = 0 And Error_Counter > 2 Then
                Timer_M3U8.Stop()
                Timer_Merge.Stop()
                AD.WC_Collect()
                Console.WriteLine("No audio files found")
                Me.Close()
                Exit Sub
            End If
            If ADfiles.Count = 0 And Error_Counter < 3 Then
                Error_Counter += 1
                Console.WriteLine("No audio files found")
                Exit Sub
            End If
            If ADfiles.Count > 0 Then
                Error_Counter = 0
                AD.DownloadFiles(ADfiles)
            End If
        Catch ex As Exception
            Error_Message(ex, "Audio_Get")
        End Try
    End Sub
    ''' <summary>
    ''' The null-conditionals skip a downloader that was never created, and the Catch restarts the
    ''' timer so collecting keeps going after an exception.
    ''' </summary>
    Friend Sub Timer_Merge_Elapsed(sender As Object, e As EventArgs)
        Try
            Timer_Merge.Stop()
            CD?.WC_Collect()
            AD?.WC_Collect()
            Timer_Merge.Start()
        Catch ex As Exception
            Timer_Merge.Start()
        End Try
    End Sub
    ''' <summary>
    ''' Stops and frees nothing itself; it prints a notice and raises Record_Close, and after a
    ''' failure logs it and blocks on Console.Read.
    ''' </summary>
    Friend Sub Close()
        Try
            Console.WriteLine("It will be cleaned up. A little patience.")
            RaiseEvent Record_Close()
        Catch ex As Exception
            Error_Message(ex, "Close")
            Console.Read()
        End Try
    End Sub
    ''' <summary>
    ''' True only when a running process has this ID and a name with the prefix below; IDs below 1
    ''' return False without listing processes.
    ''' </summary>
    Friend Function Task_Runs(Prozess_ID As Integer) As Boolean
        If Prozess_ID < 1 Then Return False
        For Each proc As Process In Process.GetProcesses
            If proc.Id = Prozess_ID Then
                Return proc.ProcessName.StartsWith("CRStreamRec")
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Spins the calling thread, using CPU, until interval milliseconds have passed; zero or
    ''' negative returns after one pass.
    ''' </summary>
    Friend Sub Wait(interval As Integer)
        Dim sw As New Stopwatch
        sw.Start()
        Do
        Loop While sw.ElapsedMilliseconds < interval
        sw.Stop()
    End Sub
End Class
