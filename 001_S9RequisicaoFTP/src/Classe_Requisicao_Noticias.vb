''' <summary>
''' Downloads one day's package files from the FTP server into a dated local temp folder, then
''' raises Requisicao_Noticia_Concluida. Requisitar_Noticia connects through the base class and
''' builds the remote folder from Raiz_Padrao plus year/month/day without zero padding; 5 March 2024
''' gives the root followed by 2024/3/5/. It lists the "mas" subfolder and creates the matching
''' local folder under D:/ZalbeVia/TMP/. Only noticias.gz, cliente.gz, papeis.gz, layouts.gz and
''' mensagens.gz are downloaded, and every other entry is skipped. When Criar_Arquivo_Compactado is
''' true, the event receives a name such as SFRP_5_3_2024; otherwise it receives Nothing, and no
''' archive is built here. Handlers run while the connection is still open. Any failure is rethrown
''' as a new Exception carrying the original's text, and the Finally block disconnects in every
''' case.
''' </summary>
Public Class Classe_Requisicao_Noticias
    Inherits Classe_Requisicao

    Public Event Requisicao_Noticia_Concluida(ByVal Caminho_Arquivo_Noticia As String)

#Region "Funções Publicas"

    Public Sub Requisitar_Noticia(ByVal Data_Requisicao As Date, Optional ByVal Criar_Arquivo_Compactado As Boolean = True)

        Dim Pasta_Requisicao As String = Nothing
        Dim Arquivos As nsoftware.IPWorks.DirEntry() = Nothing

        Try
            Conectar()

            Controlador_FTP.RemotePath = String.Concat(Raiz_Padrao, Data_Requisicao.Year, "/", Data_Requisicao.Month, "/", Data_Requisicao.Day, "/")
            Controlador_FTP.RemoteFile = "mas"

            Arquivos = Controlador_FTP.GetDirEntries(String.Concat(Controlador_FTP.RemotePath, Controlador_FTP.RemoteFile))
            S9_Ambiente.S9_Arquivos.Criar_Pasta(String.Concat("D:/ZalbeVia/TMP/", Data_Requisicao.Year, "/", Data_Requisicao.Month, "/", Data_Requisicao.Day, "/"))

            For Each Arquivo In Arquivos

                Controlador_FTP.RemoteFile = String.Concat("mas/", Arquivo.FileName)

                Select Case Arquivo.FileName
                    Case "noticias.gz"
                        Controlador_FTP.LocalFile = String.Concat("D:/ZalbeVia/TMP/", Data_Requisicao.Year, "/", Data_Requisicao.Month, "/", Data_Requisicao.Day, "/", Arquivo.FileName)
                        Controlador_FTP.Download()
                    Case "cliente.gz"
                        Controlador_FTP.LocalFile = String.Concat("D:/ZalbeVia/TMP/", Data_Requisicao.Year, "/", Data_Requisicao.Month, "/", Data_Requisicao.Day, "/", Arquivo.FileName)
                        Controlador_FTP.Download()
                    Case "papeis.gz"
                        Controlador_FTP.LocalFile = String.Concat("D:/ZalbeVia/TMP/", Data_Requisicao.Year, "/", Data_Requisicao.Month, "/", Data_Requisicao.Day, "/", Arquivo.FileName)
                        Controlador_FTP.Download()
                    Case "layouts.gz"
                        Controlador_FTP.LocalFile = String.Concat("D:/ZalbeVia/TMP/", Data_Requisicao.Year, "/", Data_Requisicao.Month, "/", Data_Requisicao.Day, "/", Arquivo.FileName)
                        Controlador_FTP.Download()
                    Case "mensagens.gz"
                        Controlador_FTP.LocalFile = String.Concat("D:/ZalbeVia/TMP/", Data_Requisicao.Year, "/", Data_Requisicao.Month, "/", Data_Requisicao.Day, "/", Arquivo.FileName)
                        Controlador_FTP.Download()
                    Case Else : Continue For
                End Select

            Next

            If Criar_Arquivo_Compactado Then
                Pasta_Requisicao = String.Concat("SFRP_", Data_Requisicao.Day, "_", Data_Requisicao.Month, "_", Data_Requisicao.Year)
            End If

            RaiseEvent Requisicao_Noticia_Concluida(Pasta_Requisicao)

        Catch ex As Exception
            Throw New Exception("Erro ao tentar baixar pacote do servidor." & ex.ToString)
        Finally
            Desconectar()
        End Try

    End Sub

#End Region

#Region "Transferencia"

#End Region

End Class
