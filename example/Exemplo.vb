'=======================================================================
'Exemplo: Exemplo.exe <string de conexao> <codigo da empresa>
'=======================================================================
Module Exemplo
    Sub Main(ByVal args As String())
        Dim oFAD As New CRFncAccessoDados
        Dim sParam As String = ""

        ' args(0) must be an Npgsql connection string, because the ADODB Connection opens it
        ' through NpgsqlConnectionStringBuilder.
        oFAD.CR_StrConexao = args(0)
        oFAD.CR_ClasseBD = 0
        oFAD.CR_CodEmpresa = args(1)

        Console.WriteLine("Cadastro vazio: " & oFAD.CR_fCadastroVazio())
        ' Type 0 reads global parameter 1. On False, the CR_ error properties say why.
        If oFAD.CR_fGetParametrosSistema(0, args(1), 0, 1, sParam) Then
            Console.WriteLine("Parametro global 1: " & sParam)
        Else
            Console.WriteLine("Erro " & oFAD.CR_CodErro & " (tipo " & oFAD.CR_TipoErro & ") em " &
                              oFAD.CR_OndeOcorreu & ": " & oFAD.CR_MsgErro)
        End If
        oFAD.Dispose()
    End Sub
End Module
