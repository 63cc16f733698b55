'=======================================================================
'Testes das funcoes publicas de CRFncAccessoDados no PostgreSQL -----
'=======================================================================
Public Class CRFncAccessoDadosTestes
    '----- Conexao: erros de configuracao e abertura unica -----
    <Fact>
    Public Sub Conexao_SemStringOuClasseFalhaEAbreUmaVez()
        Dim sParam As String = ""
        Dim oFAD As New CRFncAccessoDados
        oFAD.CR_ClasseBD = 0
        ' With no connection string set, the first call fails and reports -1001, error type 2,
        ' from connection opening.
        Assert.False(oFAD.CR_fGetUFSindicato("S1", sParam))
        Assert.Equal({-1001, 2S, "Abertura da Conexão"}, {oFAD.CR_CodErro, oFAD.CR_TipoErro, oFAD.CR_OndeOcorreu})
        oFAD = New CRFncAccessoDados
        oFAD.CR_StrConexao = CNX
        ' A string with no class ever set on this second instance gives -1002 from the same place.
        Assert.False(oFAD.CR_fGetUFSindicato("S1", sParam))
        Assert.Equal({-1002, 2S, "Abertura da Conexão"}, {oFAD.CR_CodErro, oFAD.CR_TipoErro, oFAD.CR_OndeOcorreu})
        Using oAberta As CRFncAccessoDados = NovaFAD()
            Assert.True(oAberta.CR_fGetUFSindicato("S1", sParam))
            ' Blanking the string after a successful call still leaves the next call working, so
            ' the connection opened by the first call stays in use.
            oAberta.CR_StrConexao = ""
            Assert.True(oAberta.CR_fGetUFSindicato("S1", sParam))
        End Using
    End Sub

    <Fact>
    Public Sub ParametrosSistema_LeGlobalEmpresaEFilial()
        ' Each test clears the tables it fills, and parallel runs are off, because every test
        ' shares one database.
        Executa("DELETE FROM PARAMETRO_GLOBAL; DELETE FROM PARAMETRO_EMPRESA; DELETE FROM PARAMETRO_FILIAL")
        Executa("INSERT INTO PARAMETRO_GLOBAL VALUES ($1, $2)", 3S, " G ")
        ' The apostrophe in D'AGUA checks that the code value is quoted so that the generated SQL
        ' stays valid.
        Executa("INSERT INTO PARAMETRO_EMPRESA VALUES ($1, $2, $3)", "D'AGUA", 3S, "E")
        Executa("INSERT INTO PARAMETRO_FILIAL VALUES ($1, $2, $3, $4)", "D'AGUA", 2S, 3S, "F")
        Dim sParam As String = ""
        Using oFAD As CRFncAccessoDados = NovaFAD()
            ' Type 0 reads PARAMETRO_GLOBAL by number. The stored " G " is expected back trimmed.
            Assert.True(oFAD.CR_fGetParametrosSistema(0, "", 0, 3, sParam))
            Assert.Equal("G", sParam)
            Assert.True(oFAD.CR_fGetParametrosSistema(crEnumFAD_TipoGEF.cr1GEFEmpresa, "D'AGUA", 0, 3, sParam))
            Assert.Equal("E", sParam)
            ' CR_fGetParamGEF is expected to read the same parameters. Branch 2 of D'AGUA holds F.
            Assert.True(oFAD.CR_fGetParamGEF(crEnumFAD_TipoGEF.cr2GEFFilial, "D'AGUA", 2, 3, sParam))
            Assert.Equal("F", sParam)
            ' Branch 1 has no row, but the call still succeeds. sParam comes back empty instead of
            ' keeping the earlier F.
            Assert.True(oFAD.CR_fGetParametrosSistema(crEnumFAD_TipoGEF.cr2GEFFilial, "D'AGUA", 1, 3, sParam))
            Assert.Equal("", sParam)
        End Using
    End Sub

    <Fact>
    Public Sub OpcaoModulo_LeValorPeloTipo()
        Executa("DELETE FROM SIS_OPCAO_MODULO")
        ' The third column gives the option type: 0 text, 1 integer, 2 decimal, 3 date. Each value
        ' sits in its own column, and option 2 is an integer option whose value is NULL.
        Executa("INSERT INTO SIS_OPCAO_MODULO VALUES (1, 1, 0, $1, NULL, NULL, NULL), (1, 2, 1, NULL, NULL, NULL, NULL)," &
                " (1, 3, 1, NULL, $2, NULL, NULL), (1, 4, 2, NULL, NULL, $3, NULL), (1, 5, 3, NULL, NULL, NULL, $4)",
                " txt ", 42, 12.5D, #2024-01-15#)
        Dim sParam As String = ""
        Using oFAD As CRFncAccessoDados = NovaFAD()
            ' A NULL integer gives "0". "12,50" and "15/01/2024" are two decimals and
            ' day/month/year as a comma-decimal culture writes them.
            Dim aEsperados() As String = {"txt", "0", "42", "12,50", "15/01/2024"}
            For nOpcao As Short = 1 To 5
                Assert.True(oFAD.CR_fGetOpcaoModulo(1, nOpcao, sParam))
                Assert.Equal(aEsperados(nOpcao - 1), sParam)
            Next
        End Using
    End Sub

    '----- Faixas da empresa 001 vigentes em 01/01/2024 e da 000 -----
    Private Sub GravaFaixas()
        Executa("DELETE FROM TABELA_FAIXA")
        ' Company 001 gets four INSS bands and company 000 one IRRF band, all in force from
        ' 01/01/2024. The traces below show band 2 adding 10, band 3 deducting 1000 and band 4
        ' capping at 300.
        Executa("INSERT INTO TABELA_FAIXA VALUES ('001', 'INSS', $1, 1, 1000, 5, 100, 0, 0, 9999)," &
                " ('001', 'INSS', $1, 2, 3000, 8, 100, 10, 0, 9999), ('001', 'INSS', $1, 3, 5000, 10, 100, 0, 1000, 9999)," &
                " ('001', 'INSS', $1, 4, 9000, 10, 100, 0, 0, 300), ('000', 'IRRF', $1, 1, 5000, 7.5, 100, 0, 0, 9999)", #2024-01-01#)
    End Sub

    <Fact>
    Public Sub EnquadraValor_CalculaPelaFaixaDoLimite()
        GravaFaixas()
        Dim rValor As Double
        Using oFAD As CRFncAccessoDados = NovaFAD()
            ' The second value, 3000, falls in band 2 (limit 3000, 8%). 3000 × 8 / 100 = 240, and
            ' that band's 10 makes 250.
            Assert.True(oFAD.CR_fEnquadraValor(3000, 3000, 0, "15/03/2024", "INSS", rValor))
            Assert.Equal(250, rValor)
        End Using
    End Sub

    <Fact>
    Public Sub EnquadraValor_AplicaDeducaoTetoEVigencia()
        GravaFaixas()
        Dim rValor As Double
        Using oFAD As CRFncAccessoDados = NovaFAD()
            ' 3001 passes band 2's limit, so band 3 applies. 10% of 3000 is 300, and taking its
            ' 1000 deduction leaves a negative amount, which comes back as 0.
            Assert.True(oFAD.CR_fEnquadraValor(3000, 3001, 0, "15/03/2024", "INSS", rValor))
            Assert.Equal(0, rValor)
            ' 8000 falls in band 4. 10% of 8000 is 800, held to that band's ceiling of 300.
            Assert.True(oFAD.CR_fEnquadraValor(8000, 8000, 0, "15/03/2024", "INSS", rValor))
            Assert.Equal(300, rValor)
            ' With the third argument 1, only rows dated on the given day count. 01/01/2024 finds
            ' them; 15/03/2024 finds none and fails with 224.
            Assert.True(oFAD.CR_fEnquadraValor(3000, 3000, 1, "01/01/2024", "INSS", rValor))
            Assert.Equal(250, rValor)
            Assert.False(oFAD.CR_fEnquadraValor(3000, 3000, 1, "15/03/2024", "INSS", rValor))
            Assert.Equal(224, oFAD.CR_CodErro)
        End Using
    End Sub

    <Fact>
    Public Sub EnquadraValor_UsaEmpresa000OuFalhaComCodigo()
        GravaFaixas()
        Dim rValor As Double
        Using oFAD As CRFncAccessoDados = NovaFAD()
            ' Company 001 has no IRRF rows, so company 000's band is used: 3000 × 7.5 / 100 = 225.
            Assert.True(oFAD.CR_fEnquadraValor(3000, 3000, 0, "15/03/2024", "IRRF", rValor))
            Assert.Equal(225, rValor)
            ' No company has FGTS rows, which gives error 224, type 1, with the table named in the
            ' location.
            Assert.False(oFAD.CR_fEnquadraValor(3000, 3000, 0, "15/03/2024", "FGTS", rValor))
            Assert.Equal({224, 1S, "EnquadraValor: Tabela FGTS"}, {oFAD.CR_CodErro, oFAD.CR_TipoErro, oFAD.CR_OndeOcorreu})
            ' An impossible date gives 22, and an empty table name gives 120.
            Assert.False(oFAD.CR_fEnquadraValor(3000, 3000, 0, "32/13/2024", "INSS", rValor))
            Assert.Equal(22, oFAD.CR_CodErro)
            Assert.False(oFAD.CR_fEnquadraValor(3000, 3000, 0, "15/03/2024", "", rValor))
            Assert.Equal(120, oFAD.CR_CodErro)
            ' As company 000 there is nowhere further to look, and FGTS still fails with 224.
            oFAD.CR_CodEmpresa = "000"
            Assert.False(oFAD.CR_fEnquadraValor(3000, 3000, 0, "15/03/2024", "FGTS", rValor))
            Assert.Equal(224, oFAD.CR_CodErro)
        End Using
    End Sub

    <Fact>
    Public Sub EnquadraValorPerc_DevolveFatorDaFaixa()
        GravaFaixas()
        Dim rValor As Double
        Using oFAD As CRFncAccessoDados = NovaFAD()
            ' The percent variant returns the chosen band's factor. 3001 selects band 3, whose
            ' percent is 10.
            Assert.True(oFAD.CR_fEnquadraValorPerc(3000, 3001, 0, "15/03/2024", "INSS", rValor))
            Assert.Equal(10, rValor)
            oFAD.CR_CodEmpresa = "000"
            Assert.False(oFAD.CR_fEnquadraValorPerc(3000, 3000, 0, "15/03/2024", "FGTS", rValor))
            Assert.Equal(224, oFAD.CR_CodErro)
        End Using
    End Sub

    <Fact>
    Public Sub AgrupMatricula_LeDoTipoDePessoa()
        Executa("DELETE FROM TIPO_PESSOA")
        Executa("INSERT INTO TIPO_PESSOA VALUES ($1, $2)", "F", "A")
        Dim sRetorno As String = ""
        Using oFAD As CRFncAccessoDados = NovaFAD()
            Assert.True(oFAD.CR_fGetAgrupMatricula("F", sRetorno))
            Assert.Equal("A", sRetorno)
            ' An unknown person type succeeds with an empty result.
            Assert.True(oFAD.CR_fGetAgrupMatricula("Z", sRetorno))
            Assert.Equal("", sRetorno)
        End Using
    End Sub

    <Fact>
    Public Sub NroValesRef_LeValor1PeloHorarioDaEmpresa()
        Executa("DELETE FROM EMPRESA_DESCRITOR; DELETE FROM RGL_HORARIO; DELETE FROM RGL_HORARIO_VALE")
        Executa("INSERT INTO EMPRESA_DESCRITOR VALUES ($1, $2)", "001", "H01")
        Executa("INSERT INTO RGL_HORARIO VALUES ($1, $2, $3)", "H01", "G1", "HOR1")
        Executa("INSERT INTO RGL_HORARIO_VALE VALUES ($1, $2, $3, $4)", "H01", "G1", 3S, 22S)
        Dim rValor As Double
        Using oFAD As CRFncAccessoDados = NovaFAD()
            ' HOR1 is reached through company 001's descriptor H01 and group G1. Reference 3 with
            ' value 1 returns the stored 22.
            Assert.True(oFAD.CR_fGetNroValesRef("HOR1", 3, 1, rValor))
            Assert.Equal(22, rValor)
            ' Asking for value 2 of the same reference gives 0 instead of 22.
            Assert.True(oFAD.CR_fGetNroValesRef("HOR1", 3, 2, rValor))
            Assert.Equal(0, rValor)
        End Using
    End Sub

    <Fact>
    Public Sub AvosAfastamento_PerdeAvoComMenosDe15DiasTrabalhados()
        Executa("DELETE FROM HIST_AFASTAMENTO; DELETE FROM TIPO_AFASTAMENTO")
        Executa("INSERT INTO TIPO_AFASTAMENTO VALUES ('01', 2), ('04', 3)")
        ' Person 7 is away 1–16 April and 1–15 June 2001 (type 01). Person 8 is away 1–20 April
        ' 2001 and person 9 1–20 April 2004 (type 04). Person 10 is away from 20/11/2001 with no
        ' end.
        Executa("INSERT INTO HIST_AFASTAMENTO VALUES (7, '01', $1, $2), (7, '01', $3, $4), (8, '04', $1, $5)," &
                " (9, '04', $6, $7), (10, '01', $8, NULL)", #2001-04-01#, #2001-04-16#, #2001-06-01#, #2001-06-15#,
                #2001-04-20#, #2004-04-01#, #2004-04-20#, #2001-11-20#)
        Dim nPerdidos, nLicMat As Short
        Using oFAD As CRFncAccessoDados = NovaFAD()
            ' April leaves 14 days worked, under 15, so one avo is lost. June leaves 15 and keeps
            ' its avo.
            Assert.True(oFAD.CR_fAvosAfastamento(7, "01/01/2001", "31/12/2001", nPerdidos, nLicMat))
            Assert.Equal({1S, 0S}, {nPerdidos, nLicMat})
            ' Type 04 loses April, with 10 days worked, and also counts it in the second output.
            Assert.True(oFAD.CR_fAvosAfastamento(8, "01/01/2001", "31/12/2001", nPerdidos, nLicMat))
            Assert.Equal({1S, 1S}, {nPerdidos, nLicMat})
            ' The same type 04 absence in 2004 is expected to cost nothing in either output.
            Assert.True(oFAD.CR_fAvosAfastamento(9, "01/01/2004", "31/12/2004", nPerdidos, nLicMat))
            Assert.Equal({0S, 0S}, {nPerdidos, nLicMat})
            ' The open-ended absence over this period is expected to give one lost avo and nothing
            ' in the second output.
            Assert.True(oFAD.CR_fAvosAfastamento(10, "01/01/2001", "30/06/2002", nPerdidos, nLicMat))
            Assert.Equal({1S, 0S}, {nPerdidos, nLicMat})
        End Using
    End Sub

    <Fact>
    Public Sub UFFilial_LeEstadoDaFilial()
        Executa("DELETE FROM FILIAL")
        Executa("INSERT INTO FILIAL VALUES ($1, $2, $3)", "001", 1S, "SP")
        Dim sRetorno As String = ""
        Using oFAD As CRFncAccessoDados = NovaFAD()
            ' Branch 1 of company 001 is in SP. Branch 2 has no row and gives an empty UF with
            ' success.
            Assert.True(oFAD.CR_fGetUFFilial("001", 1, sRetorno))
            Assert.Equal("SP", sRetorno)
            Assert.True(oFAD.CR_fGetUFFilial("001", 2, sRetorno))
            Assert.Equal("", sRetorno)
        End Using
    End Sub

    <Fact>
    Public Sub UFSindicato_LeEstadoDoSindicato()
        Executa("DELETE FROM SINDICATO")
        Executa("INSERT INTO SINDICATO VALUES ($1, $2)", "S1", "RJ")
        Dim sRetorno As String = ""
        Using oFAD As CRFncAccessoDados = NovaFAD()
            Assert.True(oFAD.CR_fGetUFSindicato("S1", sRetorno))
            Assert.Equal("RJ", sRetorno)
            ' An unknown union succeeds with an empty result.
            Assert.True(oFAD.CR_fGetUFSindicato("S2", sRetorno))
            Assert.Equal("", sRetorno)
        End Using
    End Sub

    <Fact>
    Public Sub FolhaRubDef_LeTipoDaEmpresa000()
        Executa("DELETE FROM TIPOFOLHA_RUBRICA")
        Executa("INSERT INTO TIPOFOLHA_RUBRICA VALUES ('001', 10, 'X'), ('000', 10, 'M')")
        Dim sRetorno As String = ""
        Using oFAD As CRFncAccessoDados = NovaFAD()
            ' The instance is on company 001, yet only company 000's row (M) is returned; 001's X
            ' never comes back.
            Assert.True(oFAD.CR_fGetFolhaRubDef(10, "", sRetorno))
            Assert.Equal("M", sRetorno)
            Assert.True(oFAD.CR_fGetFolhaRubDef(10, "M", sRetorno))
            Assert.Equal("M", sRetorno)
            ' A second argument that differs from company 000's type gives an empty result, still
            ' with success.
            Assert.True(oFAD.CR_fGetFolhaRubDef(10, "X", sRetorno))
            Assert.Equal("", sRetorno)
        End Using
    End Sub

    '----- Lancamentos da pessoa 5 na rubrica 100; so o de marco tem ficha (8 horas por dia) -----
    Private Sub GravaMovimentos()
        Executa("DELETE FROM MOVIMENTO; DELETE FROM FICHAFINANC_HEADER")
        ' Person 5 has rubric 100 in March 2024 (reference 16, value 500), February (44, 300) and
        ' November 2023 (8, 1000). The rubric 101 row and the person 6 row must stay out of every
        ' sum.
        Executa("INSERT INTO MOVIMENTO VALUES (5, $1, $1, 'N', $2, 100, 16, 500), (5, $3, $3, 'N', $4, 100, 44, 300)," &
                " (5, $5, $5, 'N', $6, 100, 8, 1000), (5, $1, $1, 'N', $2, 101, 1, 1), (6, $1, $1, 'N', $2, 100, 1, 1)",
                #2024-03-01#, #2024-03-10#, #2024-02-01#, #2024-02-10#, #2023-11-01#, #2023-11-10#)
        Executa("INSERT INTO FICHAFINANC_HEADER VALUES (5, $1, $1, 'N', 8)", #2024-03-01#)
    End Sub

    <Fact>
    Public Sub BuscaRubAcum_SomaValoresDaJanela()
        GravaMovimentos()
        Dim rRetorno As Double = 0
        Using oFAD As CRFncAccessoDados = NovaFAD()
            ' Three months back from March 2024 covers January to March, so the values sum to 500
            ' + 300 = 800, with November outside.
            Assert.True(oFAD.CR_fBuscaRubAcum(5, 3, 1, 100, 0, "", "15/03/2024", rRetorno))
            Assert.Equal(800, rRetorno)
        End Using
    End Sub

    <Fact>
    Public Sub BuscaRubAcum_SomaReferenciasEmHorasOuDias()
        GravaMovimentos()
        Dim rRetorno As Double
        Using oFAD As CRFncAccessoDados = NovaFAD()
            ' rRetorno is set before each call because the method reads it on entry, as the 220
            ' below shows.
            rRetorno = 0
            ' Mode 0 sums references instead of values: 16 + 44 = 60.
            Assert.True(oFAD.CR_fBuscaRubAcum(5, 3, 0, 100, 0, "", "15/03/2024", rRetorno))
            Assert.Equal(60, rRetorno)
            ' 16 / 8 = 2,00 with the header; 44 / (220 / 30) = 6,00 without it.
            rRetorno = 220
            Assert.True(oFAD.CR_fBuscaRubAcum(5, 3, 0, 100, 1, "", "15/03/2024", rRetorno))
            Assert.Equal(8, rRetorno)
            rRetorno = 0
            ' A date after "@" moves the window start to 01/11/2023, adding November's 1000: 500 +
            ' 300 + 1000 = 1800.
            Assert.True(oFAD.CR_fBuscaRubAcum(5, 3, 1, 100, 0, "@01/11/2023", "15/03/2024", rRetorno))
            Assert.Equal(1800, rRetorno)
        End Using
    End Sub

    <Fact>
    Public Sub BuscaRubAcum_RecusaPessoaZeroEDataInvalida()
        Dim rRetorno As Double
        Using oFAD As CRFncAccessoDados = NovaFAD()
            ' Person 0 is refused with 24, and an impossible date with 22.
            Assert.False(oFAD.CR_fBuscaRubAcum(0, 3, 1, 100, 0, "", "15/03/2024", rRetorno))
            Assert.Equal(24, oFAD.CR_CodErro)
            Assert.False(oFAD.CR_fBuscaRubAcum(5, 3, 1, 100, 0, "", "32/13/2024", rRetorno))
            Assert.Equal(22, oFAD.CR_CodErro)
        End Using
    End Sub

    <Fact>
    Public Sub PerfisUsuario_ListaPerfis()
        Executa("DELETE FROM SIS_USUARIO_PERFIL")
        Executa("INSERT INTO SIS_USUARIO_PERFIL VALUES ($1, 'A'), ($1, 'B')", "u1")
        Dim sRetorno As String = ""
        Using oFAD As CRFncAccessoDados = NovaFAD()
            Assert.True(oFAD.CR_fGetPerfisUsuario("u1", sRetorno))
            ' Each profile is wrapped in $[ ] and the profiles are joined by commas.
            Assert.Equal("$[A],$[B]", sRetorno)
            ' A user with no profiles gets an empty string and success.
            Assert.True(oFAD.CR_fGetPerfisUsuario("u2", sRetorno))
            Assert.Equal("", sRetorno)
        End Using
    End Sub

    <Fact>
    Public Sub CadastroVazio_DizSeHaEmpresa()
        Executa("DELETE FROM EMPRESA")
        Using oFAD As CRFncAccessoDados = NovaFAD()
            Assert.True(oFAD.CR_fCadastroVazio())
            Executa("INSERT INTO EMPRESA VALUES ($1)", "001")
            ' A row added through another connection is seen by the same instance, so each call
            ' queries afresh.
            Assert.False(oFAD.CR_fCadastroVazio())
        End Using
    End Sub

    <Fact>
    Public Sub Dispose_FechaAConexaoNoServidor()
        Dim sContagem As String = "SELECT count(*) FROM pg_stat_activity WHERE application_name = 'crlibdispose'"
        Dim oFAD As CRFncAccessoDados = NovaFAD(CNX & ";Application Name=crlibdispose")
        oFAD.CR_fCadastroVazio()
        ' The first call opened exactly one server session. count(*) comes back as a Long, hence
        ' 1L.
        Assert.Equal(1L, Executa(sContagem))
        ' Dispose is expected to end the server session. Connection.Open turns pooling off, so
        ' closing does more than hand the connection back to a pool.
        oFAD.Dispose()
        ' The server ends the session a moment after the client leaves.
        For nTentativa As Integer = 1 To 50
            If Executa(sContagem) = 0 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' After at most 50 waits of 100 ms, no session with this application name may remain.
        Assert.Equal(0L, Executa(sContagem))
    End Sub
End Class
