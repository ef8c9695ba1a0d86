Imports System.IO
Imports System.Net

Public Class WebFileDownloader
    ''' <summary>
    ''' VB arrays are declared by their upper index, so BUFFSIZE - 1 gives a buffer of 8192 bytes,
    ''' the most each Read returns.
    ''' </summary>
    Const BUFFSIZE As Integer = 8192

    Public Event FileDownloadSizeObtained(ByVal iFileSize As Long)
    Public Event AmountDownloadedChanged(ByVal iNewProgress As Long)
    Public Event FileDownloadComplete()
    Public Event FileDownloadFailed(ByVal ex As Exception)

    'Downloads URL into LocalPath on the caller's thread; the events are raised on that thread too.
    Public Sub DownloadFileWithProgress(ByVal URL As String, ByVal LocalPath As String)
        Try
            Using Response As WebResponse = WebRequest.Create(URL).GetResponse()
                ' ContentLength is -1 when the response carries no length, so handlers may receive
                ' -1 here.
                RaiseEvent FileDownloadSizeObtained(Response.ContentLength)
                ' FileMode.Create truncates any existing file; a download that fails midway leaves
                ' the part already written.
                Using RemoteStream As Stream = Response.GetResponseStream(), LocalStream As New FileStream(LocalPath, FileMode.Create, FileAccess.Write)
                    Dim Buffer(BUFFSIZE - 1) As Byte
                    Dim BytesRead As Integer
                    Dim TotalRead As Long = 0
                    Do
                        BytesRead = RemoteStream.Read(Buffer, 0, Buffer.Length)
                        If BytesRead <= 0 Then Exit Do
                        LocalStream.Write(Buffer, 0, BytesRead)
                        TotalRead += BytesRead
                        ' The count is cumulative, so the last value raised equals the bytes
                        ' written.
                        RaiseEvent AmountDownloadedChanged(TotalRead)
                    Loop
                End Using
            End Using
        Catch ex As Exception
            ' An exception thrown by an event handler inside the Try also lands here; Return keeps
            ' FileDownloadComplete from being raised as well.
            RaiseEvent FileDownloadFailed(ex)
            Return
        End Try
        ' Raised after both Using blocks have disposed their streams, so the file is closed when
        ' handlers run.
        RaiseEvent FileDownloadComplete()
    End Sub

    Public Shared Function FormatFileSize(ByVal Size As Long) As String
        If Size < 1024 Then
            Return Size.ToString() & " bytes"
        ElseIf Size < 1024 * 1024 Then
            ' The / operator divides as Double, so 1536 gives "1.50 KB", and 1048576 falls through
            ' to "1.00 MB".
            Return (Size / 1024).ToString("0.00") & " KB"
        End If
        Return (Size / (1024 * 1024)).ToString("0.00") & " MB"
    End Function
End Class
