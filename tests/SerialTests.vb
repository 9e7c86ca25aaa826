Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>
''' The test plays the equipment through the stand-in's files: COMn.in (sent) and COMn.out (written).
''' </summary>
Public Class SerialTests

    ''' <summary>
    ''' Recreates COMn.in empty so the port exists with no old bytes, and deletes COMn.out so later
    ''' asserts see only this test's writes; a failed open stops the test here.
    ''' </summary>
    Private Shared Function Abre(ByVal numero As Byte) As OblanixComSerial
        File.WriteAllText("COM" & numero & ".in", "")
        File.Delete("COM" & numero & ".out")
        Dim serial As New OblanixComSerial With {.Numero_Porta = numero}
        Assert.Equal(OblanixComSerial.RespostaAberturaPorta.Ok, serial.IniciaComunicacao())
        Return serial
    End Function

    ''' <summary>
    ''' Raw bytes appended to COMn.in are picked up by the open port's reader thread as if the
    ''' equipment sent them.
    ''' </summary>
    Private Shared Sub Envia(ByVal numero As Byte, ByVal ParamArray dados As Byte())
        Using arquivo As New FileStream("COM" & numero & ".in", FileMode.Append)
            arquivo.Write(dados, 0, dados.Length)
        End Using
    End Sub

    ''' <summary>
    ''' Polls up to 5 seconds for a handler on the port's thread to set the variable, returns it and
    ''' resets it to Nothing, so the next call waits for a new value; on timeout it returns Nothing
    ''' and the following assert fails.
    ''' </summary>
    Private Shared Function Espera(Of T As Class)(ByRef valor As T) As T
        Dim fim = Now.AddSeconds(5)
        While valor Is Nothing AndAlso Now < fim
            Thread.Sleep(10)
        End While
        Espera = valor
        valor = Nothing
    End Function

    <Fact>
    Public Sub IniciaComunicacao_RespondeOkInexistenteOcupada()
        Dim serial = Abre(31)
        Assert.True(serial.Porta_Aberta)
        ' A second object on the same number while the first still holds it gets PortaOcupada.
        Dim outra As New OblanixComSerial With {.Numero_Porta = 31}
        Assert.Equal(OblanixComSerial.RespostaAberturaPorta.PortaOcupada, outra.IniciaComunicacao())
        ' Deleting COM32.in leaves no port named COM32, giving PortaInexistente.
        File.Delete("COM32.in")
        Dim inexistente As New OblanixComSerial With {.Numero_Porta = 32}
        Assert.Equal(OblanixComSerial.RespostaAberturaPorta.PortaInexistente, inexistente.IniciaComunicacao())
        serial.FechaPorta()
    End Sub

    <Fact>
    Public Sub Mensagens_LevantamRecebeuEGirouComPrefixo()
        Dim serial = Abre(33)
        Dim recebido As String = Nothing, girou As String = Nothing
        AddHandler serial.Recebeu, Sub(dados) recebido = dados
        AddHandler serial.Girou, Sub(dados) girou = dados
        ' A plain message comes back through Recebeu with FENRANIA in front; a GIROU message goes
        ' to Girou with a semicolon after the prefix.
        Envia(33, Text.Encoding.ASCII.GetBytes("1234$"))
        Assert.Equal("FENRANIA1234$", Espera(recebido))
        Envia(33, Text.Encoding.ASCII.GetBytes("GIROU;1;2$"))
        Assert.Equal("FENRANIA;GIROU;1;2$", Espera(girou))
        serial.FechaPorta()
    End Sub

    <Fact>
    Public Sub ListaDeDigitais_LevantaListaDigitaisACadaLista()
        Dim serial = Abre(34)
        Dim lista As Integer() = Nothing
        AddHandler serial.ListaDigitais, Sub(ids) lista = ids
        ' "LSTDIG0003" followed by ids 5, 7, 9 and "$" (36) is expected to yield {5, 7, 9, 0}, one
        ' element more than the count, ending in 0; the second list checks that byte 200 stays
        ' 200.
        Envia(34, Text.Encoding.ASCII.GetBytes("LSTDIG0003").Concat({5, 7, 9, 36}).ToArray())
        Assert.Equal({5, 7, 9, 0}, Espera(lista))
        Envia(34, Text.Encoding.ASCII.GetBytes("LSTDIG0001").Concat({200, 36}).ToArray())
        Assert.Equal({200, 0}, Espera(lista))
        serial.FechaPorta()
    End Sub

    <Fact>
    Public Sub Responde_EscreveTelaOuErroComunicacao()
        Dim serial = Abre(35)
        ' For this 39-character reply, the expected output drops the "xx" between the two
        ' 16-character lines and keeps "102" and "9Z"; "curta" is too short and writes "003ERRO
        ' COMUNICACAO" plus 18 spaces, both appended to COM35.out in order.
        serial.Responde("102" & "LINHA UM        " & "LINHA DOIS      " & "xx" & "9Z")
        serial.Responde("curta")
        Assert.Equal("102LINHA UM        LINHA DOIS      9Z" & "003ERRO COMUNICACAO" & Space(18), File.ReadAllText("COM35.out"))
        serial.FechaPorta()
    End Sub

    <Fact>
    Public Sub FechaEAbrePorta_ReabreEFalhaVaiAoLog()
        Dim serial = Abre(36)
        serial.FechaPorta()
        Assert.False(serial.Porta_Aberta)
        serial.AbrePorta()
        Assert.True(serial.Porta_Aberta)
        Dim log = Path.Combine(System.Windows.Forms.Application.StartupPath, "Log-Erro.txt")
        Dim antes = If(File.Exists(log), File.ReadAllLines(log).Length, 0)
        ' Opening again while already open does not throw; it adds exactly one line to
        ' Log-Erro.txt.
        serial.AbrePorta()
        Assert.Equal(antes + 1, File.ReadAllLines(log).Length)
        serial.FechaPorta()
    End Sub

    <Fact>
    Public Sub ComSerial_LevantaGirouGravaLogERespondeErro()
        File.WriteAllText("COM37.in", "")
        File.Delete("COM37.out")
        ' ComSerial handles Girou and short replies like OblanixComSerial, and also logs each
        ' incoming message to Log-Online.txt, ending in "    IN :" and the raw text.
        Dim serial As New ComSerial With {.Numero_Porta = 37}
        Assert.Equal(ComSerial.RespostaAberturaPorta.Ok, serial.IniciaComunicacao())
        Dim girou As String = Nothing
        AddHandler serial.Girou, Sub(dados) girou = dados
        Envia(37, Text.Encoding.ASCII.GetBytes("GIROU;1;2$"))
        Assert.Equal("FENRANIA;GIROU;1;2$", Espera(girou))
        Dim log = Path.Combine(System.Windows.Forms.Application.StartupPath, "Log-Online.txt")
        Assert.EndsWith("    IN :GIROU;1;2$", File.ReadAllLines(log).Last())
        serial.Responde("curta")
        Assert.Equal("003ERRO COMUNICACAO" & Space(18), File.ReadAllText("COM37.out"))
    End Sub

End Class
