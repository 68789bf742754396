Imports System.Net.Sockets

''' <summary>
''' Every test drives a real Form1 through SeFormularem, and Spust selects server port index 1,
''' which these tests reach as 8080.
''' </summary>
Public Class ServerTests
    Inherits SeFormularem

    <Fact>
    Sub StartShowsDefaults()
        ' These values are read before any Spust call, so they are what the form shows on its own,
        ' with server port "80" rather than the 8080 Spust picks.
        Assert.Equal("CAS", Ovladac("Proto").Text)
        Assert.Equal("1", Ovladac("PortCom").Text)
        Assert.Equal("80", Ovladac("PortSrv").Text)
        Assert.Equal("Server: Neběží", Ovladac("stat").Text)
    End Sub

    <Fact>
    Sub ServeAnswersTheNewRequestForm()
        Spust()
        ' While serving, the button reads "Zastavit" and all three choosers are disabled, so the
        ' settings cannot change under a running server.
        Assert.Equal("Server: Beží", Ovladac("stat").Text)
        Assert.Equal("Zastavit", Ovladac("Button1").Text)
        Assert.False(Ovladac("Proto").Enabled Or Ovladac("PortCom").Enabled Or Ovladac("PortSrv").Enabled)
        Dim odpoved As String = Ziskej("/")
        Assert.StartsWith("HTTP/1.1 200 OK", odpoved)
        Assert.Contains("<h1>Nový požadavek</h1>", odpoved)
        Assert.Contains("name='action' value='novypoz'", odpoved)
    End Sub

    <Fact>
    Sub SaveAppendsDecodedFieldsToLog()
        Spust()
        ' The log may already hold entries from earlier runs, so only the text after its old
        ' length is checked.
        Dim pred As String = If(IO.File.Exists("log.txt"), IO.File.ReadAllText("log.txt"), "")
        ' The body comes in its own segment, after the headers; an "=" in a value and a field without one are kept.
        Assert.Contains("Požadavek byl uložen", Posli("action=savepoz&vaha=12.5&radek1=Nov%C3%A1k&radek2=x%3Dy&radek3", True))
        Dim pridano As String = IO.File.ReadAllText("log.txt").Substring(pred.Length)
        Assert.StartsWith("Požadavek " & Now.ToLongDateString & vbCrLf, pridano)
        Assert.Contains("vaha : 12.5" & vbCrLf & "radek1 : Novák" & vbCrLf & "radek2 : x=y" & vbCrLf & "radek3 : " & vbCrLf, pridano)
        ' A log that another writer holds is not written, and the answer says so.
        Using New IO.FileStream("log.txt", IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.None)
            Dim odpoved As String = Posli("action=savepoz&vaha=12.5&radek1=a&radek2=b&radek3=c")
            Assert.Contains("<h1>Nepodařilo se uložit data</h1>", odpoved)
            Assert.DoesNotContain("uložen", odpoved)
        End Using
    End Sub

    <Fact>
    Sub StopFreesThePortAndStartServesAgain()
        ' A port that is taken is reported in a box, and the window stays.
        Dim jiny As New TcpListener(Net.IPAddress.Any, 8080)
        ' Holding 8080 here makes the start in Spust fail to bind.
        jiny.Start()
        Spust()
        Dim konec As Date = Now.AddSeconds(10)
        ' The error box opens as a second form and is polled for up to 10 seconds.
        Do Until Application.OpenForms.Count > 1 OrElse Now > konec
            Threading.Thread.Sleep(50)
        Loop
        Dim hlaseni As Form = Application.OpenForms(1)
        ' Invoke runs Close on the thread that owns the box.
        hlaseni.Invoke(New MethodInvoker(AddressOf hlaseni.Close))
        jiny.Stop()
        ' This click and the one inside Spust come before a request that must be answered, so the
        ' failed start leaves the button in its stop state.
        Ovladac("Button1").PerformClick()
        Spust()
        Assert.Contains("Nový požadavek", Ziskej("/"))
        Ovladac("Button1").PerformClick()
        Assert.Equal("Server: Neběží", Ovladac("stat").Text)
        Assert.Equal("Spustit server", Ovladac("Button1").Text)
        Assert.True(Ovladac("Proto").Enabled And Ovladac("PortCom").Enabled And Ovladac("PortSrv").Enabled)
        ' Once stopped, nothing listens on 8080, so connecting throws.
        Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", 8080))
        Ovladac("Button1").PerformClick()
        Assert.Contains("Nový požadavek", Ziskej("/"))
    End Sub

    <Fact>
    Sub FallbackListenerServesWelcomeThenHttpListener()
        ' The listener methods are called directly on port 8081, without the button, and answer
        ' with the welcome text.
        f.ServerHttp(8081)
        f.MojeAsynchronousListener()
        Assert.Contains("Welcome to the Visual Basic .net WebServer", Ziskej("/", 8081))

        Dim g As New Form1
        g.ServerHttp(8082)
        g.MojeAsynchronousListener()
        ' An empty connection, opened and closed at once, reaches the first listener on 8082
        ' before the HttpListener answer is expected.
        Using c As New TcpClient("127.0.0.1", 8082)
        End Using
        Dim odpoved As String = ""
        Dim konec As Date = Now.AddSeconds(10)
        ' Requests are retried for up to 10 seconds until the HttpListener text appears, and an
        ' IOException counts as a retry.
        Do Until odpoved.Contains("You have contacted an HttpListener web server") OrElse Now > konec
            Try
                odpoved = Ziskej("/", 8082)
            Catch ex As IO.IOException
                ' A request that reached the first listener before it stopped is reset.
            End Try
        Loop
        Assert.Contains("You have contacted an HttpListener web server", odpoved)
    End Sub
End Class
