Imports System.IO
Imports nsoftware.IPWorks
Imports S9_Ambiente
Imports System.Threading.Tasks
Imports JaltaRio_Funcoes

''' <summary>
''' Downloads over FTP through the inherited Controlador_FTP. Verifica_Versao_Atualizada must run
''' before Requisitar_Atualizacao, because it fills the version folder and password that the
''' download then uses.
''' </summary>
Public Class Classe_Requisicao_Atualizacao
    Inherits Classe_Requisicao

#Region "Enumeradores"
    ''' <summary>
    ''' The member held in _Tipo_Atualizacao is passed to Ler_Nome to pick this system's lines out
    ''' of the versions file. Each member carries a number, a display text and a second string in
    ''' its Enumerador attribute.
    ''' </summary>
    Enum Sistema_Atualizar

        <Enumerador(1, "Shop Control 9", "Shop9Atu")>
        Shop9

        <Enumerador(2, "Shop 9 Fiscal", "Shop9Fiscal_Atu")>
        Fiscal

        <Enumerador(3, "Backup", "Shop9Atu_Backup")>
        Backup

        <Enumerador(4, "Central de Controle", "Shop9Atu_CentralControle")>
        Central_Controle

        <Enumerador(5, "Gerador de Relatorio", "Shop9Atu_Gerador")>
        Gerador_Relatorio

        <Enumerador(6, "Super Gerador de Relatorio", "Shop9Atu_SuperGerador")>
        Super_Gerador_Relatorio

        <Enumerador(7, "Importacao de Arquivo Texto", "Shop9Atu_Importa_Texto")>
        Importacao_Arquivo_Texto

        <Enumerador(8, "Utilitario de BD", "Shop9Atu_Util_BD")>
        Utilitarios_BD

        <Enumerador(9, "CNAB", "Shop9Atu_Cnab")>
        CNAB

        <Enumerador(10, "Industria", "Shop9Atu_Ind")>
        Industria

        <Enumerador(11, "Label", "Shop9Atu_Label")>
        Label

        <Enumerador(12, "Franquias", "Shop9Atu_Franquias")>
        Franquias

        <Enumerador(13, "Busca Preço", "Shop9Atu_Busca_Preco")>
        Busca_Preco

        <Enumerador(14, "Comissoes", "Shop9Atu_Comissoes")>
        Comissoes

        <Enumerador(15, "Fidelidade", "Shop9Atu_Fidelidade")>
        Fidelidade

        <Enumerador(16, "Compras Avancadas", "Shop9Atu_Compras")>
        Compras_Avancadas

        <Enumerador(17, "NFe", "Shop9Atu_NFe")>
        NFe

        <Enumerador(18, "Gera Arq", "Shop9Atu_GeraArq")>
        Gera_Arq

        <Enumerador(19, "Sped Contribuicoes", "Shop9Atu_SpedContribuicoes")>
        Sped_Contribuicoes

        <Enumerador(20, "Sped Fiscal", "Shop9Atu_SpedFiscal")>
        Sped_Fiscal

    End Enum
#End Region

