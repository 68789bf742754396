Imports System.Web
Imports System.Net.Sockets

Partial Public Class handleClinet
    ''' <summary>
    ''' Form1.Start passes each accepted TcpClient and its number, "1", "2" and so on.
    ''' </summary>
    Dim clientSocket As TcpClient
    Dim clNo As String
    Dim PortNumber As Integer = 1
    Dim Protocol As Integer = 1

    Public Sub startClient(ByVal inClientSocket As TcpClient, ByVal clineNo As String)
        Me.clientSocket = inClientSocket
        Me.clNo = clineNo
        Dim response As New MyResponse
        response.clientSocket = clientSocket
        response.clientNo = clNo
        ' Each connection is served on its own thread, which does not keep the program alive.
        response.t = New System.Threading.Thread(AddressOf response.doChat)
        response.t.IsBackground = True
        response.t.Start()
    End Sub
End Class
