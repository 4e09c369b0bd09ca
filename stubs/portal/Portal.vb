' Stand-in for the cloud portal, on 127.0.0.1:  portal.exe PORT DATAFOLDER
' It answers app-check.htm; for every other page (login.php, start.php, check_card.php ...) a plain
' page with the mycontainer mark that shows the page's name and the parameters it got; webservice.php
' with the update statements held in DATAFOLDER\<code>.txt for the code it is posted (none when there
' is no such file); images/LogoOXO.png with a blank image. check.php?action=checkaccesscard, the
' licence check, always refuses. Each request is logged on standard output.
Public Class Portal

    ' A blank 1x1 PNG.
    Private Const BlankPng As String = "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mP8/5+hHgAHggJ/PchI7wAAAABJRU5ErkJggg=="

    Public Shared Sub Main(args As String())
        Dim port As String = If(args.Length > 0, args(0), "8642")
        Dim data As String = If(args.Length > 1, args(1), "data")
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" + port + "/")
        listener.Start()
        Console.WriteLine("portal: listening on http://127.0.0.1:" + port + "/")
        While True
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                Answer(context, data)
            Catch ex As Exception
                Console.WriteLine("portal: " + ex.Message)
            End Try
            context.Response.Close()
        End While
    End Sub

    Private Shared Sub Answer(context As HttpListenerContext, data As String)
        Dim request As HttpListenerRequest = context.Request
        Dim page As String = request.Url.AbsolutePath.TrimStart("/"c)
        Dim parameters As Specialized.NameValueCollection = request.QueryString
        If request.HasEntityBody Then
            Using reader As New IO.StreamReader(request.InputStream)
                parameters = New Specialized.NameValueCollection(parameters)
                parameters.Add(Web.HttpUtility.ParseQueryString(reader.ReadToEnd()))
            End Using
        End If
        Console.WriteLine("portal: " + request.HttpMethod + " " + request.Url.PathAndQuery)
        Console.Out.Flush()

        Dim body As Byte()
        Select Case page
            Case "app-check.htm"
                body = Text.Encoding.UTF8.GetBytes("OK")
            Case "images/LogoOXO.png"
                context.Response.ContentType = "image/png"
                body = Convert.FromBase64String(BlankPng)
            Case "webservice.php"
                Dim file As String = IO.Path.Combine(data, IO.Path.GetFileName(parameters("code") & "") + ".txt")
                body = Text.Encoding.UTF8.GetBytes(If(IO.File.Exists(file), IO.File.ReadAllText(file).Trim(), ""))
            Case Else
                Dim html As New Text.StringBuilder("<html><body><div class=""mycontainer""><h1>" + WebUtility.HtmlEncode(page) + "</h1>")
                If page = "check.php" AndAlso parameters("action") = "checkaccesscard" Then
                    html.Append("<p class=""refused"">Licenza non valida: accesso negato.</p>")
                End If
                html.Append("<ul>")
                For Each key As String In parameters.AllKeys
                    html.Append("<li>" + WebUtility.HtmlEncode(key) + " = " + WebUtility.HtmlEncode(parameters(key)) + "</li>")
                Next
                html.Append("</ul></div></body></html>")
                context.Response.ContentType = "text/html; charset=utf-8"
                body = Text.Encoding.UTF8.GetBytes(html.ToString())
        End Select
        context.Response.OutputStream.Write(body, 0, body.Length)
    End Sub

End Class
