Imports System.IO.Ports

''' <summary>
''' Reads one weight from the scale on the serial port "COM" &amp; port; proto 0 is Continous, 1 is CAS.
''' </summary>
Public Class ComVaha
    Private port As Integer
    Private proto As Integer

    Public Sub New(ByVal port As Integer, ByVal proto As Integer)
        Me.port = port
        Me.proto = proto
    End Sub

    ' Returns the weight, or -1 when the scale cannot be read.
    Public Function CtiVahuZeSerialu() As Double
        Try
            Using com As New SerialPort("COM" & port)
                com.ReadTimeout = 2000
                com.Open()
                If proto = 1 Then
                    ' CAS: ENQ, the scale answers ACK; DC1, the scale answers
                    ' SOH STX STA SIGN W5..W0 UN1 UN2 BCC ETX EOT.
                    com.Write(New Byte() {&H5}, 0, 1)
                    If com.ReadByte() <> &H6 Then Return -1
                    com.Write(New Byte() {&H11}, 0, 1)
                    Dim ramec(14) As Byte
                    Dim precteno As Integer = 0
                    Do While precteno < ramec.Length
                        precteno += com.Read(ramec, precteno, ramec.Length - precteno)
                    Loop
                    Dim bcc As Byte = 0
                    For i As Integer = 2 To 11
                        bcc = bcc Xor ramec(i)
                    Next
                    If bcc <> ramec(12) Then Return -1
                    Return Val(System.Text.Encoding.ASCII.GetString(ramec, 3, 7))
                Else
                    ' Continous: the first line may be cut, the next one ends in the weight
                    ' after its last comma, such as "ST,GS,+0012.50kg".
                    com.ReadLine()
                    Dim radek As String = com.ReadLine()
                    Return Val(radek.Substring(radek.LastIndexOf(",") + 1))
                End If
            End Using
        Catch ex As Exception
            Return -1
        End Try
    End Function
End Class
