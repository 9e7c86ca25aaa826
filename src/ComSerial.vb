' Wraps one serial port at 9600 baud, 8 data bits and no parity, opened by IniciaComunicacao on
' the COM number held in Numero_Porta, which must be set first. Each DataReceived event collects
' text until a "$" arrives or 500 ms pass. It logs complete messages and raises Girou for those
' starting with GIROU, or Recebeu otherwise, each prefixed with "FENRANIA;". Responde cuts a reply
' into fixed-width fields and writes it back on the same port.
Imports System.IO
Imports System.IO.Ports
Imports System.Threading

Public Class ComSerial
    Private WithEvents porta As New SerialPort
    Private xEquip As Byte
    Private strRecebida As String = ""
    Private xPorta As Byte

    Public Enum RespostaAberturaPorta
        Ok
        PortaInexistente
        PortaOcupada
    End Enum

    Public Event Recebeu(ByVal DadosRecebidos As String)
    Public Event Girou(ByVal DadosGiro As String)

    Private Sub porta_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles porta.DataReceived
        '' aguarda 500 ms para chegar todos dados
        Dim strResposta As String = "FENRANIA;"
        Dim Recebeu As Boolean = False

        Dim inicio As Date = Now
        strRecebida = ""

        While Not Recebeu
            If porta.BytesToRead > 0 Then
                ' The upper bound is read once, so only the bytes waiting now are read; later
                ' bytes are taken on the next pass.
                For i As Integer = 1 To porta.BytesToRead
                    strRecebida &= Convert.ToChar(porta.ReadChar)
                    ' The whole buffer is searched, so once "$" arrives the flag stays true, and
                    ' characters after it in the same batch are still appended.
                    Recebeu = strRecebida.Contains("$")
                Next
            End If
            ' On timeout the partial text is neither logged nor raised.
            If Now.Subtract(inicio).TotalMilliseconds > 500 Then Exit While
            Application.DoEvents()
            Thread.Sleep(1)
        End While

        '' log 
        If Recebeu Then
            '' parse do comando
            Dim file As New StreamWriter(Application.StartupPath + "\Log-Online.txt", True)
            file.WriteLine(Now + "    IN :" + strRecebida)
            file.Close()

            If strRecebida.StartsWith("GIROU") Then
                ' Needs at least two ';' after GIROU, or ds(2) is out of range.
                Dim ds As String() = strRecebida.Split(";")
                ' Only the first two fields after GIROU are passed on; "GIROU;A;B$" becomes
                ' "FENRANIA;GIROU;A;B$".
                RaiseEvent Girou(strResposta & "GIROU;" & ds(1) & ";" & ds(2))
            Else
                ' The text passes through whole, including its "$".
                RaiseEvent Recebeu(strResposta + strRecebida)
            End If
        End If
    End Sub

    Public Function IniciaComunicacao() As RespostaAberturaPorta
        '' pega portas livres
        Dim PortasLivres() As String = SerialPort.GetPortNames()

        ' Numero_Porta 3 gives "COM3", which is tried only if the system lists it.
        If PortasLivres.Contains("COM" & xPorta.ToString) Then
            porta.PortName = "COM" & xPorta.ToString
            porta.Parity = Parity.None
            porta.BaudRate = 9600
            porta.DataBits = 8

            '' abre porta
            Try
                porta.Open()
            Catch ex As Exception
                ' Any failure to open is reported as PortaOcupada.
                Return RespostaAberturaPorta.PortaOcupada
            End Try
        Else
            Return RespostaAberturaPorta.PortaInexistente
        End If
        Return RespostaAberturaPorta.Ok
    End Function

    Public Sub Responde(ByVal ESData As String)
        Dim strRecebida As String = ESData
        Dim Dados(5) As String
        ' The error reply is 1+2+16+16+2 = 37 characters, the same size as a valid reply.
        If strRecebida.Length < 37 Then
            Dados(0) = "0"
            Dados(1) = "03"
            Dados(2) = "ERRO COMUNICACAO"
            Dados(3) = "                "
            Dados(4) = "  "
        Else
            '' separa resposta!
            Dados(0) = strRecebida.Substring(0, 1)
            Dados(1) = strRecebida.Substring(1, 2)
            Dados(2) = strRecebida.Substring(3, 16)
            Dados(3) = strRecebida.Substring(19, 16)
            ' Characters from index 35 up to the last two are dropped; at exactly 37 nothing is
            ' lost.
            Dados(4) = strRecebida.Substring(strRecebida.Length - 2)
        End If
        porta.Write(Dados(0) & Dados(1) & Dados(2) & Dados(3) & Dados(4))
    End Sub

    Public Property Numero_Equipamento() As Byte
        Get
            Return xEquip
        End Get
        Set(ByVal value As Byte)
            xEquip = value
        End Set
    End Property


    Public ReadOnly Property Porta_Aberta() As Boolean
        Get
            Return porta.IsOpen
        End Get
    End Property

    Public Property Numero_Porta() As Byte
        Get
            Return xPorta
        End Get
        Set(ByVal value As Byte)
            xPorta = value
        End Set
    End Property

End Class
