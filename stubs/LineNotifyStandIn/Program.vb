' STAND-IN for the LINE Notify service, for running and testing GALROVIK's notifications where the
' service cannot be reached. It takes POST /api/notify on the loopback address with
' "Authorization: Bearer <token>" and the form field message, answers as the service does, and
' appends each message it takes, with its token, to a text file that a person can read.
Imports System.Net

Module Program
    ''' <summary>
    ''' Arguments: port, file that the messages are appended to.
    ''' </summary>
    Sub Main(ByVal args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: LineNotifyStandIn.exe PORT MESSAGES_FILE")
            Environment.Exit(2)
        End If
        Dim Listener As New HttpListener
        Listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        Listener.Start()
        Console.WriteLine("LINE Notify stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim Context As HttpListenerContext = Listener.GetContext()
            Dim Status As Integer = 200
            Dim Message As String = "ok"
            Try
                Dim Token As String = ""
                Dim Auth As String = Context.Request.Headers("Authorization") & ""
                If Auth.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then Token = Auth.Substring(7).Trim()
                Dim Body As String
                Using Reader As New StreamReader(Context.Request.InputStream, Encoding.UTF8)
                    Body = Reader.ReadToEnd()
                End Using
                Dim Text As String = Web.HttpUtility.ParseQueryString(Body, Encoding.UTF8)("message")
                If Context.Request.HttpMethod <> "POST" OrElse Context.Request.Url.AbsolutePath <> "/api/notify" Then
                    Status = 404 : Message = "Not Found"
                ElseIf Token = "" Then
                    Status = 401 : Message = "Invalid access token"
                ElseIf String.IsNullOrEmpty(Text) Then
                    Status = 400 : Message = "message: must not be empty"
                Else
                    File.AppendAllText(args(1), Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & Token & vbTab & Text.Replace(vbCrLf, " / ").Replace(vbLf, " / ") & vbLf, New UTF8Encoding(False))
                    Console.WriteLine("message for " & Token & ": " & Text)
                End If
            Catch ex As Exception
                Status = 500 : Message = ex.Message
            End Try
            Dim Answer() As Byte = Encoding.UTF8.GetBytes("{""status"":" & Status & ",""message"":""" & Message & """}")
            Context.Response.StatusCode = Status
            Context.Response.ContentType = "application/json;charset=UTF-8"
            Context.Response.OutputStream.Write(Answer, 0, Answer.Length)
            Context.Response.Close()
        Loop
    End Sub
End Module
