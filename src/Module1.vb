' Reads database connection settings from conexao_db.ini beside the executable, then inserts or
' updates the configs row named EQUIP_INTERLAKEN so its valor is "True". Any exception is appended
' to Log-Erros.txt in the same directory instead of being rethrown.
Imports Secullum.Comum
Imports Secullum.DBA
Imports System.Text
Imports System.IO


Module Module1

    Private _sessao As Sessao


    Sub Main()
        Try
            ' CaminhoApp ends with a backslash, so file names are concatenated directly onto it.
            _sessao = New Sessao() With {.CaminhoApp = My.Application.Info.DirectoryPath & "\"}

            Dim cnxDB As New ConexaoBancoDeDados(_sessao)
            Dim dadosCon As ConexaoBancoDeDados.stuCONFIG_BANCO = cnxDB.CarregaArquivo(_sessao.CaminhoApp & "conexao_db.ini")
            _sessao.TipoBancoDeDados = dadosCon.TipoBancoDados
            _sessao.ConexaoBancoDeDados = cnxDB.RetornaStringConexao(dadosCon, False)

            Dim db As IDBConnection = Cria_Database(_sessao)
            ' The existence check decides between an UPDATE filtered by nome and an INSERT that
            ' supplies nome.
            Dim existe As Boolean = db.TemRegistros("SELECT nome FROM configs WHERE nome = 'EQUIP_INTERLAKEN'", 0)
            If existe Then
                db.Inicia_Update("configs")
                db.Insere_Where("nome", "EQUIP_INTERLAKEN", TiposCampos.Texto, "=")
            Else
                db.Inicia_Insert("configs")
                db.Insere_Campo("nome", "EQUIP_INTERLAKEN", TiposCampos.Texto)
            End If
            ' valor is set in both branches, and Atualiza runs whichever statement was started.
            db.Insere_Campo("valor", "True", TiposCampos.Texto)
            db.Atualiza()
        Catch ex As Exception
            Dim sb As New StringBuilder

            sb.Append("-"c, 30)
            sb.AppendLine()
            sb.AppendLine(Now.ToString)
            sb.AppendLine(ex.Message)
            If IsNothing(ex.InnerException) Then
                sb.AppendLine("")
            Else
                sb.AppendLine(ex.InnerException.ToString)
            End If
            sb.AppendLine(ex.Source)
            sb.AppendLine(ex.StackTrace)

            ' Append mode keeps earlier log entries, each one preceded by a 30-dash separator.
            Dim fs As New StreamWriter(My.Application.Info.DirectoryPath & "\Log-Erros.txt", True)
            fs.WriteLine(sb)
            fs.Close()
            fs.Dispose()
        End Try
    End Sub

End Module
