' Drives one serial port at 9600 baud, 8 data bits, no parity, opened as COMn from Numero_Porta.
' Incoming characters are collected until a "$" terminator and then turned into an event. GIROU
' messages raise Girou. LSTDIG messages fill an integer array through RecebeDigitais and raise
' ListaDigitais. Anything else raises Recebeu with the fixed "FENRANIA" prefix. Responde writes a
' fixed-width reply back on the same port. IniciaComunicacao must open the port before any of this
' runs.
Imports System.IO.Ports

Public Class OblanixComSerial

    Private WithEvents porta As New IO.Ports.SerialPort
    Private xEquip As Byte
    Private strRecebida As String = ""
    Private xPorta As Byte
    ''' <summary>
    ''' Espera_Digital, lstDig and indice carry list state from porta_DataReceived into
    ''' RecebeDigitais.
    ''' </summary>
    Private Espera_Digital As Boolean = False
    Private lstDig() As Integer
    Private indice As Integer = 0

    'declara os eventos custom class

    Event Recebeu(ByVal DadosRecebidos As String)
    Event Girou(ByVal DadosGiro As String)
    Event ListaDigitais(ByVal Ids() As Integer)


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


    ''' <summary>
    ''' Runs on the SerialPort event thread. It reads until the buffer holds a "$", or until 900 ms
    ''' after the event began. On timeout the partial text is dropped and no event is raised.
    ''' </summary>
    Private Sub porta_DataReceived(ByVal sender As Object, ByVal e As IO.Ports.SerialDataReceivedEventArgs) Handles porta.DataReceived
        Dim fim_recepcao As Boolean = False
        Dim tempi As DateTime
        Dim Prefixo As String = "FENRANIA"
        Dim x As Integer
        Dim comando() As String

        tempi = Now
        strRecebida = ""

        Do

            If porta.BytesToRead > 0 Then

                ' The upper bound is read once when the loop starts. Characters that arrive
                ' meanwhile are read on the next pass.
                For x = 1 To porta.BytesToRead
                    strRecebida += Convert.ToChar(porta.ReadChar)
                    fim_recepcao = strRecebida.Contains("$")
                    Application.DoEvents()
                Next
            End If
            If Now.Subtract(tempi).TotalMilliseconds > 900 Then
                Exit Do
            Else
                Application.DoEvents()
                System.Threading.Thread.Sleep(1)

            End If
        Loop Until fim_recepcao = True

        If fim_recepcao = True Then
            'deu bom, exibe os valores recebidos
            If strRecebida.StartsWith("GIROU") Then
                ' For example, "GIROU;1;2$" splits into "GIROU", "1" and "2$". That raises
                ' "FENRANIA;GIROU;1;2$", keeping the terminator.
                comando = strRecebida.Split(CChar(";"))
                RaiseEvent Girou(Prefixo & ";GIROU;" & comando(1) & ";" & comando(2))

            ElseIf strRecebida.StartsWith("LSTDIG") Then

                ' Characters 6 to 9 hold a count. "LSTDIG0003" gives an array of four slots, 0 to
                ' 3, and resets the write position.
                ReDim lstDig(0 To CInt(strRecebida.Substring(6, 4)))
                indice = 0

                Espera_Digital = True
                ' The length IndexOf("$") - 9 makes the slice include the "$" itself. For example,
                ' a "$" at index 13 gives characters 10 to 13, and that final code 36 ends the
                ' list in RecebeDigitais.
                For Each baite As Char In strRecebida.Substring(10, strRecebida.IndexOf("$") - 9)
                    RecebeDigitais(AscW(baite))
                Next


            Else

                ' For example, "ABC$" raises Recebeu("FENRANIAABC$").
                RaiseEvent Recebeu(Prefixo & strRecebida)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Numero_Porta 3 becomes "COM3". A name not listed by GetPortNames gives PortaInexistente, and
    ''' any exception from Open gives PortaOcupada.
    ''' </summary>
    Public Function IniciaComunicacao() As RespostaAberturaPorta
        Dim ports() As String
        ports = IO.Ports.SerialPort.GetPortNames

        If ports.Contains("COM" & xPorta.ToString) Then

            porta.PortName = "COM" & xPorta.ToString
            porta.Parity = IO.Ports.Parity.None
            porta.BaudRate = 9600
            porta.DataBits = 8
            Try
                porta.Open()

            Catch ex As Exception
                Return RespostaAberturaPorta.PortaOcupada
            End Try
        Else
            Return RespostaAberturaPorta.PortaInexistente
        End If
        Return RespostaAberturaPorta.Ok

    End Function

    Public Enum RespostaAberturaPorta
        Ok
        PortaInexistente
        PortaOcupada
    End Enum

    ''' <summary>
    ''' Fields are taken at offsets 0 (1 char), 1 (2), 3 (16) and 19 (16), plus the last two
    ''' characters, and written with no separator, always 37 characters. In a longer input,
    ''' everything from index 35 up to the final two characters is dropped. Input under 37
    ''' characters is replaced by the 37-character error reply.
    ''' </summary>
    Public Sub Responde(ByVal ESData As String)
        Dim strRecebida As String = ESData
        Dim ESRespostatmp(5) As String

        If strRecebida.Length < 37 Then
            ESRespostatmp(0) = "0"
            ESRespostatmp(1) = "03"
            ESRespostatmp(2) = "ERRO COMUNICACAO"
            ESRespostatmp(3) = "                "
            ESRespostatmp(4) = "  "
        Else
            ESRespostatmp(0) = strRecebida.Substring(0, 1)
            ESRespostatmp(1) = strRecebida.Substring(1, 2)
            ESRespostatmp(2) = strRecebida.Substring(3, 16)
            ESRespostatmp(3) = strRecebida.Substring(19, 16)
            ESRespostatmp(4) = strRecebida.Substring(strRecebida.Length - 2, 2)

        End If

        porta.Write(ESRespostatmp(0) & ESRespostatmp(1) & ESRespostatmp(2) & ESRespostatmp(3) & ESRespostatmp(4))


    End Sub

    ''' <summary>
    ''' Stores each character code at indice. Code 36 ("$") ends the list and raises ListaDigitais
    ''' with the same array instance.
    ''' </summary>
    Private Sub RecebeDigitais(ByVal baite As Integer)

        If baite = 36 Then
            'fim reposta digitais

            Espera_Digital = False

        Else

            lstDig(indice) = baite
            indice += 1

        End If
        If Espera_Digital = False Then
            'dispara evento lista de digitais
            RaiseEvent ListaDigitais(lstDig)

        End If


    End Sub

    ''' <summary>
    ''' A failure on close is logged rather than thrown.
    ''' </summary>
    Public Sub FechaPorta()
        Try
            porta.Close()
        Catch ex As Exception
            My.Application.Grava_Log_Erro(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Reopens with whatever settings the port already holds, which are normally those set by
    ''' IniciaComunicacao. Errors are logged, not returned.
    ''' </summary>
    Public Sub AbrePorta()

        Try
            porta.Open()
        Catch ex As Exception
            My.Application.Grava_Log_Erro(ex)
        End Try

    End Sub

End Class
