Public Class Class_Downloader
    Public Pri_Debug As Boolean
    Public Output_File As String
    ' The count of addresses taken so far; the number of each segment in the order it was handed over.
    Public URL_Index As Integer = 0
    Private ReadOnly Pri_Path As String
    Private ReadOnly Pri_Name As String
    Private ReadOnly URLs As New HashSet(Of String)
    ' Running or finished downloads by segment number; True when the segment file was written.
    Private ReadOnly Downloads As New Dictionary(Of Integer, Task(Of Boolean))
    Private Merge_Index As Integer = 0
    Public Sub New(Path As String, Name As String)
        Pri_Path = Path
        Pri_Name = Name
    End Sub
    Public Sub DownloadFiles(Files As List(Of String))
        SyncLock Downloads
            For Each item As String In Files
                ' A live playlist repeats its entries from poll to poll; each address is taken once.
                If URLs.Add(item) Then
                    URL_Index += 1
                    If Pri_Debug Then Error_Message(Nothing, "DownloadFiles " & Pri_Name & " " & URL_Index & ": " & item)
                    Downloads(URL_Index) = Download(item, Segment_File(URL_Index))
                End If
            Next
        End SyncLock
    End Sub
    Private Function Segment_File(Index As Integer) As String
        ' The file name carries the recording's name, so recordings that share Pri_Data keep apart.
        Return Pri_Path & "\" & Pri_Channel_File & "_" & Pri_Name & "_" & Index
    End Function
    Private Async Function Download(URL As String, File_Name As String) As Task(Of Boolean)
        Try
            File.WriteAllBytes(File_Name, Await Client.GetByteArrayAsync(URL))
            Return True
        Catch ex As Exception
            Error_Message(ex, "Download " & URL)
            Return False
        End Try
    End Function
    Public Sub WC_Collect()
        SyncLock Downloads
            ' Segments are appended strictly in order, up to the first one that is not ready yet.
            Do While Downloads.ContainsKey(Merge_Index + 1)
                Dim Downloaded As Task(Of Boolean) = Downloads(Merge_Index + 1)
                Dim File_Name As String = Segment_File(Merge_Index + 1)
                If Not Downloaded.IsCompleted OrElse Downloaded.Result AndAlso DateiInBenutzung(File_Name) Then Exit Do
                ' A segment whose download failed is passed over.
                If Downloaded.Result Then
                    Using Output As New FileStream(Output_File, FileMode.Append), Segment As FileStream = File.OpenRead(File_Name)
                        Segment.CopyTo(Output)
                    End Using
                    File.Delete(File_Name)
                    If Pri_Debug Then Error_Message(Nothing, "WC_Collect " & Pri_Name & " " & (Merge_Index + 1) & " appended to " & Output_File)
                End If
                Downloads.Remove(Merge_Index + 1)
                Merge_Index += 1
            Loop
        End SyncLock
    End Sub
End Class
