' Stand-in for System.IO.Ports.SerialPort, compiled into Online only off Windows (see
' src/Online.vbproj): Mono's own port never raises DataReceived, cannot open a pseudo-terminal
' and never lists a name "COMn". Here port COMn is the pair of files COMn.in (bytes that the
' equipment sends; append to it) and COMn.out (bytes that the program writes) in the current folder.
Imports System.IO
Imports System.Threading

Namespace Global.System.IO.Ports

    Public Class SerialPort
        Private Shared ReadOnly Abertas As New List(Of String)
        Private entrada As FileStream

        Public Event DataReceived As SerialDataReceivedEventHandler
        Public Property PortName As String
        Public Property Parity As Parity
        Public Property BaudRate As Integer
        Public Property DataBits As Integer

        Public Shared Function GetPortNames() As String()
            Return Directory.GetFiles(".", "COM*.in").Select(Function(f) Path.GetFileNameWithoutExtension(f)).ToArray()
        End Function

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return entrada IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property BytesToRead As Integer
            Get
                Return CInt(entrada.Length - entrada.Position)
            End Get
        End Property

        ''' <summary>
        ''' Reads from the end of COMn.in as it stands; fails when the port is already held or its
        ''' file is missing.
        ''' </summary>
        Public Sub Open()
            SyncLock Abertas
                If Abertas.Contains(PortName) Then Throw New UnauthorizedAccessException("Access to the port '" & PortName & "' is denied.")
                entrada = New FileStream(PortName & ".in", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                entrada.Seek(0, SeekOrigin.End)
                Abertas.Add(PortName)
            End SyncLock
            Dim leitor As New Thread(AddressOf Escuta) With {.IsBackground = True}
            leitor.Start(entrada)
        End Sub

        Public Sub Close()
            SyncLock Abertas
                If entrada Is Nothing Then Return
                Abertas.Remove(PortName)
                entrada = Nothing
            End SyncLock
        End Sub

        ''' <summary>
        ''' Raises DataReceived, one event at a time, while unread bytes wait, until the port closes.
        ''' </summary>
        Private Sub Escuta(ByVal arquivo As Object)
            Dim fluxo = CType(arquivo, FileStream)
            While entrada Is fluxo
                If fluxo.Length > fluxo.Position Then
                    RaiseEvent DataReceived(Me, Nothing)
                Else
                    Thread.Sleep(10)
                End If
            End While
            fluxo.Close()
        End Sub

        Public Function ReadChar() As Integer
            Return entrada.ReadByte()
        End Function

        Public Sub Write(ByVal text As String)
            File.AppendAllText(PortName & ".out", text)
        End Sub
    End Class

End Namespace
