' Stand-in for the commercial FTP component nsoftware.IPWorks (Ftp, DirEntry, FtpTransferModes,
' FtpTransferEventArgs), which no registry here serves. It holds only the members that
' S9RequisicaoFTP calls and hands the FTP work on to FluentFTP.
Imports System.IO
Imports FluentFTP

' FluentFTP downloads in binary mode by default.
Public Enum FtpTransferModes
    tmBinary
End Enum

Public Class DirEntry
    Public Property FileName As String
End Class

Public Class FtpTransferEventArgs
    Inherits EventArgs
    Public Property BytesTransferred As Long
End Class

Public Class Ftp

    ' Small chunks, so OnTransfer reports as the bytes arrive rather than once at the end.
    Private ReadOnly _Cliente As New FtpClient() With {.Config = New FtpConfig With {.TransferChunkSize = 8192}}
    Private _Stream_Download As Stream

    Public Event OnTransfer(sender As Object, e As FtpTransferEventArgs)

    Public Property RemoteHost As String
    Public Property User As String
    Public Property Password As String
    Public Property RemotePath As String = ""
    Public Property RemoteFile As String = ""
    Public Property LocalFile As String = ""
    Public Property TransferMode As FtpTransferModes
    Public Property StartByte As Long

    Public ReadOnly Property Connected As Boolean
        Get
            Return _Cliente.IsConnected
        End Get
    End Property

    Public Sub Logon()
        _Cliente.Host = RemoteHost
        _Cliente.Credentials = New Net.NetworkCredential(User, Password)
        _Cliente.Connect()
    End Sub

    Public Sub Logoff()
        _Cliente.Disconnect()
    End Sub

    ' Lists the folder named by path, one entry per file or folder in it.
    Public Function GetDirEntries(path As String) As DirEntry()
        Return _Cliente.GetListing(path).Select(Function(Item) New DirEntry With {.FileName = Item.Name}).ToArray()
    End Function

    Public ReadOnly Property FileExists As Boolean
        Get
            Return _Cliente.FileExists(Caminho_Remoto())
        End Get
    End Property

    ' -1 when RemoteFile is absent.
    Public ReadOnly Property FileSize As Long
        Get
            Return _Cliente.GetFileSize(Caminho_Remoto())
        End Get
    End Property

    ' The next Download writes into this stream instead of LocalFile.
    Public Sub SetDownloadStream(stream As Stream)
        _Stream_Download = stream
    End Sub

    Public Sub Download()
        Dim Destino As Stream = _Stream_Download
        _Stream_Download = Nothing
        If Destino Is Nothing Then
            Using Arquivo As New FileStream(LocalFile, FileMode.Create)
                Baixar(Arquivo)
            End Using
        Else
            Baixar(Destino)
        End If
    End Sub

    Private Sub Baixar(Destino As Stream)
        If Not _Cliente.DownloadStream(Destino, Caminho_Remoto(), StartByte,
                                       Sub(p) RaiseEvent OnTransfer(Me, New FtpTransferEventArgs With {.BytesTransferred = p.TransferredBytes})) Then
            Throw New IOException("Download failed: " & Caminho_Remoto())
        End If
    End Sub

    ' A RemoteFile that does not start with "/" lies inside RemotePath.
    Private Function Caminho_Remoto() As String
        If RemoteFile.StartsWith("/") Then Return RemoteFile
        Return RemotePath.TrimEnd("/"c) & "/" & RemoteFile
    End Function

End Class
