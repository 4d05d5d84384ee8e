Imports System.IO
Imports System.Net.Sockets
Imports Xunit

' Starts pyftpdlib on 127.0.0.1:21 over stubs/ftp, with the user and password of Conectar, and
' points the library's Servidor_FTP setting at it (Mono reads no test assembly's config file).
Public Class Servidor_FTP
    Implements IDisposable

    ''' <summary>
    ''' The process handle is kept so that Parar can stop this server.
    ''' </summary>
    Private _Processo As Process

    ' The server's folder, stubs/ftp.
    Public ReadOnly Pasta As String

    Public Sub New()
        ' The setting is changed before the tests create any request object, so their connections
        ' go to the local server.
        Global.S9_Requisicao_FTP.My.MySettings.Default("Servidor_FTP") = "127.0.0.1"
        Dim Raiz As String = AppDomain.CurrentDomain.BaseDirectory
        ' The search climbs from the test binaries' folder one parent at a time until it reaches a
        ' folder that holds stubs/ftp.
        Do Until Directory.Exists(Path.Combine(Raiz, "stubs", "ftp"))
            Raiz = Path.GetDirectoryName(Raiz.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Pasta = Path.Combine(Raiz, "stubs", "ftp")
        Iniciar()
    End Sub

    ''' <summary>
    ''' Iniciar is public so that a test that stops the server can start it again.
    ''' </summary>
    Public Sub Iniciar()
        _Processo = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p 21 -u backup -P ""<FTP_PASSWORD>"" -d " & Pasta) With {.UseShellExecute = False})
        ' Iniciar polls up to 100 times, 100 ms apart, which is about ten seconds, until a TCP
        ' connect to port 21 succeeds.
        For Tentativa = 1 To 100
            Try
                Using Conexao As New TcpClient("127.0.0.1", 21)
                    ' The connection only proves that the server is listening, and Using closes it
                    ' at once.
                    Return
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Throw New TimeoutException("pyftpdlib did not start on 127.0.0.1:21")
    End Sub

    Public Sub Parar()
        ' WaitForExit follows Kill so the old process is gone before a later Iniciar starts a new
        ' one on the same port.
        _Processo.Kill()
        _Processo.WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Parar()
    End Sub

End Class

''' <summary>
''' xUnit creates one Servidor_FTP for every class in the FTP collection and disposes it after them,
''' so those tests share one server.
''' </summary>
<CollectionDefinition("FTP")>
Public Class Colecao_FTP
    Implements ICollectionFixture(Of Servidor_FTP)
End Class
