'=======================================================================
'Apoio aos testes: banco crlibfad do .ci/run, dados gravados com parametros -----
'=======================================================================
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module BancoTeste
    Public Const CNX As String = "Host=localhost;Username=crlib;Password=crlib;Database=crlibfad"

    ' A CRFncAccessoDados configured as a caller does, with PostgreSQL's class 0.
    Public Function NovaFAD(Optional ByVal sStrConexao As String = CNX) As CRFncAccessoDados
        NovaFAD = New CRFncAccessoDados
        NovaFAD.CR_StrConexao = sStrConexao
        NovaFAD.CR_ClasseBD = 0
        NovaFAD.CR_CodEmpresa = "001"
    End Function

    ' Runs sSQL with aValores as $1, $2, ...; a Date goes in as a date column value.
    Public Function Executa(ByVal sSQL As String, ByVal ParamArray aValores() As Object) As Object
        Using oCnx As New NpgsqlConnection(CNX), oCmd As New NpgsqlCommand(sSQL, oCnx)
            For Each vValor As Object In aValores
                If TypeOf vValor Is Date Then vValor = DateOnly.FromDateTime(vValor)
                oCmd.Parameters.Add(New NpgsqlParameter With {.Value = vValor})
            Next
            oCnx.Open()
            Executa = oCmd.ExecuteScalar()
        End Using
    End Function
End Module
