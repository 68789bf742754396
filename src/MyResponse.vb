Imports System.IO
Imports System.Net.Sockets
Imports System.Web

''' <summary>
''' Each instance serves one accepted TCP client: doChat reads one HTTP request, chooses a page from
''' its "action" parameter, sends a response whose Content-Length is counted in UTF-8 bytes, and
''' then closes the socket.
''' </summary>
Class MyResponse
    ''' <summary>
    ''' htmlHeader and htmlFooter wrap only the page for a failed log write; the other pages carry
    ''' their full markup inline.
    ''' </summary>
    Private Const htmlHeader As String = "<html><head><title>Scale WWW DEMO</title><meta http-equiv='content-type' content='text/html; charset=utf-8'></head><body>"
    Private Const htmlFooter As String = "</body></html>"
    ''' <summary>
    ''' Served when the action contains neither novypoz nor savepoz, including a first request with
    ''' no parameters; its button posts action=novypoz.
    ''' </summary>
    Private Const firstForm As String = "<html><head><title>Scale WWW DEMO</title><meta http-equiv='content-type' content='text/html; charset=utf-8'></head><body><h1>Nový požadavek</h1><form enctype='application/x-www-form-urlencoded' method='post'><input type='hidden' name='action' value='novypoz'><input type='submit' value='Nový požadavek'></form></body></html>"

    ''' <summary>
    ''' Shared by all instances, so client threads running doChat at the same time append to the log
    ''' file one after another.
    ''' </summary>
    Private Shared ReadOnly logZamek As New Object

    Friend t As System.Threading.Thread
    ''' <summary>
    ''' Ends the doChat loop; it is set True once a page has been sent, a 501 has been sent, or an
    ''' exception has been caught.
    ''' </summary>
    Friend RetVal As Boolean
    ''' <summary>
    ''' clientSocket must be set before doChat runs; clientNo appears only in console messages.
    ''' </summary>
    Friend clientSocket As System.Net.Sockets.TcpClient
    Friend clientNo As String

    Public Sub doChat()
        ' The upper bound 10024 gives 10025 bytes; each read takes at most that many or
        ' ReceiveBufferSize, whichever is smaller.
        Dim bytesFrom(10024) As Byte
        Dim dataFromClient As String
        Dim sendBytes() As Byte
        Dim ind As Integer = 0

        RetVal = False

        ' The body normally runs once, because every branch either sets RetVal or ends in the
        ' Catch that sets it.
        Do Until RetVal = True
            Try
                ind += 1
                Dim networkStream As NetworkStream = clientSocket.GetStream()
                ' If the peer has closed, 0 bytes come back and the request line is empty, so
                ' hdr(1) throws and the outer Catch closes the socket.
                Dim bytesRead As Integer = networkStream.Read(bytesFrom, 0, Math.Min(bytesFrom.Length, clientSocket.ReceiveBufferSize))

                ' ASCII decoding keeps a character count equal to the byte count, which the
                ' Content-Length check below relies on.
                dataFromClient = System.Text.Encoding.ASCII.GetString(bytesFrom, 0, bytesRead)
                ' A body that comes after the headers, in a later segment, is read on up to its Content-Length.
                Dim delka As Match = Regex.Match(dataFromClient, "Content-Length: *(\d+)", RegexOptions.IgnoreCase)
                ' For example, with CRLFCRLF at index 100 and Content-Length 20, reading goes on
                ' until 124 characters have arrived or a read returns 0.
                Do While delka.Success AndAlso bytesRead > 0 AndAlso dataFromClient.Length < dataFromClient.IndexOf(vbCrLf & vbCrLf) + 4 + CInt(delka.Groups(1).Value)
                    bytesRead = networkStream.Read(bytesFrom, 0, Math.Min(bytesFrom.Length, clientSocket.ReceiveBufferSize))
                    dataFromClient &= System.Text.Encoding.ASCII.GetString(bytesFrom, 0, bytesRead)
                Loop
                ' Splitting on CR alone leaves an LF at the start of every later line; the
                ' blank-line test and the action-name comparison trim it away.
                Dim radky() As String = dataFromClient.Split(Chr(13))
                ' A request line with fewer than three space-separated parts throws here, and the
                ' outer Catch handles it.
                Dim hdr() As String = radky(0).Split(" "c)

                Dim metoda As String
                Dim req As String
                Dim proto As String
                metoda = hdr(0)
                req = hdr(1)
                proto = hdr(2)

                If metoda = "GET" Or metoda = "POST" Then
                    Dim data As String
                    data = ""
                    Dim bOdecti As Boolean = False
                    ' bOdecti turns True at the first blank line, where the headers end. Each
                    ' non-blank line after it is appended to data with no separator.
                    For Each radek As String In radky
                        If bOdecti Then
                            If radek.Trim <> "" Then data += radek
                        End If
                        If radek.Trim.Length = 0 Then bOdecti = True
                    Next

                    ' For "/?action=novypoz", the only part is "?action=novypoz", which becomes
                    ' "action=novypoz" once every "?" is removed.
                    req = req.Substring(1)
                    Dim parts() As String = req.Split("/")
                    Dim action As String = ""
                    Dim dataString As String = "-1"
                    Dim params As New ArrayList
                    For j As Integer = 0 To parts.Count - 1
                        If parts(j).IndexOf("?") >= 0 Then
                            Dim dotaz As String = parts(j).Replace("?", "")
                            Dim polozky() As String = dotaz.Split("&")
                            For Each polozka As String In polozky
                                polozka = HttpUtility.UrlDecode(polozka)
                                ' A field without "=" gets an empty value, and an "=" in a value stays in it.
                                Dim nazevHodnota() As String = If(polozka.Contains("="), polozka, polozka & "=").Split({"="c}, 2)
                                params.Add(nazevHodnota)
                                ' A query action keeps its case and spaces. Because the body is
                                ' parsed afterwards, a body action overrides it.
                                If nazevHodnota(0).ToLower.Trim = "action" Then action = nazevHodnota(1)
                            Next
                        End If
                    Next

                    ' Count here is the number of characters in the body string.
                    If data.Count > 0 Then
                        Dim polozky() As String = data.Split("&")
                        For Each polozka As String In polozky
                            polozka = HttpUtility.UrlDecode(polozka)
                            Dim nazevHodnota() As String = If(polozka.Contains("="), polozka, polozka & "=").Split({"="c}, 2)
                            params.Add(nazevHodnota)
                            If nazevHodnota(0).ToLower.Trim = "action" Then action = nazevHodnota(1).Trim.ToLower
                        Next
                    End If

                    Dim serverResponse As String
                    ' The status stays 200 unless the page selection below throws.
                    Dim retString As String = "HTTP/1.1 200 OK"
                    Dim contentType As String = "text/html"

                    Try
                        ' IndexOf is a substring test that is case-sensitive. novypoz is checked
                        ' first, so a value containing both names gets the weight page.
                        If action.IndexOf("novypoz") >= 0 Then
                            Dim oVaha As New ComVaha(Form1.ComPort, Form1.ComProto)
                            ' The sign of the reading chooses the page: a negative value gives the
                            ' read-error page, zero gives the zero-weight page, and a positive
                            ' value gives the entry form.
                            Dim vaha As Double = oVaha.CtiVahuZeSerialu
                            If vaha < 0 Then
                                serverResponse = "<html><head><title>Scale WWW DEMO</title><meta http-equiv='content-type' content='text/html; charset=utf-8'></head><body><h1>Chyba, nelze přečíst váhu</h1><form enctype='application/x-www-form-urlencoded' method='post'><input type='submit' value='Zpět'></form></body></html>"
                            Else
                                If vaha = 0 Then
                                    serverResponse = "<html><head><title>Scale WWW DEMO</title><meta http-equiv='content-type' content='text/html; charset=utf-8'></head><body><h1>Chyba, váha je 0</h1><form enctype='application/x-www-form-urlencoded' method='post'><input type='submit' value='Zpět'></form></body></html>"
                                Else
                                    ' The hidden fields action=savepoz and vaha send the weight
                                    ' back, so the next POST reaches the savepoz branch with vaha
                                    ' among its params.
                                    serverResponse = "<html><head><title>Scale WWW DEMO</title><meta http-equiv='content-type' content='text/html; charset=utf-8'></head><body><h1>Požadavek</h1><form enctype='application/x-www-form-urlencoded' method='post'><input type='hidden' name='action' value='savepoz'><input type='hidden' name='vaha' value='" & CStr(vaha) & "'><h2>Váha: " & CStr(vaha) & "</h2><br>Řádek 1: <input type='text' name='radek1' value=''><br>Řádek 2: <input type='text' name='radek2' value=''><br>Řádek 3: <input type='text' name='radek3' value=''><br><input type='submit' value='Uložit požadavek'></form></body></html>"
                                End If
                            End If
                        ElseIf action.IndexOf("savepoz") >= 0 Then
                            Dim logStr As String = ""
                            serverResponse = "<html><head><title>Scale WWW DEMO</title><meta http-equiv='content-type' content='text/html; charset=utf-8'></head><body><h1>Požadavek byl uložen</h1><form enctype='application/x-www-form-urlencoded' method='post'><input type='submit' value='Pokračovat'></form></body></html>"
                            ' The entry is a line with the long date, then one "name : value" line
                            ' per parameter in parse order, action and vaha included. Index 1
                            ' always exists because a field without "=" had "=" appended.
                            logStr &= "Požadavek " & Now.ToLongDateString & vbCrLf
                            For i As Integer = 0 To params.Count - 1
                                Dim nazevHodnota() As String = params.Item(i)
                                logStr = logStr & nazevHodnota(0) & " : " & nazevHodnota(1) & vbCrLf
                            Next

                            ' If the log file cannot be opened or written, the success page is
                            ' replaced by an error page, but the status stays 200.
                            Try
                                ' Each client has its own thread, so one at a time appends to log.txt.
                                SyncLock logZamek
                                    ' The True argument opens the file in append mode. The
                                    ' relative name is resolved against the process's current
                                    ' directory.
                                    Dim oWr As New StreamWriter("log.txt", True)
                                    oWr.Write(logStr)
                                    oWr.Close()
                                    oWr.Dispose()
                                End SyncLock
                            Catch ex As Exception
                                serverResponse = htmlHeader & "<h1>Nepodařilo se uložit data</h1><form enctype='application/x-www-form-urlencoded' method='post'><input type='submit' value='Zpět'></form>" & htmlFooter
                            End Try
                        Else
                            serverResponse = firstForm
                        End If
                    Catch ex As Exception
                        retString = "HTTP/1.1 500 Internal Server Error"
                        contentType = "text/html"
                        serverResponse = "500 Error <br><pre>" & ex.Message & "</pre>"
                    End Try

                    Dim serverHeader As String
                    serverHeader = retString & vbCrLf
                    serverHeader &= "Server: ScaleWebServer" & vbCrLf
                    serverHeader &= "Content-Type: " & contentType & vbCrLf
                    serverHeader &= "Accept-Ranges: bytes" & vbCrLf
                    ' The length is counted in bytes because the pages contain Czech letters. For
                    ' example, "á" is one character but two UTF-8 bytes.
                    serverHeader &= "Content-Length: " & CStr(System.Text.Encoding.UTF8.GetBytes(serverResponse).Length) & vbCrLf & vbCrLf
                    sendBytes = System.Text.Encoding.UTF8.GetBytes(serverHeader)
                    ' The header and the body are written and flushed separately, over the same
                    ' stream.
                    networkStream.Write(sendBytes, 0, sendBytes.Length)
                    networkStream.Flush()

                    If serverResponse <> "" Then
                        sendBytes = System.Text.Encoding.UTF8.GetBytes(serverResponse)
                        networkStream.Write(sendBytes, 0, sendBytes.Length)
                        networkStream.Flush()
                        Console.WriteLine("Client " & clientNo & " data send")
                        RetVal = True
                    End If

                    ' The connection is always closed after one response, whatever the request's
                    ' headers say.
                    networkStream.Close()
                    clientSocket.Close()
                Else
                    ' Other methods, such as HEAD, are answered without a page, and the connection ends.
                    sendBytes = System.Text.Encoding.UTF8.GetBytes("HTTP/1.1 501 Not Implemented" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf)
                    networkStream.Write(sendBytes, 0, sendBytes.Length)
                    clientSocket.Close()
                    RetVal = True
                End If
            Catch ex As Exception
                ' No HTTP response is sent on this path. The error goes to the console, and the
                ' socket is closed.
                Console.WriteLine("Client " & clientNo & vbCr & ex.ToString)
                clientSocket.Close()
                RetVal = True
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Converts "+" to a space and "%XX" to the character whose code is the hex value XX, so
    ''' "a%20b+c" becomes "a b c". Each escape becomes one Char, so a multi-byte UTF-8 sequence
    ''' becomes several characters.
    ''' </summary>
    Public Function myURLDecode(ByVal StringToDecode As String) As String
        Dim i As Integer
        Dim result As String = ""

        i = 1
        Do Until i > Len(StringToDecode)
            Select Case Mid(StringToDecode, i, 1)
                Case "+" : result = result & " "
                Case "%"
                    ' Together with the step at the end of the loop, this skips both hex digits,
                    ' for a total advance of 3.
                    result = result & Chr(Val("&h" & Mid(StringToDecode, i + 1, 2)))
                    i = i + 2
                Case Else : result = result & Mid(StringToDecode, i, 1)
            End Select
            i = i + 1
        Loop

        Return result
    End Function
End Class
