Imports System.IO
Imports Npgsql
Imports Xunit

Public Class ProgramaTestes

    ''' <summary>
    ''' Relative to the test binaries, this climbs four folders and points at the program's Debug
    ''' build for net48.
    ''' </summary>
    Private Shared ReadOnly Pasta As String = AppContext.BaseDirectory & "../../../../src/bin/Debug/net48"

    ' Runs the SQL, then the program in the folder, and returns the rows of configs.
    Private Shared Function Executa(pasta As String, sql As String) As String
        Using cnx As New NpgsqlConnection("Host=localhost;Database=interlaken;Username=postgres;Password=postgres")
            cnx.Open()
            Call New NpgsqlCommand(sql, cnx).ExecuteNonQuery()
            ' MONO_IOMAP=all has Mono resolve Windows-style paths and file names
            ' case-insensitively.
            Dim info As New ProcessStartInfo("mono", pasta & "/AtualizaInterlakenNet.exe")
            info.Environment("MONO_IOMAP") = "all"
            ' Waiting for exit ensures the configs query below sees the program's writes.
            Process.Start(info).WaitForExit()
            ' Ordering by nome makes the joined result stable, and an empty table yields NULL, so
            ' ToString gives an empty string.
            Return New NpgsqlCommand("SELECT string_agg(nome || '=' || valor, ';' ORDER BY nome) FROM configs", cnx).ExecuteScalar().ToString()
        End Using
    End Function

    <Fact>
    Sub Insere()
        Assert.Equal("EQUIP_INTERLAKEN=True", Executa(Pasta, "DELETE FROM configs"))
    End Sub

    <Fact>
    Sub Atualiza()
        ' An existing False row must be updated to True, and the unrelated OUTRA row must be left
        ' unchanged.
        Assert.Equal("EQUIP_INTERLAKEN=True;OUTRA=x", Executa(Pasta, "DELETE FROM configs; INSERT INTO configs VALUES ('EQUIP_INTERLAKEN', 'False'), ('OUTRA', 'x')"))
    End Sub

    <Fact>
    Sub RegistraErro()
        Dim copia = Directory.CreateTempSubdirectory().FullName
        For Each arquivo In Directory.GetFiles(Pasta)
            ' Skipping .ini files leaves the copy without conexao_db.ini, so the program fails and
            ' logs the error.
            If Not arquivo.EndsWith(".ini") Then File.Copy(arquivo, copia & "/" & Path.GetFileName(arquivo))
        Next
        Dim log = copia & "/Log-Erros.txt"
        Executa(copia, "SELECT 1")
        Dim primeira = File.ReadAllText(log)
        Executa(copia, "SELECT 1")
        Dim tudo = File.ReadAllText(log)
        Assert.Contains("conexao_db.ini", primeira)
        ' The second run must append to the log, not overwrite it, and log the error again.
        Assert.StartsWith(primeira, tudo)
        Assert.Contains("conexao_db.ini", tudo.Substring(primeira.Length))
    End Sub

End Class
