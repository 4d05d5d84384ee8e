Imports System.IO
Imports System.Threading
Imports Xunit
Imports S9_Requisicao_FTP
Imports S9_Requisicao_FTP.Classe_Requisicao_Atualizacao

''' <summary>
''' Tests in the same collection run one after another, so a test that stops the server does not
''' disturb the others.
''' </summary>
<Collection("FTP")>
Public Class Testes_Requisicao

    Private ReadOnly _Servidor As Servidor_FTP

    ''' <summary>
    ''' xUnit passes in the shared collection fixture.
    ''' </summary>
    Public Sub New(ByVal Servidor As Servidor_FTP)
        _Servidor = Servidor
    End Sub

    ' Runs an Async Sub under a context that keeps what it throws, so the test sees the failure.
    Private Class Contexto_Async_Sub
        Inherits SynchronizationContext
        ''' <summary>
        ''' Only the last exception posted is kept.
        ''' </summary>
        Public Erro As Exception

        ''' <summary>
        ''' Post runs the callback at once on the caller's thread; an exception that escapes an
        ''' Async Sub is posted to the current context, so it lands in Erro instead of ending the
        ''' process.
        ''' </summary>
        Public Overrides Sub Post(ByVal d As SendOrPostCallback, ByVal state As Object)
            Try
                d(state)
            Catch ex As Exception
                Erro = ex
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' The function returns Nothing when nothing that was posted by the time Acao returns has
    ''' thrown.
    ''' </summary>
    Private Shared Function Erro_Async_Sub(ByVal Acao As Action) As Exception
        Dim Anterior As SynchronizationContext = SynchronizationContext.Current
        Dim Contexto As New Contexto_Async_Sub
        ' The context is set before Acao runs so that an Async Sub started inside it captures this
        ' context.
        SynchronizationContext.SetSynchronizationContext(Contexto)
        Try
            Acao()
        Finally
            ' Restoring in Finally gives the previous context back even if Acao throws.
            SynchronizationContext.SetSynchronizationContext(Anterior)
        End Try
        Return Contexto.Erro
    End Function

    <Fact>
    Public Sub Conectar_reuses_the_open_session_and_Desconectar_is_safe_when_closed()
        Dim Requisicao As New Classe_Requisicao
        Requisicao.Conectar()
        ' RemotePath is changed between the two calls, and the test expects the second Conectar to
        ' keep it, so the session is not reopened.
        Requisicao.Controlador_FTP.RemotePath = "/TESTE_MARINA/"
        Requisicao.Conectar()
        Assert.True(Requisicao.Controlador_FTP.Connected)
        Assert.Equal("/TESTE_MARINA/", Requisicao.Controlador_FTP.RemotePath)

        Requisicao.Desconectar()
        Assert.False(Requisicao.Controlador_FTP.Connected)
        ' A second Desconectar on a closed session must not throw.
        Requisicao.Desconectar()
    End Sub

    <Fact>
    Public Sub Requisitar_Noticia_downloads_the_five_packages_and_names_the_package()
        Dim Noticias As New Classe_Requisicao_Noticias
        Dim Pacotes As New List(Of String)
        AddHandler Noticias.Requisicao_Noticia_Concluida, Sub(Pacote) Pacotes.Add(Pacote)

        Noticias.Requisitar_Noticia(#3/5/2026#)
        ' With False as the second argument, the test expects the event to pass Nothing as the
        ' package name.
        Noticias.Requisitar_Noticia(#3/5/2026#, False)

        Assert.Equal({"SFRP_5_3_2026", Nothing}, Pacotes)
        Assert.False(Noticias.Controlador_FTP.Connected)
        Dim Nomes = {"cliente.gz", "layouts.gz", "mensagens.gz", "noticias.gz", "papeis.gz"}
        ' The names are sorted before they are compared, since GetFiles gives no order.
        Assert.Equal(Nomes, Directory.GetFiles("D:/ZalbeVia/TMP/2026/3/5/").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        For Each Nome In Nomes
            Assert.Equal(File.ReadAllBytes(_Servidor.Pasta & "/TESTE_MARINA/2026/3/5/mas/" & Nome), File.ReadAllBytes("D:/ZalbeVia/TMP/2026/3/5/" & Nome))
        Next
    End Sub

    <Fact>
    Public Sub Requisitar_Noticia_of_a_day_absent_on_the_server_fails_and_closes_the_session()
        Dim Noticias As New Classe_Requisicao_Noticias
        ' Assert.Throws requires the exact type Exception, not a subclass of it.
        Dim Erro As Exception = Assert.Throws(Of Exception)(Sub() Noticias.Requisitar_Noticia(#1/2/2020#))

        Assert.StartsWith("Erro ao tentar baixar pacote do servidor.", Erro.Message)
        Assert.False(Noticias.Controlador_FTP.Connected)
    End Sub

    <Fact>
    Public Sub Verifica_Versao_Atualizada_picks_the_line_of_the_system_and_state()
        Assert.Equal("9.4.1", New Classe_Requisicao_Atualizacao(Sistema_Atualizar.Fiscal).Verifica_Versao_Atualizada("RJ"))
        Assert.Equal("3.2.0", New Classe_Requisicao_Atualizacao(Sistema_Atualizar.Backup).Verifica_Versao_Atualizada("SP"))
        ' A state with no line of its own takes the system's first line; a system with no line gives "",
        ' and Shop9Atu has none, as it is only the start of Shop9Atu_Backup.
        Assert.Equal("9.4.2", New Classe_Requisicao_Atualizacao(Sistema_Atualizar.Fiscal).Verifica_Versao_Atualizada("MG"))
        Assert.Equal("", New Classe_Requisicao_Atualizacao(Sistema_Atualizar.Shop9).Verifica_Versao_Atualizada("SP"))
    End Sub

    <Fact>
    Public Sub Verifica_Versao_Atualizada_gives_empty_when_the_server_is_unreachable()
        ' The Finally restarts the server, so later tests in the collection find it running.
        _Servidor.Parar()
        Try
            Assert.Equal("", New Classe_Requisicao_Atualizacao(Sistema_Atualizar.Fiscal).Verifica_Versao_Atualizada("SP"))
        Finally
            _Servidor.Iniciar()
        End Try
    End Sub

    ' Looks up the version of the state, then downloads its installer into a folder, over a larger
    ' file left there; the completion handler opens the installer alone, as one that runs it would.
    Private Function Requisitar_Atualizacao(ByVal Estado As String, ByVal Pasta As String, ByVal Progresso As List(Of Decimal), ByRef Instalador As Byte()) As Processo_Concluido_Atualizacao_EventArgs
        Dim Atualizacao As New Classe_Requisicao_Atualizacao(Sistema_Atualizar.Fiscal)
        Dim Resultado As Processo_Concluido_Atualizacao_EventArgs = Nothing
        Dim Lido As Byte() = Nothing
        Dim Concluido As New ManualResetEventSlim
        AddHandler Atualizacao.Progresso_Download_Atualizacao, Sub(e) Progresso.Add(e.Percentual)
        AddHandler Atualizacao.Processo_Concluido, Sub(e)
                                                       Resultado = e
                                                       Try
                                                           ' FileShare.None makes the open fail while the
                                                           ' library still holds the file; the swallowed
                                                           ' IOException leaves Lido as Nothing, which fails
                                                           ' the later byte assertions.
                                                           Using Arquivo As New FileStream(Path.Combine(Pasta, "InstaladorAtualizacao.exe"), FileMode.Open, FileAccess.ReadWrite, FileShare.None), Copia As New MemoryStream
                                                               Arquivo.CopyTo(Copia)
                                                               Lido = Copia.ToArray()
                                                           End Using
                                                       Catch ex As IOException
                                                       End Try
                                                       ' Set runs after the read, so Wait returns only once
                                                       ' Lido is final.
                                                       Concluido.Set()
                                                   End Sub
        ' The lookup runs before the download; with RJ it gives 9.4.1, as checked above.
        Atualizacao.Verifica_Versao_Atualizada(Estado)
        Directory.CreateDirectory(Pasta)
        ' New Byte(99999) holds 100000 zero bytes, more than the installer, so a download that
        ' does not truncate the file would leave extra bytes and fail the comparison.
        File.WriteAllBytes(Path.Combine(Pasta, "InstaladorAtualizacao.exe"), New Byte(99999) {})

        ' No exception may escape the Async Sub; failures must arrive through Erro in
        ' Processo_Concluido.
        Assert.Null(Erro_Async_Sub(Sub() Atualizacao.Requisitar_Atualizacao(Pasta)))
        ' The 30-second limit makes a missing completion event fail the test instead of hanging
        ' it.
        Assert.True(Concluido.Wait(TimeSpan.FromSeconds(30)))
        Instalador = Lido
        Return Resultado
    End Function

    <Fact>
    Public Sub Requisitar_Atualizacao_downloads_the_installer_with_progress_and_password()
        ' Each call gets a fresh random folder, so runs never see each other's files.
        Dim Pasta As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim Progresso As New List(Of Decimal)
        Dim Instalador As Byte() = Nothing

        Dim Resultado = Requisitar_Atualizacao("SP", Pasta, Progresso, Instalador)

        Assert.Null(Resultado.Erro)
        Assert.Equal("fiscalsp", Resultado.Senha_Atualizacao)
        ' More than one report shows that progress arrives while the transfer is running, not only
        ' once at the end.
        Assert.True(Progresso.Count > 1)
        Assert.Equal(100D, Progresso.Last())
        Assert.Equal(File.ReadAllBytes(_Servidor.Pasta & "/TESTE_MARINA/SHOP9/Atualizacoes/9.4.2/InstaladorAtualizacao.exe"), Instalador)
    End Sub

    <Fact>
    Public Sub Requisitar_Atualizacao_sets_Erro_when_the_version_folder_is_absent_or_the_server_is_unreachable()
        Dim Instalador As Byte() = Nothing
        Dim Resultado = Requisitar_Atualizacao("RJ", Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()), New List(Of Decimal), Instalador)

        Assert.NotNull(Resultado.Erro)
        Assert.Equal("", Resultado.Senha_Atualizacao)
        ' Empty, not Nothing, means the handler could open the file and the 100000-byte file was
        ' truncated to zero.
        Assert.Empty(Instalador)

        _Servidor.Parar()
        Try
            Resultado = Requisitar_Atualizacao("SP", Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()), New List(Of Decimal), Instalador)
        Finally
            _Servidor.Iniciar()
        End Try
        Assert.NotNull(Resultado.Erro)
        Assert.Empty(Instalador)
    End Sub

End Class
