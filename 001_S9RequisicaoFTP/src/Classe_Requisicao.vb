''' <summary>
''' Keeps a single IPWorks FTP client, created on the first read of Controlador_FTP and reused after
''' that. Conectar logs on only when the client is not already connected. It takes the host from
''' application settings, sets fixed credentials and clears the remote path and file. Desconectar
''' logs off only when connected and clears the path and file again. Raiz_Padrao gives subclasses
''' the remote root folder.
''' </summary>
Public Class Classe_Requisicao

    '#Region "Instanciadores de Objetos"
    Private WithEvents _Controlador_FTP As nsoftware.IPWorks.Ftp
    Protected Property Raiz_Padrao As String = "/TESTE_MARINA/"

    Public ReadOnly Property Controlador_FTP As nsoftware.IPWorks.Ftp
        Get
            If _Controlador_FTP Is Nothing Then _Controlador_FTP = New nsoftware.IPWorks.Ftp()
            Return _Controlador_FTP
        End Get
    End Property

    Public Sub Conectar()
        If Not Controlador_FTP.Connected Then
            Controlador_FTP.RemoteHost = My.Settings.Servidor_FTP
            Controlador_FTP.User = "backup"
            Controlador_FTP.Password = "<FTP_PASSWORD>"
            Controlador_FTP.RemotePath = ""
            Controlador_FTP.RemoteFile = ""

            Controlador_FTP.Logon()
        End If
    End Sub

    Public Sub Desconectar()
        If Controlador_FTP.Connected Then
            Controlador_FTP.Logoff()
            Controlador_FTP.RemotePath = ""
            Controlador_FTP.RemoteFile = ""
        End If
    End Sub

End Class
