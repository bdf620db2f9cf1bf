Option Strict On
Option Explicit On
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization

''' <summary>
''' Stand-in for the probe's upload server, for trying the probe's Send here; not part of the
''' program. Usage: UploadServer.exe PORT FOLDER. It listens on 127.0.0.1:PORT and stores each
''' POSTed body that parses as JSON, as it came, in FOLDER as the next numbered .json file and
''' answers 200; a body that is not JSON is answered 400. It prints a line for each upload.
''' </summary>
Module UploadServer
    Sub Main(args As String())
        Dim port = Integer.Parse(args(0))
        Dim folder = Directory.CreateDirectory(args(1)).FullName
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port.ToString() & "/")
        listener.Start()
        Console.WriteLine("listening on http://127.0.0.1:{0}/, storing in {1}", port, folder)
        Do
            Dim context = listener.GetContext()
            Dim body As Byte()
            Using copy As New MemoryStream()
                context.Request.InputStream.CopyTo(copy)
                body = copy.ToArray()
            End Using
            If context.Request.HttpMethod <> "POST" Then
                context.Response.StatusCode = 405
            Else
                Try
                    Dim json As New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}
                    json.DeserializeObject(Encoding.UTF8.GetString(body))
                    Dim file = Path.Combine(folder, (Directory.GetFiles(folder, "*.json").Length + 1).ToString() & ".json")
                    IO.File.WriteAllBytes(file, body)
                    Console.WriteLine("{0} stored {1} bytes from {2} in {3}", context.Request.Url.AbsolutePath, body.Length, context.Request.UserAgent, file)
                Catch ex As ArgumentException
                    context.Response.StatusCode = 400
                    Console.WriteLine("{0} refused {1} bytes that are not JSON: {2}", context.Request.Url.AbsolutePath, body.Length, ex.Message)
                End Try
            End If
            context.Response.Close()
        Loop
    End Sub
End Module
