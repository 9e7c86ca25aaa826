' Sends one payload per call over a new TCP connection to an address given per call or set through
' RemoteIP and RemotePort. SendData starts an asynchronous connect, then busy-waits until the
' SocketAccepted callback sets IsConnected or ConnectionTimeout seconds pass. If the connection
' opened in time, it writes the bytes and closes the stream and client. SendData and the callback
' share the myCLIENT and IsConnected fields, so overlapping calls on one instance would share them
' as well.
Imports System.Net.Sockets
Imports System.Text

Public Class ESSender
    Private myREMOTE_IP As String
    Private myREMOTE_PORT As Short
    ''' <summary>
    ''' Measured in seconds against TimeSpan.TotalSeconds in the wait loop of SendData.
    ''' </summary>
    Private myTIMEOUT As Double = 3
    Private myCLIENT As TcpClient
    ''' <summary>
    ''' Written by SocketAccepted on the asynchronous completion thread and polled by SendData.
    ''' </summary>
    Private IsConnected As Boolean

    Public Property RemotePort() As Short
        Get
            Return myREMOTE_PORT
        End Get
        Set(ByVal value As Short)
            myREMOTE_PORT = value
        End Set
    End Property

    Public Property ConnectionTimeout() As Double
        Get
            Return myTIMEOUT
        End Get
        Set(ByVal value As Double)
            myTIMEOUT = value
        End Set
    End Property

    Public Property RemoteIP() As String
        Get
            Return myREMOTE_IP
        End Get
        Set(ByVal value As String)
            myREMOTE_IP = value
        End Set
    End Property

    ''' <summary>
    ''' An empty or blank xIP, or an xPORT of 0 (Nothing for Short), falls back to the stored
    ''' address. The result is True only after the bytes were written and flushed. Exceptions are
    ''' passed to Grava_Log_Erro and give False.
    ''' </summary>
    Public Function SendData(ByVal xDATA As Object, Optional ByVal xIP As String = "", Optional ByVal xPORT As Short = Nothing) As Boolean
        Dim myNET As NetworkStream
        Dim myDADOS As Byte()
        Dim Resultado As Boolean = False
        Dim TimeOK As Boolean

        If xIP.Trim.Length = 0 Then
            xIP = myREMOTE_IP
        End If
        If xPORT = Nothing Then
            xPORT = myREMOTE_PORT
        End If

        myCLIENT = New TcpClient
        IsConnected = False
        Try
            myCLIENT.BeginConnect(xIP, xPORT, AddressOf SocketAccepted, Nothing)
            TimeOK = True

            'loop while the connection is not accepted
            Dim myStart As DateTime = DateAndTime.Now
            ' Application.DoEvents keeps the UI pumping while waiting. For example, with the
            ' default of 3, the loop leaves after 3 elapsed seconds with TimeOK False, and nothing
            ' is written.
            Do While IsConnected = False
                Application.DoEvents()

                'check for timeout
                Dim myElapsed As TimeSpan = DateAndTime.Now.Subtract(myStart)
                If myElapsed.TotalSeconds >= myTIMEOUT Then
                    TimeOK = False
                    Exit Do
                End If
            Loop
            If TimeOK = True Then
                myNET = myCLIENT.GetStream()
                If myNET.CanWrite = True Then
                    ' An array is cast to Byte(). Any other object goes through ToString and
                    ' Encoding.Default.
                    If TypeOf xDATA Is Array Then
                        myDADOS = CType(xDATA, Byte())
                    Else
                        myDADOS = System.Text.Encoding.Default.GetBytes(xDATA.ToString)
                    End If
                    myNET.Write(myDADOS, 0, myDADOS.Length)
                    myNET.Flush()
                    Resultado = True
                End If
                myNET.Close()
                myNET.Dispose()
            End If
        Catch exx As Exception
            My.Application.Grava_Log_Erro(exx)
        Finally
            myCLIENT.Close()
        End Try

        myNET = Nothing
        myCLIENT = Nothing
        Return Resultado


    End Function

    ''' <summary>
    ''' Returns at once if SendData has already cleared myCLIENT. A failed connect raises in
    ''' EndConnect and is logged. IsConnected then stays False, so SendData runs into its timeout.
    ''' </summary>
    Private Sub SocketAccepted(ByVal ar As IAsyncResult)
        If myCLIENT Is Nothing Then Exit Sub

        If ar.IsCompleted = True Then
            Try
                'end the connection wait (so another one can be opened)
                myCLIENT.EndConnect(ar)
                IsConnected = True
            Catch ex As Exception
                My.Application.Grava_Log_Erro(ex)
            End Try
        End If

    End Sub
    Private Sub Connected(ByVal ar As IAsyncResult)
        Dim completed As Boolean = ar.IsCompleted

    End Sub
End Class