#Region "Declarações"

    ''' <summary>
    ''' The OnTransfer handler reads this flag and raises no progress events while it is True.
    ''' </summary>
    Dim _Nao_Considerar_Transferencia As Boolean = False
    Dim _Tipo_Atualizacao As Sistema_Atualizar
    ''' <summary>
    ''' Remote size of the last file queried, used as the denominator of the progress percentage in
    ''' OnTransfer.
    ''' </summary>
    Dim _Tamanho_Arquivo As Long = 0
    ''' <summary>
    ''' Set by Verifica_Versao_Atualizada and appended to the remote path in Requisitar_Atualizacao.
    ''' While it is still empty, the download looks directly in the Atualizacoes folder.
    ''' </summary>
    Dim _Versao_Atual As String = ""
    ''' <summary>
    ''' Fifth pipe field of the chosen versions line, handed to listeners only when a download
    ''' succeeds.
    ''' </summary>
    Dim _Senha_Atualizacao As String = ""
#End Region

#Region "Eventos"

    Event Progresso_Download_Atualizacao(ByVal args As Progresso_Download_Atualizacao_EventArgs)
    Event Processo_Concluido(ByVal args As Processo_Concluido_Atualizacao_EventArgs)

#End Region

    ''' <summary>
    ''' The handler is attached only to this instance's Controlador_FTP, so transfers made by other
    ''' Classe_Requisicao objects raise no progress events here.
    ''' </summary>
    Sub New(ByVal Sistema_Atualizar As Sistema_Atualizar)

        _Tipo_Atualizacao = Sistema_Atualizar
        'adiciona evento de transferencia ao controlador padrao
        AddHandler Controlador_FTP.OnTransfer, AddressOf Controlador_FTP_OnTransfer
    End Sub

#Region "Funções Publicas"

    ''' <summary>
    ''' Fetches the versions file into the startup folder, keeps the lines for this system and
    ''' returns the third pipe field of the chosen line. It returns "" when it cannot connect, when
    ''' the file is missing or fails to download, or when no line matches.
    ''' </summary>
    Function Verifica_Versao_Atualizada(ByVal Estado As String) As String

        'CLASSE DE RETORNO
        Dim _Caminho_Atualizacao As String = Raiz_Padrao & "SHOP9/Atualizacoes/"
        ' A separate connection object is used for the versions file, and it is disconnected on
        ' every exit path below.
        Dim _OBJ As New Classe_Requisicao

        Try

            _OBJ.Conectar()
            _OBJ.Controlador_FTP.RemotePath = _Caminho_Atualizacao
            _OBJ.Controlador_FTP.RemoteFile = "Versoes_Sistema.txt"

        Catch ex As Exception

            _OBJ.Desconectar()
            Return ""

        End Try

        If _OBJ.Controlador_FTP.FileExists Then
            ' FileMode.Create overwrites any local copy left by an earlier run.
            Dim _Stream_Versoes_Ftp As New FileStream(Ambiente.Sistema.StartUpPath & "\Versoes_Sistema.txt", FileMode.Create)
            'COLOCA TRANSFERENCIA COMO BINARIA
            _OBJ.Controlador_FTP.TransferMode = FtpTransferModes.tmBinary
            _OBJ.Controlador_FTP.StartByte = 0
            _Tamanho_Arquivo = _OBJ.Controlador_FTP.FileSize

            Try

                'BAIXA ARQUIVOS
                'COM RECUPERACAO DE ERROS 

                _Nao_Considerar_Transferencia = True
                _OBJ.Controlador_FTP.SetDownloadStream(_Stream_Versoes_Ftp)
                _OBJ.Controlador_FTP.Download()
                _Nao_Considerar_Transferencia = False

            Catch ex As Exception

                ' Finally still runs after this Return, so the local stream is closed and the
                ' connection dropped.
                Return ""

            Finally

                _Stream_Versoes_Ftp.Dispose()
                _OBJ.Desconectar()

            End Try

            ' The file is read back from disk only after the download stream has been disposed in
            ' Finally.
            Dim _Reader_Versoes As New StreamReader(Ambiente.Sistema.StartUpPath & "\Versoes_Sistema.txt")
            Dim _Linhas_Resultado As New List(Of String)
            Dim _Linha As String = ""

            ' The Nothing check below covers an empty file, where ReadLine returns Nothing before
            ' the EndOfStream test is reached.
            Do
                _Linha = _Reader_Versoes.ReadLine

                If _Linha Is Nothing Then
                    'reader nao encontrou linha
                Else

                    ' The trailing pipe means a name followed directly by other characters, such
                    ' as "_Backup", does not count as a match.
                    If _Linha.Contains(Ler_Nome(_Tipo_Atualizacao) & "|") Then
                        'if que verifica se está lendo o sistema atual
                        'se sim adiciona em lista para utilizar depois
                        _Linhas_Resultado.Add(_Linha)
                    Else
                        'caso nao pegue ignora
                    End If

                End If

            Loop Until _Reader_Versoes.EndOfStream

            _Reader_Versoes.Close()
            _Reader_Versoes.Dispose()

            ' The downloaded copy is a temporary file and is removed once its lines are in memory.
            File.Delete(Ambiente.Sistema.StartUpPath & "\Versoes_Sistema.txt")

            'pega ultimas 2 versões 
            'uma para estado expecifico 
            'e outra de homolog

            Dim _Versao_Homolog As String = ""
            Dim _Senha_Estado As String = ""

            If _Linhas_Resultado.Count = 0 Then Return ""

            ' With several lines, the first one containing Estado anywhere is used, otherwise the
            ' first line. For example, with lines for SP and RJ, Estado "RJ" picks the RJ line,
            ' while "MG" falls back to the first line.
            If _Linhas_Resultado.Count > 1 Then

                'verifica versao estado pedido
                'sem linha do estado usa a primeira do sistema
                'compara versao homolog com estado
                'se a atualizacao de homolog for 
                'superior a do estado pede atualizacao

                Dim _Linha_Homolog_Estado As String = If((From F As String In _Linhas_Resultado
                                                          Where F.Contains(Estado)).FirstOrDefault, _Linhas_Resultado.First)
                ' Split and index need at least five fields per line. For "A|B|9.1|C|D", index 2
                ' gives "9.1" and index 4 gives "D". Shorter lines throw to the caller, since
                ' nothing here catches that.
                _Versao_Homolog = _Linha_Homolog_Estado.Split("|")(2)
                _Senha_Estado = _Linha_Homolog_Estado.Split("|")(4)
            Else

                Dim _Linha_Unica As String = _Linhas_Resultado.First
                _Versao_Homolog = _Linha_Unica.Split("|")(2)
                _Senha_Estado = _Linha_Unica.Split("|")(4)

            End If

            ' Both values are kept in fields so that Requisitar_Atualizacao can use them later.
            _Versao_Atual = _Versao_Homolog
            _Senha_Atualizacao = _Senha_Estado

            Return _Versao_Atual

        Else

            _OBJ.Desconectar()
            Return ""

        End If

    End Function

    ''' <summary>
    ''' Being Async Sub, callers cannot await it. Success or failure is reported only through
    ''' Processo_Concluido, and progress through OnTransfer on this instance's connection.
    ''' </summary>
    Async Sub Requisitar_Atualizacao(Optional ByVal Caminho_Salvar_Atualizacao As String = "")

        Dim _Caminho_Salvar_Atu As String = ""

        If Caminho_Salvar_Atualizacao = "" Then
            'se nao mandar caminho pega padrao
            _Caminho_Salvar_Atu = Ambiente.Sistema.StartUpPath
        Else
            'se n pega padrao
            _Caminho_Salvar_Atu = Caminho_Salvar_Atualizacao
        End If

        'VARIAVEIS DE DOWNLOAD
        Dim _Caminho_Atualizacao As String = Raiz_Padrao & "SHOP9/Atualizacoes/"

        ' The local file is created before connecting, and each failure path below disposes it.
        Dim _Stream_Instalador_Ftp As New FileStream(_Caminho_Salvar_Atu & "\InstaladorAtualizacao.exe", FileMode.Create)

        Try

            'COLOCA TRANSFERENCIA COMO BINARIA
            Controlador_FTP.TransferMode = FtpTransferModes.tmBinary

            Conectar()

            'PEGA PASTA PADRAO SISTEMAS    
            Controlador_FTP.RemotePath = _Caminho_Atualizacao & _Versao_Atual

            'GUARDA TAMANHO ARQUIVO
            Controlador_FTP.RemoteFile = "InstaladorAtualizacao.exe"
            ' The size stored here is what the progress percentage divides by.
            _Tamanho_Arquivo = Controlador_FTP.FileSize

            'BAIXA INSTALADOR
            Controlador_FTP.StartByte = 0
            ' The transfer is only prepared here; Download itself runs in the Task below.
            Controlador_FTP.SetDownloadStream(_Stream_Instalador_Ftp)

        Catch ex As Exception

            Desconectar()
            _Stream_Instalador_Ftp.Dispose()
            ' Setup errors are reported through the event rather than thrown.
            RaiseEvent Processo_Concluido(New Processo_Concluido_Atualizacao_EventArgs With {.Erro = ex})
            Return

        End Try

        ' Download runs on the thread pool. The continuation runs whether it failed or not,
        ' disconnecting and closing the file before raising the event, so handlers may be called
        ' off the caller's thread.
        Await Task.Run(Sub() Controlador_FTP.Download()).ContinueWith(Sub(x As Task)

                                                                          'DESCONECTA
                                                                          Desconectar()

                                                                          'DELETA STREAM
                                                                          _Stream_Instalador_Ftp.Dispose()

                                                                          ' x.Exception is the AggregateException that wraps
                                                                          ' whatever Download threw.
                                                                          If Not x.Exception Is Nothing Then
                                                                              RaiseEvent Processo_Concluido(New Processo_Concluido_Atualizacao_EventArgs With {
                                                                                                                                                               .Erro = x.Exception
                                                                                                                                                               })
                                                                          Else
                                                                              'se nao venha null
                                                                              RaiseEvent Processo_Concluido(New Processo_Concluido_Atualizacao_EventArgs With {
                                                                                                                                                               .Erro = Nothing,
                                                                                                                                                               .Senha_Atualizacao = _Senha_Atualizacao
                                                                                                                                                               })
                                                                          End If

                                                                      End Sub)


    End Sub

