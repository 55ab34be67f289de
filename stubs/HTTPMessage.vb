' Part of the stand-in for the OpenSource.UPnP device stack: an HTTP message and the connection that
' sends one as an HTTP/1.1 response, with only the members that Form1 and the stand-in call.
Public Class HTTPMessage
    Friend ReadOnly Tags As New List(Of String)

    Public Property StatusCode As Integer
    Public Property StatusData As String
    Public Property BodyBuffer As Byte() = {}

    Public Sub AddTag(ByVal name As String, ByVal value As String)
        Tags.Add(name & ": " & value)
    End Sub
End Class

Public Class HTTPSession
    Private ReadOnly _stream As Stream

    Friend Sub New(ByVal stream As Stream)
        _stream = stream
    End Sub

    Public Sub Send(ByVal message As HTTPMessage)
        Dim head = "HTTP/1.1 " & message.StatusCode & " " & message.StatusData & vbCrLf
        For Each tag In message.Tags
            head &= tag & vbCrLf
        Next
        Dim bytes = Encoding.UTF8.GetBytes(head & "Content-Length: " & message.BodyBuffer.Length & vbCrLf & vbCrLf)
        _stream.Write(bytes, 0, bytes.Length)
        _stream.Write(message.BodyBuffer, 0, message.BodyBuffer.Length)
    End Sub
End Class
