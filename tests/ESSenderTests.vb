Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ESSenderTests

    ''' <summary>
    ''' Accepts one connection and copies its stream until the sender closes it, so each SendData
    ''' call must open and close its own connection for this to return.
    ''' </summary>
    Private Shared Function Recebe(ByVal servidor As TcpListener) As Byte()
        Using cliente = servidor.AcceptTcpClient(), dados As New MemoryStream
            cliente.GetStream().CopyTo(dados)
            Return dados.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub SendData_EntregaTextoEBytes()
        ' Fixed port; the assembly attribute turns off parallel tests, so fixed ports and the
        ' shared Log-Erro.txt are not used by two tests at once.
        Dim servidor As New TcpListener(IPAddress.Loopback, 17001)
        servidor.Start()
        Dim envio As New ESSender With {.RemoteIP = "127.0.0.1", .RemotePort = 17001}
        Assert.True(envio.SendData("FENRANIA1234$"))
        Assert.Equal("FENRANIA1234$", Text.Encoding.ASCII.GetString(Recebe(servidor)))
        ' A second send arrives on a fresh accepted connection, and byte 200, outside ASCII, must
        ' come through unchanged.
        Assert.True(envio.SendData(New Byte() {1, 2, 200}))
        Assert.Equal(New Byte() {1, 2, 200}, Recebe(servidor))
        servidor.Stop()
    End Sub

    <Fact>
    Public Sub SendData_SemServidor_RetornaFalseEGravaLogErro()
        Dim log = Path.Combine(System.Windows.Forms.Application.StartupPath, "Log-Erro.txt")
        Dim antes = If(File.Exists(log), File.ReadAllLines(log).Length, 0)
        ' Nothing listens on 17002, and a ConnectionTimeout of 1 keeps the failed attempt short.
        Dim envio As New ESSender With {.RemoteIP = "127.0.0.1", .RemotePort = 17002, .ConnectionTimeout = 1}
        Assert.False(envio.SendData("1234$"))
        ' The failure is reported as False and adds exactly one line to the log, counted against
        ' the lines present before.
        Assert.Equal(antes + 1, File.ReadAllLines(log).Length)
    End Sub

End Class