#End Region

#Region "Eventos Sobscritos"

    Private Sub Controlador_FTP_OnTransfer(sender As Object, e As FtpTransferEventArgs)

        'COM RECUPERACAO DE ERROS
        If _Nao_Considerar_Transferencia Then

        Else

            ' Both divisions by 1024 cancel out. For example, 512000 of 1024000 bytes gives (500 *
            ' 100) / 1000 = 50.
            Dim _Percentual As Decimal = ((e.BytesTransferred / 1024) * 100) / (_Tamanho_Arquivo / 1024)

            Dim _Arg As New Progresso_Download_Atualizacao_EventArgs With {.Percentual = _Percentual,
                                                                           .Bytes_Enviados = e.BytesTransferred,
                                                                           .Bytes_Total = _Tamanho_Arquivo}

            RaiseEvent Progresso_Download_Atualizacao(_Arg)

        End If

    End Sub

#End Region

End Class

''' <summary>
''' Erro is Nothing on success. Senha_Atualizacao is filled only on that path, so it keeps its
''' default "" when there is an error.
''' </summary>
Public Class Processo_Concluido_Atualizacao_EventArgs

    Property Erro As Exception
    Property Senha_Atualizacao As String = ""

End Class

''' <summary>
''' Percentual runs from 0 to 100 as Bytes_Enviados approaches Bytes_Total.
''' </summary>
Public Class Progresso_Download_Atualizacao_EventArgs

    Property Percentual As Decimal
    Property Bytes_Enviados As Long
    Property Bytes_Total As Long

End Class
