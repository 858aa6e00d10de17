Imports System.Net.Sockets
Partial Public Class E_Link
    Private Listener As TcpListener
    Dim Porta As String
    Sub New(ByVal Lis As TcpListener, ByVal TCP_PORT As String)
        Listener = Lis
        Porta = TCP_PORT
    End Sub
    ''' <summary>
    ''' Accepts clients one at a time and passes each to startClient. Stop_Elink is checked only
    ''' between accepts, because AcceptTcpClient blocks until a client arrives. Any exception ends
    ''' listening silently.
    ''' </summary>
    Public Sub Listening()
        Try
            Do
                If Stop_Elink Then Exit Do
                Dim Client As TcpClient
                Client = Listener.AcceptTcpClient()

                Client.Client.DontFragment = False
                startClient(Client)
            Loop
        Catch
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Serves the client on a thread of its own, so Listening goes on accepting.
    ''' </summary>
    Private Sub startClient(ByVal Client As TcpClient)
        Dim Sessione As New System.Threading.Thread(AddressOf New ManageMSG(Client, Porta).Gestione_Sessione)
        Sessione.IsBackground = True
        Sessione.Start()
    End Sub
End Class
