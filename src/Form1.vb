' Runs a small web server from a form. Button1 toggles it: on start it stores the port, the COM
' port and the protocol index, then runs Start on a background thread. Start accepts TCP clients
' in a loop and hands each one to handleClinet. Pressing the button again stops tListener, which
' ends that loop. A second path, begun by MojeAsynchronousListener, serves one connection through
' callbacks with a fixed page and falls back to an HttpListener server when it fails.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.IO
Public Class Form1
    Delegate Sub InvokeControl(ByVal text As String)
    ''' <summary>
    ''' AsynchronousListener keeps taking requests only while this stays True.
    ''' </summary>
    Public Shared runServer As Boolean = True
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Connection threads are background threads, so ending the message loop here lets the
        ' process exit without waiting for them.
        Me.Dispose()
        Application.ExitThread()
        Application.Exit()
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Proto.SelectedIndex = 1
        PortCom.SelectedIndex = 0
        PortSrv.SelectedIndex = 0
    End Sub

    Private sproto As Integer = 1

    Private isRunning As Boolean = False
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Stopping tListener makes the blocked AcceptTcpClient in Start throw a SocketException,
        ' which ends that thread.
        If isRunning Then
            tListener.Stop()
            stat.BackColor = System.Drawing.Color.IndianRed
            stat.Text = "Server: Neběží"
            Button1.Text = "Spustit server"
            ' enable settings
            PortSrv.Enabled = True
            PortCom.Enabled = True
            Proto.Enabled = True
            isRunning = False
        Else
            ' disable settings
            PortSrv.Enabled = False
            PortCom.Enabled = False
            Proto.Enabled = False
            stat.BackColor = System.Drawing.Color.PaleGreen
            stat.Text = "Server: Beží"
            Button1.Text = "Zastavit"
            ' With Option Strict Off, the text is converted to Integer here, so non-numeric text
            ' throws InvalidCastException.
            ComPort = PortCom.Text
            ComProto = Proto.SelectedIndex

            ' The port must be stored before StartServer, because Start reads myPort on the new
            ' thread.
            ServerHttp(PortSrv.Text)
            StartServer()
            isRunning = True
        End If

    End Sub
    Private Listers As ArrayList
    Dim t As Thread
    Dim myPort As Integer

    Public Sub ServerHttp(Port As Integer)
        myPort = Port
    End Sub

    Public Sub StartServer()
        ' Start blocks on AcceptTcpClient until "Zastavit" stops the listener, so it runs off the UI thread.
        t = New Thread(New ThreadStart(AddressOf Start))
        t.IsBackground = True
        t.Start()


    End Sub
    Private Shared listener As HttpListener
    Public Shared ComPort As Integer
    Public Shared ComProto As Integer
    Dim Pokracuj As Boolean
    Dim Motcp As System.Net.Sockets.TcpClient
    Dim tListener As TcpListener
    Dim MonetworkStream As NetworkStream
    Const MoBUFFER_SIZE As Integer = 2048
    Dim MoBuffer(MoBUFFER_SIZE) As Byte
    ''' <summary>
    ''' CtiData appends each read to this buffer and parses the request line from its start.
    ''' </summary>
    Dim Motext_buffer As String



    ''' <summary>
    ''' The counter starts at 1 for the first accepted client and is passed to handleClinet as a
    ''' string.
    ''' </summary>
    Private Sub Start()
        Dim i As Integer = 0
        tListener = New TcpListener(Net.IPAddress.Any, myPort)
        Try
            tListener.Start()
        Catch ex As SocketException
            ' The port is taken or not allowed; "Zastavit" then lets another port be chosen.
            MsgBox("Nelze poslouchat na portu " & myPort & "!", MsgBoxStyle.Information)
            Exit Sub
        End Try
        ' There is no loop condition, so the loop is left only through Exit Sub in the Catch
        ' below.
        Do

            i += 1
            Try
                Motcp = tListener.AcceptTcpClient()
            Catch ex As SocketException
                ' The listener was stopped by "Zastavit".
                Exit Sub
            End Try
            ' startClient starts its own thread, so the loop goes straight back to accepting.
            Dim client As New handleClinet
            client.startClient(Motcp, Convert.ToString(i))
        Loop

        Motcp.Close()

        tListener.Stop()
    End Sub


    Public Sub MojeAsynchronousListener()


        tListener = New TcpListener(Net.IPAddress.Any, myPort)

        Try


            tListener.Start()

        Catch
            MsgBox("Nelze poslouchat na portu " & myPort & "!", MsgBoxStyle.Information)
            Exit Sub
        End Try


        ' Only one accept is begun, and KlientSePripojuje runs on a thread-pool thread when a
        ' client arrives.
        tListener.BeginAcceptTcpClient(New AsyncCallback(AddressOf KlientSePripojuje), Nothing)

    End Sub


    Public Sub KlientSePripojuje(ByVal at As IAsyncResult)

        Try

            Motcp = tListener.EndAcceptTcpClient(at)

            ' The listener is stopped right after the first client, so this path serves one
            ' connection at a time.
            tListener.Stop()

            MonetworkStream = Motcp.GetStream

            ' MoBuffer(MoBUFFER_SIZE) holds MoBUFFER_SIZE + 1 bytes, so reading MoBUFFER_SIZE bytes always fits.
            MonetworkStream.BeginRead(MoBuffer, 0, MoBUFFER_SIZE, New System.AsyncCallback(AddressOf CtiData), Nothing)


        Catch ex As System.ObjectDisposedException

            ' This is raised when the listener was stopped before the callback ran.
            Exit Sub

        Catch ex As System.Exception

            MsgBox("Připojení se nezdařilo!", MsgBoxStyle.Information)

            Exit Sub

        End Try

    End Sub

    Public Sub CtiData(ByVal at As IAsyncResult)
        Try
            Dim prijato = MonetworkStream.EndRead(at)

            ' Zero bytes means the peer closed the connection, and the thrown exception leads to
            ' the fallback in the last Catch.
            If prijato < 1 Then
                Throw New System.Exception
            End If

            Motext_buffer &= System.Text.Encoding.Default.GetString(MoBuffer, 0, prijato)


            ' "GET /a HTTP/1.1" followed by CR LF gives the request line "GET /a HTTP/1.1", which
            ' splits on spaces into "GET", "/a" and "HTTP/1.1". A line with fewer than three parts
            ' throws IndexOutOfRangeException and goes to the last Catch.
            Dim MohlaByObsahovatPozadavek() As String = Motext_buffer.Split(Chr(13))

            Dim PrvniRadek() As String = MohlaByObsahovatPozadavek(0).Split(Chr(32))

            Dim Prikaz As String = PrvniRadek(0)
            Dim ZadanaStranka As String = PrvniRadek(1)
            Dim ZadanaVerzeProtokoluHttp As String = PrvniRadek(2)


            If Prikaz = "GET" Or Prikaz = "POST" Then


                Dim Stranka As String = "<H2>Welcome to the Visual Basic .net WebServer<BR>"

                Stranka &= "<BR>No default page was found."

                Stranka = Stranka & "</H2>"

                ' The status line repeats the client's protocol version.
                Dim hlavicka As String = ZadanaVerzeProtokoluHttp & " 200 OK" & vbCrLf

                hlavicka &= "Server: SCALE WWW SERVER" & vbCrLf

                hlavicka &= "Content-Type: text/html" & vbCrLf

                hlavicka &= "Accept-Ranges: bytes" & vbCrLf

                ' The length is counted in ASCII bytes, while PosliPrikaz encodes with
                ' Encoding.Default. The page is plain ASCII, so both give the same count.
                hlavicka &= "Content-Length: " & System.Text.Encoding.ASCII.GetBytes(Stranka).Length & vbCrLf & vbCrLf

                ' The header ends with an empty line, so it must be sent before the body.
                PosliPrikaz(hlavicka)

                PosliPrikaz(Stranka)


                Dim je_spojeni_otevrene As Boolean = False


                If Motcp IsNot Nothing Then

                    If Motcp.Client IsNot Nothing Then

                        je_spojeni_otevrene = Motcp.Connected

                    End If


                End If


                If je_spojeni_otevrene = False Then

                    tListener.Stop()

                Else

                    Motcp.Close()


                End If

            End If

            ' When no GET or POST line was recognized, this waits for more data and appends it to
            ' Motext_buffer.
            Motcp.GetStream.BeginRead(MoBuffer, 0, MoBUFFER_SIZE, New System.AsyncCallback(AddressOf CtiData), Nothing)


        Catch ex As System.ObjectDisposedException


            Exit Sub

        Catch ex As System.Exception

            ' The HttpListener server then runs on this callback thread, which stays in its loop.
            AsynchronousListener()

            Exit Sub

        End Try

    End Sub


    ''' <summary>
    ''' Text is encoded with the system's default code page. A write failure other than disposal
    ''' closes the client.
    ''' </summary>
    Public Sub PosliPrikaz(ByVal prikaz As String)


        Try


            Dim Data() As Byte = System.Text.Encoding.Default.GetBytes(prikaz)


            MonetworkStream.Write(Data, 0, Data.Length)

            MonetworkStream.Flush()


        Catch ex As System.ObjectDisposedException


        Catch ex As System.Exception

            Motcp.Close()


        End Try


    End Sub


    Public Sub AsynchronousListener()


        listener = New HttpListener

        ' The "+" host matches every host name on the port.
        listener.Prefixes.Add("http://+:" & myPort & "/")


        listener.Start()


        While Form1.runServer

            ' WaitOne blocks until this request has been received, so only one BeginGetContext is
            ' pending at a time.
            Dim result As IAsyncResult = listener.BeginGetContext(AddressOf AsynchronousListenerCallback, listener)

            result.AsyncWaitHandle.WaitOne()


        End While


        listener.Close()


    End Sub


    Public Sub AsynchronousListenerCallback(ByVal result As IAsyncResult)


        Try


            ' The listener comes back as the state object passed to BeginGetContext.
            Dim listener As HttpListener = CType(result.AsyncState, HttpListener)

            Dim context As HttpListenerContext = listener.EndGetContext(result)

            Dim request As HttpListenerRequest = context.Request

            Dim response As HttpListenerResponse = context.Response

            Dim responseString As String = "<HTML><BODY><H1>You have contacted an HttpListener web server</H1></BODY></HTML>"

            Dim buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(responseString)


            ' The length is set before anything is written to the output stream. Closing the
            ' stream then completes the response.
            response.ContentLength64 = buffer.Length

            response.ContentType = "text/html"

            Dim output As System.IO.Stream = response.OutputStream

            output.Write(buffer, 0, buffer.Length)

            output.Flush()

            output.Close()


        Catch ex As Exception


            ' A failure while answering, such as a client that went away, ends only this answer.
            Exit Sub

        End Try


    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

    End Sub
End Class
