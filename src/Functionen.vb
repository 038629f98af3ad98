' Keeps program-wide settings as module fields, which Record's constructor fills from the launch
' arguments, and offers two helpers. Error_Message appends debug entries to a log named from
' Pri_Data and Pri_Channel_File, and DateiInBenutzung checks whether a file can be opened under an
' exclusive lock.
Imports System.IO

Module Functionen
    Public Pri_Channel_Name As String
    Public Pri_Channel_TS As String
    Public Pri_Channel_File As String
    Public Pri_Channel_Audio As String
    Public Pri_Data As String
    Public Pri_Debug As Boolean
    Public Pri_Website As String
    Public Pri_Convert As Boolean
    Public Pri_Sequence As String
    Private Pri_Channel_M3U8 As String
    Public Property Pro_Channel_M3U8 As String
        Get
            Return Pri_Channel_M3U8
        End Get
        Set(value As String)
            Pri_Channel_M3U8 = value
        End Set
    End Property
    Public Pri_Channel_M3U8_Sequence As String
    ''' <summary>
    ''' Writes only when Pri_Debug is set, to Pri_Data\Pri_Channel_File.log, and swallows any
    ''' failure while writing so the caller never sees it.
    ''' </summary>
    Public Sub Error_Message(ex As Exception, sender As String)
        If Pri_Debug Then
            Try
                Using myStreamWriter As StreamWriter = File.AppendText(Pri_Data & "\" & Pri_Channel_File & ".log")
                    myStreamWriter.WriteLine(String.Format("{0} {1}", DateTime.Now.ToLongTimeString(), DateTime.Now.ToShortDateString()) + String.Format(" {0}", sender))
                    If ex IsNot Nothing Then
                        myStreamWriter.WriteLine(String.Format("Exception: {0}", ex.Message))
                        myStreamWriter.WriteLine(String.Format("InnerException: {0}", ex.InnerException))
                        myStreamWriter.WriteLine(String.Format("Source: {0}", ex.Source))
                        myStreamWriter.WriteLine("-------------------------------")
                    End If
                End Using
            Catch ex2 As Exception
            End Try
        End If
    End Sub
    Friend Function DateiInBenutzung(ByVal Dateipfad As String) As Boolean
        'wird eine Datei gerade bearbeitet? 
        Dim DateinummerFrei As Integer = FreeFile()
        FileClose(DateinummerFrei)
        DateiInBenutzung = False
        Try
            ' Opening for input with LockReadWrite fails while another handle has the file open,
            ' and also when the path does not exist, so a missing file also reports True.
            FileOpen(DateinummerFrei, Dateipfad, OpenMode.Input, OpenAccess.Default, OpenShare.LockReadWrite)
        Catch ex As Exception
            DateiInBenutzung = True
        Finally
            FileClose(DateinummerFrei)
        End Try
    End Function
End Module
