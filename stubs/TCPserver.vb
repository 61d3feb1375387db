' Stand-in for the remote command server (TCP.TCPserver), whose library is not here. It listens
' on ip:port, reads each client's text and raises RemoteCommandReceived once for each command
' "id,code[,arguments],@"; SendRemoteCommandResponse writes the answer to the client that sent it.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace TCP
    Public Class TCPserver
        Public Event RemoteCommandReceived(ByVal comando As String)

        Private Const Terminatore As String = ",@"
        Private ReadOnly _listener As TcpListener
        Private ReadOnly _clienti As New List(Of TcpClient)
        Private ReadOnly _lock As New Object
        Private _clienteCorrente As NetworkStream

        Public Sub New(ByVal ip As String, ByVal port As Integer)
            _listener = New TcpListener(IPAddress.Parse(ip), port)
        End Sub

        ' Starts listening and returns: clients are accepted on a background thread, so the
        ' server does not keep the host's process alive.
        Public Sub ListenAndAccept()
            ' As servers do, it can listen again on a port whose last connections are closing.
            _listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            _listener.Start()
            Dim t As New Thread(AddressOf Accetta)
            t.IsBackground = True
            t.Start()
        End Sub

        Public Sub Disconnect()
            _listener.Stop()
            SyncLock _clienti
                For Each c As TcpClient In _clienti
                    c.Close()
                Next
                _clienti.Clear()
            End SyncLock
        End Sub

        Public Sub SendRemoteCommandResponse(ByVal risposta As String)
            Dim dati() As Byte = Encoding.ASCII.GetBytes(risposta)
            _clienteCorrente.Write(dati, 0, dati.Length)
        End Sub

        Private Sub Accetta()
            Try
                Do
                    Dim client As TcpClient = _listener.AcceptTcpClient()
                    SyncLock _clienti
                        _clienti.Add(client)
                    End SyncLock
                    Dim t As New Thread(AddressOf Leggi)
                    t.IsBackground = True
                    t.Start(client)
                Loop
            Catch ex As SocketException
                ' The listener was stopped by Disconnect.
            Catch ex As ObjectDisposedException
            End Try
        End Sub

        Private Sub Leggi(ByVal c As Object)
            Dim client As TcpClient = CType(c, TcpClient)
            Dim stream As NetworkStream = client.GetStream()
            Dim ricevuto As New StringBuilder
            Dim buffer(1023) As Byte
            Try
                Do
                    Dim n As Integer = stream.Read(buffer, 0, buffer.Length)
                    If n = 0 Then Exit Do
                    ricevuto.Append(Encoding.ASCII.GetString(buffer, 0, n))
                    Dim fine As Integer = ricevuto.ToString.IndexOf(Terminatore)
                    While fine >= 0
                        Dim comando As String = ricevuto.ToString(0, fine + Terminatore.Length).Trim()
                        ricevuto.Remove(0, fine + Terminatore.Length)
                        ' One command at a time, so each answer goes to the client that asked.
                        SyncLock _lock
                            _clienteCorrente = stream
                            RaiseEvent RemoteCommandReceived(comando)
                        End SyncLock
                        fine = ricevuto.ToString.IndexOf(Terminatore)
                    End While
                Loop
            Catch ex As Exception
                ' The client went away or Disconnect closed it.
            Finally
                SyncLock _clienti
                    _clienti.Remove(client)
                End SyncLock
                client.Close()
            End Try
        End Sub
    End Class
End Namespace
