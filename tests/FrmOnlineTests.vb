Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

''' <summary>
''' Starts Online.exe as the README does, playing the equipment (COM41.in, COM41.out) and the
''' access server (a listener on 17041; replies to 17042).
''' </summary>
Public Class FrmOnlineTests

    <Fact>
    Public Sub Programa_LevaMensagemAoServidorERespostaAoEquipamento()
        ' A fresh temporary folder serves as the program's working folder, where the serial layer
        ' looks for COM41.in and writes COM41.out.
        Dim pasta = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        ' COM41.in must exist before the program opens port 41, and being empty means the program
        ' starts reading from its end with nothing pending.
        File.WriteAllText(Path.Combine(pasta, "COM41.in"), "")
        Dim servidor As New TcpListener(IPAddress.Loopback, 17041)
        servidor.Start()
        ' Arguments follow FrmOnline's order: port number 41, server IP, server port 17041, then
        ' 17042 for replies.
        Dim programa = Process.Start(New ProcessStartInfo("mono", """" & GetType(FrmOnline).Assembly.Location & """ 41 127.0.0.1 17041 17042") With {.WorkingDirectory = pasta, .UseShellExecute = False})
        Try
            Dim resposta = Text.Encoding.ASCII.GetBytes("102LINHA UM        LINHA DOIS      9Z")
            Dim fim = Now.AddSeconds(20)
            ' The program's listener is not up at once, so a refused connection is retried every
            ' 200 ms; once the 20-second deadline passes, the filter lets the exception through
            ' and the test fails.
            Do
                Try
                    Using cliente As New TcpClient("127.0.0.1", 17042)
                        cliente.GetStream().Write(resposta, 0, resposta.Length)
                    End Using
                    Exit Do
                Catch ex As SocketException When Now < fim
                    Thread.Sleep(200)
                End Try
            Loop
            Dim saida = Path.Combine(pasta, "COM41.out")
            ' COM41.out appears only after the program relays the reply, and this wait shares the
            ' same deadline.
            While Not File.Exists(saida) AndAlso Now < fim
                Thread.Sleep(100)
            End While
            Assert.Equal("102LINHA UM        LINHA DOIS      9Z", File.ReadAllText(saida))

            ' Appending to COM41.in plays the equipment sending "1234$", which should reach the
            ' listener on 17041 as "FENRANIA1234$".
            File.AppendAllText(Path.Combine(pasta, "COM41.in"), "1234$")
            Dim aceito = servidor.AcceptTcpClientAsync()
            Assert.True(aceito.Wait(10000))
            Using leitor As New StreamReader(aceito.Result.GetStream())
                Assert.Equal("FENRANIA1234$", leitor.ReadToEnd())
            End Using
        Finally
            ' Killing the program first releases its ports and files before the folder is deleted.
            programa.Kill()
            servidor.Stop()
            Directory.Delete(pasta, True)
        End Try
    End Sub

End Class
