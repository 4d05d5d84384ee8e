' Runs the jobs of S9RequisicaoFTP in order against the FTP server that App.config names.
' Use: Exemplo.exe <date yyyy-MM-dd> <Sistema_Atualizar member> <state> [installer folder]
Imports S9_Requisicao_FTP
Imports S9_Requisicao_FTP.Classe_Requisicao_Atualizacao

Module Programa

    Sub Main(ByVal Args As String())
        ' Args(0) must match yyyy-MM-dd exactly, as in 2026-03-05, or ParseExact throws
        ' FormatException; a missing argument throws IndexOutOfRangeException before any request
        ' is made.
        Dim Data As Date = Date.ParseExact(Args(0), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        ' Enum.Parse takes the member's name as text, such as Fiscal, and matches it
        ' case-sensitively.
        Dim Sistema As Sistema_Atualizar = CType([Enum].Parse(GetType(Sistema_Atualizar), Args(1)), Sistema_Atualizar)
        ' Without a fourth argument the installer goes into a folder named instalador, relative to
        ' the current working directory.
        Dim Pasta_Instalador As String = If(Args.Length > 3, Args(3), "instalador")

        Dim Noticias As New Classe_Requisicao_Noticias
        AddHandler Noticias.Requisicao_Noticia_Concluida, Sub(Pacote) Console.WriteLine("Pacote: " & Pacote)
        Noticias.Requisitar_Noticia(Data)
        ' The path uses unpadded numbers, so 2026-03-05 becomes D:/ZalbeVia/TMP/2026/3/5/, and
        ' GetFiles throws if that folder does not exist.
        For Each Arquivo In IO.Directory.GetFiles(String.Concat("D:/ZalbeVia/TMP/", Data.Year, "/", Data.Month, "/", Data.Day, "/"))
            Console.WriteLine("  {0} ({1} bytes)", Arquivo, New IO.FileInfo(Arquivo).Length)
        Next

        Dim Atualizacao As New Classe_Requisicao_Atualizacao(Sistema)
        Console.WriteLine("Versão: " & Atualizacao.Verifica_Versao_Atualizada(Args(2)))

        ' The download reports its end through Processo_Concluido rather than returning a result,
        ' so Main waits on this event; without the wait the process could exit before the download
        ' finishes.
        Dim Concluido As New Threading.ManualResetEvent(False)
        AddHandler Atualizacao.Progresso_Download_Atualizacao,
            Sub(e) Console.WriteLine("Progresso: {0:0}% ({1} de {2} bytes)", e.Percentual, e.Bytes_Enviados, e.Bytes_Total)
        AddHandler Atualizacao.Processo_Concluido,
            Sub(e)
                If e.Erro Is Nothing Then
                    Console.WriteLine("Concluído, senha: " & e.Senha_Atualizacao)
                Else
                    Console.WriteLine("Erro: " & e.Erro.GetBaseException().Message)
                End If
                ' Both branches reach Set, so WaitOne returns on success and on error alike.
                Concluido.Set()
            End Sub
        IO.Directory.CreateDirectory(Pasta_Instalador)
        Atualizacao.Requisitar_Atualizacao(Pasta_Instalador)
        ' This blocks with no time limit if Processo_Concluido never fires.
        Concluido.WaitOne()
    End Sub

End Module
