' Stand-in for the Google Drive download server, for runs and tests on this machine.
' GoogleDrive.exe <port> <folder> listens on 127.0.0.1:<port> and answers
' GET /uc?export=download&id=ID with the bytes of the file named ID in <folder>, 404 where there is none.
Imports System.IO
Imports System.Net

Module Program
    Sub Main(ByVal args As String())
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim id As String = context.Request.QueryString("id")
            Dim filePath As String = Path.Combine(args(1), Path.GetFileName(If(id, "")))
            If context.Request.Url.AbsolutePath = "/uc" AndAlso context.Request.QueryString("export") = "download" AndAlso File.Exists(filePath) Then
                Dim bytes As Byte() = File.ReadAllBytes(filePath)
                context.Response.ContentLength64 = bytes.Length
                context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            Else
                context.Response.StatusCode = 404
            End If
            context.Response.Close()
        Loop
    End Sub
End Module
