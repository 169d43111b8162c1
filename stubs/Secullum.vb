' Stand-in for the libraries Secullum.Comum and Secullum.DBA, over PostgreSQL.
Imports Npgsql

Namespace Comum

    Public Class Sessao
        Public Property CaminhoApp As String
        Public Property TipoBancoDeDados As String
        Public Property ConexaoBancoDeDados As String
    End Class

End Namespace

Namespace DBA

    Public Enum TiposCampos
        Texto
    End Enum

    Public Class ConexaoBancoDeDados

        Public Structure stuCONFIG_BANCO
            Public TipoBancoDados, Servidor, Banco, Usuario, Senha As String
        End Structure

        Public Sub New(sessao As Comum.Sessao)
        End Sub

        Public Function CarregaArquivo(caminho As String) As stuCONFIG_BANCO
            Dim v = IO.File.ReadAllLines(caminho).Select(Function(l) l.Split({"="c}, 2)).Where(Function(p) p.Length = 2).ToDictionary(Function(p) p(0), Function(p) p(1))
            Return New stuCONFIG_BANCO With {.TipoBancoDados = v("TIPO"), .Servidor = v("SERVIDOR"), .Banco = v("BANCO"), .Usuario = v("USUARIO"), .Senha = v("SENHA")}
        End Function

        Public Function RetornaStringConexao(dados As stuCONFIG_BANCO, opcao As Boolean) As String
            Return New NpgsqlConnectionStringBuilder With {.Host = dados.Servidor, .Database = dados.Banco, .Username = dados.Usuario, .Password = dados.Senha}.ConnectionString
        End Function

    End Class

    Public Interface IDBConnection
        Function TemRegistros(sql As String, tempoLimite As Integer) As Boolean
        Sub Inicia_Update(tabela As String)
        Sub Inicia_Insert(tabela As String)
        Sub Insere_Campo(campo As String, valor As Object, tipo As TiposCampos)
        Sub Insere_Where(campo As String, valor As Object, tipo As TiposCampos, operador As String)
        Sub Atualiza()
    End Interface

    Public Module Database
        Public Function Cria_Database(sessao As Comum.Sessao) As IDBConnection
            If sessao.TipoBancoDeDados = "PostgreSQL" Then Return New PostgreSQL(sessao.ConexaoBancoDeDados)
            Throw New NotSupportedException(sessao.TipoBancoDeDados)
        End Function
    End Module

    Public Class PostgreSQL
        Implements IDBConnection

        Private ReadOnly _conexao As String
        Private _tabela As String, _insert As Boolean, _cmd As NpgsqlCommand, _campos, _where As List(Of String)

        Public Sub New(conexao As String)
            _conexao = conexao
        End Sub

        Private Function Executa(cmd As NpgsqlCommand) As Object
            Using cnx As New NpgsqlConnection(_conexao)
                cnx.Open()
                cmd.Connection = cnx
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Function TemRegistros(sql As String, tempoLimite As Integer) As Boolean Implements IDBConnection.TemRegistros
            Return Executa(New NpgsqlCommand(sql) With {.CommandTimeout = tempoLimite}) IsNot Nothing
        End Function

        Public Sub Inicia_Update(tabela As String) Implements IDBConnection.Inicia_Update
            Inicia_Insert(tabela)
            _insert = False
        End Sub

        Public Sub Inicia_Insert(tabela As String) Implements IDBConnection.Inicia_Insert
            _tabela = tabela
            _insert = True
            _cmd = New NpgsqlCommand()
            _campos = New List(Of String)
            _where = New List(Of String)
        End Sub

        Public Sub Insere_Campo(campo As String, valor As Object, tipo As TiposCampos) Implements IDBConnection.Insere_Campo
            _campos.Add(campo)
            _cmd.Parameters.AddWithValue(campo, valor)
        End Sub

        Public Sub Insere_Where(campo As String, valor As Object, tipo As TiposCampos, operador As String) Implements IDBConnection.Insere_Where
            _where.Add(campo & " " & operador & " @w" & campo)
            _cmd.Parameters.AddWithValue("w" & campo, valor)
        End Sub

        Public Sub Atualiza() Implements IDBConnection.Atualiza
            _cmd.CommandText = If(_insert, "INSERT INTO " & _tabela & " (" & String.Join(", ", _campos) & ") VALUES (@" & String.Join(", @", _campos) & ")",
                "UPDATE " & _tabela & " SET " & String.Join(", ", _campos.Select(Function(c) c & " = @" & c)) & If(_where.Count > 0, " WHERE " & String.Join(" AND ", _where), ""))
            Executa(_cmd)
        End Sub

    End Class

End Namespace
