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
End Class
