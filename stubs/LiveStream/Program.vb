' Stand-in for the streaming site that CRStreamRec records from, which can't be reached here.
' Usage: LiveStream <port> <folder>. Each subfolder F of <folder> is one live stream: its files, sorted
' by name, are its segments (init.* is its init segment), and from the start one more segment is
' published each second. /F.m3u8 or /F/<anything>.m3u8 answers F's live playlist with the last 3
' segments published, each with "&nc=" and the seconds since the start appended, empty once 3 s
' have passed after the last one; /F/<file> answers the file.
Module Program
    Sub Main(args As String())
        Dim Listener As New Net.HttpListener
        Listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        Listener.Start()
        Dim Start As DateTime = DateTime.UtcNow
        Console.WriteLine("Listening on http://127.0.0.1:" & args(0) & "/")
        Do
            Dim Context As Net.HttpListenerContext = Listener.GetContext()
            Dim Path As String = Uri.UnescapeDataString(Context.Request.Url.AbsolutePath)
            Console.WriteLine(Path)
            Dim Parts As String() = Path.TrimStart("/"c).Split("/"c)
            Dim Stream As String = If(Parts(0).EndsWith(".m3u8"), Parts(0).Substring(0, Parts(0).Length - 5), Parts(0))
            Dim Folder As String = IO.Path.Combine(args(1), Stream)
            Dim Reply As Byte() = Nothing
            If Stream.Length > 0 AndAlso IO.Directory.Exists(Folder) Then
                If Path.EndsWith(".m3u8") Then
                    Reply = Text.Encoding.UTF8.GetBytes(Playlist(Folder, Stream, (DateTime.UtcNow - Start).TotalSeconds))
                ElseIf Parts.Length = 2 AndAlso IO.File.Exists(IO.Path.Combine(Folder, Parts(1))) Then
                    Reply = IO.File.ReadAllBytes(IO.Path.Combine(Folder, Parts(1)))
                End If
            End If
            If Reply Is Nothing Then
                Context.Response.StatusCode = 404
            Else
                Context.Response.OutputStream.Write(Reply)
            End If
            Context.Response.Close()
        Loop
    End Sub
    Function Playlist(Folder As String, Stream As String, Seconds As Double) As String
        Dim Files As List(Of String) = IO.Directory.GetFiles(Folder).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal).ToList()
        Dim Init As String = Files.Find(Function(f) f.StartsWith("init."))
        Files.Remove(Init)
        Dim Published As Integer = Math.Min(Files.Count, CInt(Math.Floor(Seconds)) + 1)
        ' Three seconds after the last segment was published the stream is offline and nothing is listed.
        Dim First As Integer = If(Seconds >= Files.Count + 2, Published, Math.Max(0, Published - 3))
        Dim Lines As New List(Of String) From {"#EXTM3U", "#EXT-X-MEDIA-SEQUENCE:" & First}
        If Init IsNot Nothing AndAlso First < Published Then Lines.Add("#EXT-X-MAP:URI=""" & Stream & "/" & Init & """")
        For i As Integer = First To Published - 1
            Lines.Add("#EXTINF:1.0,")
            ' The site adds a no-cache parameter that changes every second; the recorder cuts it off.
            Lines.Add(Stream & "/" & Files(i) & "&nc=" & CInt(Math.Floor(Seconds)))
        Next
        Return String.Join(vbLf, Lines)
    End Function
End Module
