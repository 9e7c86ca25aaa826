Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Joins the equipment to the access server. Command line: COM port number, server IP, server
''' port, and the port on which the server's replies arrive. The title shows the port's opening.
''' </summary>
Public Class FrmOnline
    Inherits Form

    Private WithEvents serial As New OblanixComSerial
    Private envio As New ESSender
    Private servidor As TcpListener
    Private WithEvents relogio As New Timer With {.Interval = 100}

    Private Sub FrmOnline_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim args = My.Application.CommandLineArgs
        serial.Numero_Porta = CByte(args(0))
        envio.RemoteIP = args(1)
        envio.RemotePort = CShort(args(2))
        Text = serial.IniciaComunicacao().ToString()
        servidor = New TcpListener(IPAddress.Any, CInt(args(3)))
        servidor.Start()
        relogio.Start()
    End Sub

    ''' <summary>
    ''' Runs on the serial port's worker thread.
    ''' </summary>
    Private Sub serial_Recebeu(ByVal dados As String) Handles serial.Recebeu, serial.Girou
        envio.SendData(dados)
    End Sub

    Private Sub relogio_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles relogio.Tick
        While servidor.Pending()
            Using cliente = servidor.AcceptTcpClient(), leitor As New IO.StreamReader(cliente.GetStream(), System.Text.Encoding.Default)
                serial.Responde(leitor.ReadToEnd())
            End Using
        End While
    End Sub

    Private Sub FrmOnline_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        serial.FechaPorta()
    End Sub

End Class
