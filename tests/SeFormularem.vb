Imports System.Net.Sockets

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shows a real Form1 for each test and stops its server and stand-in scale afterwards.
''' </summary>
Public MustInherit Class SeFormularem
    Implements IDisposable

    Protected ReadOnly f As New Form1
    Private stojan As Process

    Sub New()
        f.Show()
    End Sub

    Protected Function Ovladac(jmeno As String) As Object
        Return f.Controls(jmeno)
    End Function

    ' Chooses the protocol, the COM port and server port 8080, then clicks "Spustit server".
    Protected Sub Spust(Optional proto As Integer = 1, Optional com As Integer = 0)
        Ovladac("Proto").SelectedIndex = proto
        Ovladac("PortCom").SelectedIndex = com
        Ovladac("PortSrv").SelectedIndex = 1
        Ovladac("Button1").PerformClick()
    End Sub

    ' Starts stubs/scale.py on COM1 in the working directory, where SerialPort opens "COM1".
    Protected Sub Vaha(protokol As String, hodnota As String)
        Dim com As String = IO.Path.Combine(Environment.CurrentDirectory, "COM1")
        IO.File.Delete(com)
        Dim skript As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/scale.py")
        stojan = Process.Start(New ProcessStartInfo("python3", String.Join(" ", skript, com, protokol, hodnota)) With {.UseShellExecute = False})
        Dim konec As Date = Now.AddSeconds(10)
        Do Until IO.File.Exists(com) OrElse Now > konec
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    ' Connects once the server thread listens, sends the request, then any body in a later write, and reads the answer.
    Public Shared Function Http(pozadavek As String, Optional port As Integer = 8080, Optional pozdeji As String = "") As String
        Dim c As TcpClient = Nothing
        Dim konec As Date = Now.AddSeconds(10)
        Do Until c IsNot Nothing
            Try
                c = New TcpClient("127.0.0.1", port)
            Catch ex As SocketException When Now < konec
                Threading.Thread.Sleep(50)
            End Try
        Loop
        Using c
            c.ReceiveTimeout = 10000
            Dim b() As Byte = Text.Encoding.ASCII.GetBytes(pozadavek)
            c.GetStream.Write(b, 0, b.Length)
            If pozdeji <> "" Then
                Threading.Thread.Sleep(200)
                b = Text.Encoding.ASCII.GetBytes(pozdeji)
                c.GetStream.Write(b, 0, b.Length)
            End If
            Return New IO.StreamReader(c.GetStream, Text.Encoding.UTF8).ReadToEnd()
        End Using
    End Function

    Public Shared Function Ziskej(cesta As String, Optional port As Integer = 8080) As String
        Return Http("GET " & cesta & " HTTP/1.1" & vbCrLf & "Host: 127.0.0.1" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf, port)
    End Function

    Public Shared Function Posli(telo As String, Optional zvlast As Boolean = False) As String
        Dim hlavicky As String = "POST / HTTP/1.1" & vbCrLf & "Host: 127.0.0.1" & vbCrLf & "Content-Length: " & telo.Length & vbCrLf & vbCrLf
        Return If(zvlast, Http(hlavicky, 8080, telo), Http(hlavicky & telo))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If stojan IsNot Nothing Then stojan.Kill()
        If Ovladac("Button1").Text = "Zastavit" Then Ovladac("Button1").PerformClick()
        f.Dispose()
    End Sub
End Class
