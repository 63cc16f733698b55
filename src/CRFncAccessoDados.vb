' Runs lookups over parameter, option, bracket, absence, movement and profile tables through one
' ADO connection that is opened on first use and kept for the object's lifetime. Callers must set
' the connection string and the database class through the write-only properties before any
' lookup, and for three lookups also the company code. Each lookup other than CR_fGetWSID goes
' through fMakeConexao. Each builds its SQL by concatenation, with text quote-escaped by fSQLTexto
' and dates formatted for the database by oDll. Each returns a Boolean status and passes its value
' back through a ByRef argument. Failures are recorded in the shared mCodErro, mMsgErro, mTipoErro
' and mOndeOcorreu fields, which callers read through the read-only CR_ error properties.
' Disposing the object closes the connection for good.
Option Explicit On

Imports VBLibrary.VB6Math
Imports VBLibrary.VB6Globals
Imports VBLibrary.VB6Strings
Imports VBLibrary.VB6VariantMethods
Imports VBLibrary.VB6DataTypes
Imports VBLibrary.VB6Methods
Imports VBLibrary.VB6FileSystem
Imports VBLibrary.VB6TextBoxScripts
Imports VBLibrary.VB6Date
Imports VBLibrary.VB6MDI
Imports VBLibrary.VB6Functions
Imports VBLibrary.VB6Clipboard

''' <summary>
''' The ProgId names the class CRLibFAD77.CRFncAccessoDados for COM clients, and the second
''' attribute repeats the same identifier.
''' </summary>
<System.Runtime.InteropServices.ProgId("CRLibFAD77.CRFncAccessoDados"), _
VBLibrary.VB6ObjectAttribute("CRLibFAD77.CRFncAccessoDados")> _
Public Class CRFncAccessoDados
    Implements IDisposable
    '============Chave Primaria da Empresa ==================
    Public WriteOnly Property CR_CodEmpresa() As String
        Set(ByVal Value As String)
            ' The trimmed company key is used implicitly by CR_fEnquadraValor,
            ' CR_fEnquadraValorPerc and CR_fGetNroValesRef. The other lookups take the company as
            ' an argument instead, or fix it.
            mCodEmpresa = Trim(Value)
        End Set
    End Property
    '============ Parametros  =================
    Dim mCodEmpresa As String = ""
    '============ Parametros do Banco de Dados =================
    Public WriteOnly Property CR_ClasseBD() As Short
        Set(ByVal Value As Short)
            ' Must be set before the first lookup, because fMakeConexao refuses to connect while
            ' it is still -1. It decides the cursor location and the Oracle session statement only
            ' when the connection is first opened. It is also passed to every date-formatting
            ' call, so changing it later alters date literals without reconfiguring the open
            ' connection.
            mClasseBD = Value
        End Set
    End Property
    '====================================================================
    Public WriteOnly Property CR_StrConexao() As String
        Set(ByVal Value As String)
            ' Read only by fMakeConexao, where an empty value fails with code -1001. Once the
            ' connection is open, assigning a new string has no effect, because mConectado
            ' short-circuits every later connect.
            mStrCnx = Trim(Value)
        End Set
    End Property
    '====================================================================
    '============Imformacoes de Erro ===========================
    Public ReadOnly Property CR_CodErro() As Integer
        Get
            ' Nothing in the class resets the error fields after a success, so this holds the code
            ' of the most recent recorded failure, which may come from an earlier call. The codes
            ' set here are ADO or runtime error numbers plus the class's own -1001, -1002, 22, 24,
            ' 120 and 224.
            CR_CodErro = mCodErro
        End Get
    End Property
    '====================================================================
    Public ReadOnly Property CR_MsgErro() As String
        Get
            CR_MsgErro = mMsgErro
        End Get
    End Property

    ''' <summary>
    ''' Every error handler assigns 0. The input and table checks in CR_fEnquadraValor,
    ''' CR_fEnquadraValorPerc and CR_fBuscaRubAcum assign 1. The missing connection string or
    ''' database class in fMakeConexao assigns 2.
    ''' </summary>
    Public ReadOnly Property CR_TipoErro() As Short
        Get
            CR_TipoErro = mTipoErro
        End Get
    End Property
    '====================================================================
    '====================================================================
    Public ReadOnly Property CR_OndeOcorreu() As String
        Get
            ' fMakeConexao overwrites this with its connection label on every call, even when
            ' already connected. The lookups write their own name inside their error handler, and
            ' the two bracket functions also write theirs right after connecting.
            CR_OndeOcorreu = mOndeOcorreu
        End Get
    End Property
    '====================================================================
    '========= DECLARACOES DE CONTROLE DA CONEXAO ===============
    Dim oDll As New CRLib80.CRBiblioteca
    ''' <summary>
    ''' Single connection shared by all lookups; it is opened lazily by fMakeConexao and closed only
    ''' in Class_Terminate_VB6.
    ''' </summary>
    Dim mCnx As New ADODB.Connection
    ''' <summary>
    ''' Becomes True only after the open and, for class 1, the session date statement have both
    ''' succeeded. Once True, fMakeConexao relies on it without rechecking the connection state.
    ''' </summary>
    Dim mConectado As Boolean = False
    Dim mStrCnx As String = ""
    ''' <summary>
    ''' -1 marks the database class as not yet set.
    ''' </summary>
    Dim mClasseBD As Short = -1
    '============== Pega Numero de erro do Controle VB    ===================
    Dim mCodErro As Integer
    '============== Pega a Descricao do Erro do Controle VB ================
    Dim mMsgErro As String = ""
    '============== Indica o Tipo de Erro (=0 Erro Nao classificado  ========
    '                                    =1 Alerta
    '                                    =2 Consistencia (usuario)
    '                               )   =3 Aviso
    '                                    =4 Informacao    
    Dim mTipoErro As Short
    '============== Indica onde ocorreu o erro =========================
    Dim mOndeOcorreu As String = ""
    '=======================================================================
       'Retorna Valor de um Parametro do Sistema de Folha -----
    '=======================================================================
    Public Function CR_fGetParamGEF(ByVal pTipo As Short, _
                                  ByVal pCodEmpresa As String, _
                                  ByVal pNroFilial As Short, _
                                  ByVal pNroParam As Short, _
                                  ByRef rParam As String) As Boolean

        ' Errors in the delegation are skipped, so any failure leaves the default False result.
        On Error Resume Next

        ' Same lookup as CR_fGetParametrosSistema. The Short pTipo is converted to the enum
        ' parameter, so 0 reads globals and the enum's company and branch values select the other
        ' two tables.
        CR_fGetParamGEF = CR_fGetParametrosSistema(pTipo, pCodEmpresa, pNroFilial, pNroParam, rParam)

    End Function
    '=======================================================================
    'Retorna valor de um Parametro de Globais/Empresas/Filiais -----
    '=======================================================================
    Public Function CR_fGetParametrosSistema(ByVal pTipo As crEnumFAD_TipoGEF,
                                             ByVal pCodEmpresa As String,
                                             ByVal pNroFilial As Short,
                                             ByVal pNroParam As Short,
                                             ByRef rParam As String) As Boolean

        On Error GoTo Err_Rtn
        Dim sSQL As String = ""
        Dim rsTmp As ADODB.Recordset

        CR_fGetParametrosSistema = False
        ' Cleared up front so a missing row returns True with an empty string; only a False result
        ' signals a failure.
        rParam = ""

        '-------  Faz Conexao com o Banco de Dados  ----------
        If fMakeConexao() Then

            ' Type 0 reads the global table by sequence number alone, ignoring pCodEmpresa and
            ' pNroFilial.
            If pTipo = 0 Then
                sSQL = "SELECT * FROM PARAMETRO_GLOBAL" & _
                       " WHERE parGloNroSequencial=" & pNroParam
                ' Only the first row of the result is read.
                rsTmp = mCnx.Execute(sSQL, , 0)
                If Not rsTmp.EOF Then
                    ' Concatenating with "" turns a Null column into an empty string before Trim.
                    rParam = Trim("" & rsTmp.Fields("parGloConteudoParam").Value)
                End If

            ElseIf pTipo = crEnumFAD_TipoGEF.cr1GEFEmpresa Then
                ' Company parameters ignore pNroFilial; the company code is quote-escaped by
                ' fSQLTexto.
                sSQL = "SELECT * FROM PARAMETRO_EMPRESA" & _
                       " WHERE parEmpCodEmpresa = '" & fSQLTexto(pCodEmpresa) & "'"
                sSQL = sSQL & _
                       " AND parEmpNroSequencial=" & pNroParam
                rsTmp = mCnx.Execute(sSQL, , 0)
                If Not rsTmp.EOF Then
                    rParam = Trim("" & rsTmp.Fields("parEmpConteudoParam").Value)
                End If

            ElseIf pTipo = crEnumFAD_TipoGEF.cr2GEFFilial Then
                ' Branch parameters need the company, the branch number and the sequence number
                ' all to match.
                sSQL = "SELECT * FROM PARAMETRO_FILIAL" & _
                       " WHERE parFilCodEmpresa = '" & fSQLTexto(pCodEmpresa) & "'"
                sSQL = sSQL & _
                       " AND parFilNroFilial = " & pNroFilial
                sSQL = sSQL & _
                       " AND parFilNroSequencial=" & pNroParam
                rsTmp = mCnx.Execute(sSQL, , 0)
                If Not rsTmp.EOF Then
                    rParam = Trim("" & rsTmp.Fields("parFilConteudoParam").Value)
                End If

            End If
            ' Reached for any pTipo once connected, so a value matching no branch runs no query
            ' and still returns True with an empty rParam.
            CR_fGetParametrosSistema = True
        End If

Exit_Proc:
        ' rsTmp is still Nothing when the connection failed or no query ran, hence the guard.
        If Not rsTmp Is Nothing Then rsTmp.Close()
        rsTmp = Nothing

        Exit Function

Err_Rtn:
        ' Records the runtime error for the caller. A failure during the query returns False,
        ' since the True assignment is never reached.
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = 0
        mOndeOcorreu = "CR_fGetParametrosSistema"
        Resume Exit_Proc

    End Function
    '=======================================================================
    '=======================================================================
    Public Function CR_fGetWSID(ByVal pEstacao As String, ByRef pWSID As Short) As Boolean

        On Error GoTo Err_Rtn

        CR_fGetWSID = True

Exit_Proc:
        Exit Function

Err_Rtn:
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = 0
        Resume Exit_Proc
    End Function
    '=======================================================================
    'Retorna Valor de uma Opção do Menu -------
    '=======================================================================
    Public Function CR_fGetOpcaoModulo(ByVal pModulo As Short, _
                                       ByVal pNroParam As Short, _
                                       ByRef rParam As String) As Boolean

        On Error GoTo Err_Rtn
        Dim sSQL As String = ""
        Dim rsTmp As ADODB.Recordset

        CR_fGetOpcaoModulo = False
        rParam = ""

        '-------  Faz Conexao com o Banco de Dados  ----------
        If fMakeConexao() Then

            ' One option row is addressed by module number and option number, and only the first
            ' match is read.
            sSQL = "SELECT * FROM SIS_OPCAO_MODULO"
            sSQL = sSQL & _
                   " WHERE cfgNroModulo=" & pModulo
            sSQL = sSQL & _
                   " AND cfgNroOpcao=" & pNroParam
            rsTmp = mCnx.Execute(sSQL, , 0)
            If Not rsTmp.EOF Then
                ' cfgTipo chooses the value column: 0 text, 1 integer, 2 decimal, 3 date. Any
                ' other type, or a missing row, leaves rParam empty but still returns True.
                Select Case rsTmp.Fields("cfgTipo").Value
                    Case 0
                        rParam = Trim("" & rsTmp.Fields("cfgValorString").Value)
                    Case 1
                        ' A Null numeric value becomes "0", so callers converting the text to a
                        ' number get "0" instead of an empty string for these types.
                        If IsNull6(rsTmp.Fields("cfgValorInt").Value) Then
                            rParam = "0"
                        Else
                            rParam = rsTmp.Fields("cfgValorInt").Value
                        End If
                    Case 2
                        If IsNull6(rsTmp.Fields("cfgValorDec").Value) Then
                            rParam = "0"
                        Else
                            ' The decimal value is converted implicitly to text, so its decimal
                            ' separator follows the current culture.
                            rParam = rsTmp.Fields("cfgValorDec").Value
                        End If
                    Case 3
                        rParam = ""
                        ' A Null date leaves rParam empty instead of "0", unlike the two numeric
                        ' types.
                        If Not IsDBNull(rsTmp.Fields("cfgValorData").Value) Then
                            rParam = "" & rsTmp.Fields("cfgValorData").Value
                        End If
                End Select

            End If
            CR_fGetOpcaoModulo = True
        End If

Exit_Proc:
        If Not rsTmp Is Nothing Then rsTmp.Close()
        rsTmp = Nothing

        Exit Function

Err_Rtn:
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = 0
        mOndeOcorreu = "CR_fGetOpcaoModulo"
        Resume Exit_Proc

    End Function
    '====================================================================
    '------ ROTINA QUE ABRE A CONEXAO COM O BANCO DE DADOS ------
    '====================================================================
    Private Function fMakeConexao() As Boolean

        On Error GoTo Err_Rtn

        fMakeConexao = False
        ' Set before the checks so a missing-setup failure also reports this label.
        mOndeOcorreu = "Abertura da Conexão"

        ' Fast path taken by every call after the first successful connect.
        If mConectado Then
            fMakeConexao = True
            Exit Function
        End If

        '-------  Verifica se foi informada a string de conexao  ----------
        If mStrCnx = "" Then
            ' Setup errors are reported only through the fields, with type 2 and no runtime error;
            ' the function simply returns False.
            mCodErro = -1001
            mTipoErro = 2
            mMsgErro = "Falta string de conexão!"
            Exit Function
        End If

        If mClasseBD = -1 Then
            mCodErro = -1002
            mTipoErro = 2
            mMsgErro = "Falta classe do banco de dados!"
            Exit Function
        End If

        '------- Conecta ao banco de dados  ---------
        With mCnx
            ' The connection can already be open while mConectado is still False, when an earlier
            ' call opened it and then failed on the Oracle session statement. In that case setup
            ' and Open are skipped, and only that statement is retried.
            If .State <> ADODB.ObjectStateEnum.adStateOpen Then
                ' ADO timeouts are in seconds, so opening waits up to five minutes.
                .ConnectionTimeout = 300
                ' Set before Open so the recordsets returned by Execute inherit it. Class 2 gets
                ' server-side cursors; every other class gets client-side ones.
                If mClasseBD = 2 Then
                    .CursorLocation = ADODB.CursorLocationEnum.adUseServer
                Else
                    .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                End If
                .Open(mStrCnx)
            End If
        End With

        '-------  Formato de Data no ORACLE  ----------
        If mClasseBD = 1 Then 'ORACLE
            ' For class 1, fixes the session's default date format to day/month/year, which
            ' governs implicit conversions between text and dates on this connection.
            mCnx.Execute("ALTER SESSION SET NLS_DATE_FORMAT='DD/MM/YYYY'")
        End If
        ' Reached only when every step succeeded. Any failure above leaves it False, so the next
        ' lookup tries again.
        mConectado = True
        fMakeConexao = True

Exit_Proc:
        Exit Function

Err_Rtn:
        ' Runtime failures such as a refused open land here with type 0 and keep this function's
        ' location label.
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = 0

        Resume Exit_Proc

    End Function
    '====================================================================
    '------ PROTEGE TEXTO USADO EM COMANDO SQL ------
    '====================================================================
    Private Function fSQLTexto(ByVal pValor As String) As String
        ' Doubles each single quote so the value stays inside the quoted literal its callers
        ' build; for example, it's becomes it''s. Callers add the surrounding quotes, and numeric
        ' arguments are concatenated without this step.
        fSQLTexto = Replace(pValor, "'", "''")
    End Function
    '=======================================================================
    '-----------------------  ENQUADRA VALOR PELO VALOR BASE --------------------------
    '=======================================================================
    Public Function CR_fEnquadraValor(ByVal pValor As Double, _
                                      ByVal pSalBase As Double, _
                                      ByVal pVigExata As Short, _
                                      ByVal pDtVigencia As String, _
                                      ByVal pCodTabela As String, _
                                      ByRef rRetorno As Double) As Boolean

        On Error GoTo Err_Rtn

        Dim sSQL As String
        Dim sCodEmpresa As String
        Dim rsTmp As ADODB.Recordset
        Dim rValSup As Double
        Dim nValFator As Single
        Dim nValDivisao As Single
        Dim rCalculo As Double
        Dim rSomar As Double
        Dim rAdiminuir As Double
        CR_fEnquadraValor = False
        sSQL = ""
        sCodEmpresa = ""
        ' Outputs start as False and 0 so every early exit returns them unchanged.
        rRetorno = 0

        ' fMakeConexao has already filled the error fields, so this path just exits with False.
        If Not fMakeConexao Then
            GoTo Err_Exit
        End If
        ' Written after connecting, because fMakeConexao replaces the label on every call.
        mOndeOcorreu = "EnquadraValor: Tabela " & pCodTabela

        ' An unparseable date stops the lookup before any query, with code 22, type 1 and an empty
        ' message.
        If Not IsDate6(pDtVigencia) Then
            mCodErro = 22
            mMsgErro = ""
            mTipoErro = 1
            GoTo Err_Exit
        End If
        ' An empty table code stops the lookup with code 120.
        If Len6(pCodTabela) = 0 Then
            mCodErro = 120
            mMsgErro = ""
            mTipoErro = 1
            GoTo Err_Exit
        End If

        sCodEmpresa = mCodEmpresa
        ' The lookup first uses mCodEmpresa. When no rows come back, it is repeated with company
        ' code "000". An empty result for "000" leaves the loop with error 224.
        Do
            sSQL = "SELECT tbfValorLimiteSup, tbfFatorMultiplic, tbfFatorDivisao, tbfValorSoma, tbfValorDeduzir, tbfTeto FROM TABELA_FAIXA  "
            sSQL = sSQL & " WHERE tbfCodEmpresa='" & fSQLTexto(sCodEmpresa) & "' "
            sSQL = sSQL & " AND tbfCodTabela='" & fSQLTexto(pCodTabela) & "'"
            ' A pVigExata of 0 accepts every table version effective on or before pDtVigencia. Any
            ' other pVigExata accepts only rows starting exactly on pDtVigencia.
            If pVigExata = 0 Then
                sSQL = sSQL & " AND tbfDtInicVigencia<=" & oDll.CR_FormatData(pDtVigencia, mClasseBD)
            Else
                sSQL = sSQL & " AND tbfDtInicVigencia=" & oDll.CR_FormatData(pDtVigencia, mClasseBD)
            End If
            ' Newest effective date comes first, with brackets in ascending order. Rows from older
            ' dates follow, so the scan reaches them only when no bracket of the newest date
            ' covers pSalBase.
            sSQL = sSQL & " ORDER BY tbfDtInicVigencia DESC, tbfNroFaixa ASC"
            rsTmp = mCnx.Execute(sSQL, , 0)

            With rsTmp
                ' Reset on each pass, so the company pass and the "000" pass both start from 0.
                rCalculo = 0
                If Not .EOF Then
                    While Not .EOF
                        ' Columns are read by position, so the SELECT list must keep this order: 0
                        ' limit, 1 factor, 2 divisor, 3 addition, 4 deduction, 5 ceiling.
                        rValSup = oDll.CR_fFormataValor(.Fields(0).Value)
                        ' The first bracket whose upper limit is at least pSalBase wins. The limit is
                        ' inclusive: a base equal to it falls in that bracket.
                        If pSalBase <= rValSup Then
                            ' The factor and divisor are held as Single, so values needing more
                            ' than about seven significant digits are rounded before the
                            ' multiplication.
                            nValFator = oDll.CR_fFormataValor(.Fields(1).Value)
                            nValDivisao = oDll.CR_fFormataValor(.Fields(2).Value)
                            ' For example, pValor = 3000, factor 8 and divisor 100 give 240. Adding
                            ' tbfValorSoma 10 and subtracting tbfValorDeduzir 0 gives 250, which
                            ' is then capped at tbfTeto.
                            rCalculo = pValor * nValFator / nValDivisao
                            rSomar = oDll.CR_fFormataValor(.Fields(3).Value)
                            rAdiminuir = oDll.CR_fFormataValor(.Fields(4).Value)
                            rCalculo = rCalculo + (rSomar - rAdiminuir)
                            ' The ceiling in column 5 applies whenever the result exceeds it, so a
                            ' ceiling of 0 turns every positive result into 0.
                            If rCalculo > oDll.CR_fFormataValor(.Fields(5).Value) Then
                                rCalculo = oDll.CR_fFormataValor(.Fields(5).Value)
                            End If
                            ' Jumping out leaves the recordset open; Exit_Proc closes it on the
                            ' way out.
                            GoTo Exit_Faixa
                        End If
                        rsTmp.MoveNext()
                    End While
                    ' When no bracket covers pSalBase, rCalculo stays 0 and the function returns True
                    ' with 0, not error 224.
                    GoTo Exit_Faixa
                Else
                    If sCodEmpresa <> "000" Then
                        sCodEmpresa = "000"
                    Else
                        Exit Do
                    End If
                End If
            End With
        Loop
        mCodErro = 224
        mMsgErro = ""
        mTipoErro = 1
        GoTo Err_Exit

Exit_Faixa:
        ' A deduction larger than the computed amount would give a negative result, which is
        ' clamped to 0. For example, 240 + (0 - 300) = -60 returns 0.
        If rCalculo < 0 Then
            rCalculo = 0
        End If
        rRetorno = rCalculo
        CR_fEnquadraValor = True

Exit_Proc:
        If Not rsTmp Is Nothing Then rsTmp.Close()
        rsTmp = Nothing

        Exit Function

Err_Rtn:
        ' Runtime errors return False with rRetorno still 0, since it is assigned only at
        ' Exit_Faixa.
        CR_fEnquadraValor = False
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = 0
        Resume Exit_Proc
Err_Exit:
        ' Validation and lookup failures arrive here with their error fields already set, and
        ' share the cleanup path.
        CR_fEnquadraValor = False
        GoTo Exit_Proc
    End Function
    '=======================================================================
    '----- CALCULA UM VALOR DE ACORDO COM SEU VALOR BASE -----
    '=======================================================================
    Public Function CR_fEnquadraValorPerc(ByVal pValor As Double, _
                                          ByVal pSalBase As Double, _
                                          ByVal pVigExata As Short, _
                                          ByVal pDtVigencia As String, _
                                          ByVal pCodTabela As String, _
                                          ByRef rRetorno As Double) As Boolean

        On Error GoTo Err_Rtn
        Dim sSQL As String
        Dim sCodEmpresa As String
        Dim rsTmp As ADODB.Recordset
        Dim rValSup As Double
        Dim nValFator As Double

        CR_fEnquadraValorPerc = False
        sSQL = ""
        sCodEmpresa = ""
        rRetorno = 0

        If Not fMakeConexao Then
            GoTo Err_Exit
        End If
        ' Written after connecting for the same reason as in CR_fEnquadraValor.
        mOndeOcorreu = "EnquadraValorPerc: Tabela " & pCodTabela

        If Not IsDate(pDtVigencia) Then
            mCodErro = 22
            mMsgErro = ""
            mTipoErro = 1
            GoTo Err_Exit
        End If
        If Len(pCodTabela) = 0 Then
            mCodErro = 120
            mMsgErro = ""
            mTipoErro = 1
            GoTo Err_Exit
        End If

        sCodEmpresa = mCodEmpresa
        Do
            ' Same bracket search as CR_fEnquadraValor, with the same ordering and "000" fallback.
            ' Only the limit and the factor are read, and the factor itself is returned.
            sSQL = "SELECT tbfValorLimiteSup, tbfFatorMultiplic FROM TABELA_FAIXA  "
            sSQL = sSQL & " WHERE tbfCodEmpresa='" & fSQLTexto(sCodEmpresa) & "' "
            sSQL = sSQL & " AND tbfCodTabela='" & fSQLTexto(pCodTabela) & "'"
            If pVigExata = 0 Then
                sSQL = sSQL & " AND tbfDtInicVigencia<=" & oDll.CR_FormatData(pDtVigencia, mClasseBD)
            Else
                sSQL = sSQL & " AND tbfDtInicVigencia=" & oDll.CR_FormatData(pDtVigencia, mClasseBD)
            End If
            sSQL = sSQL & " ORDER BY tbfDtInicVigencia DESC, tbfNroFaixa ASC"

            rsTmp = mCnx.Execute(sSQL, , 0)

            With rsTmp
                nValFator = 0
                If Not .EOF Then
                    While Not .EOF
                        rValSup = oDll.CR_fFormataValor(.Fields(0).Value)
                        If pSalBase <= rValSup Then
                            ' The factor passes through CSng before landing in a Double, so it
                            ' carries Single precision: a stored 0.1 comes back as about
                            ' 0.100000001490116.
                            nValFator = CSng(oDll.CR_fFormataValor(.Fields(1).Value))
                            GoTo Exit_Faixa
                        End If
                        rsTmp.MoveNext()
                    End While
                    ' When no bracket covers pSalBase, the factor stays 0 and the function returns
                    ' True.
                    GoTo Exit_Faixa
                Else
                    If sCodEmpresa <> "000" Then
                        sCodEmpresa = "000"
                    Else
                        Exit Do
                    End If
                End If
            End With
        Loop
        mCodErro = 224
        mMsgErro = ""
        mTipoErro = 1
        GoTo Err_Exit

Exit_Faixa:
        ' A negative factor is returned as 0.
        If nValFator < 0 Then
            nValFator = 0
        End If
        rRetorno = nValFator
        CR_fEnquadraValorPerc = True

Exit_Proc:
        If Not rsTmp Is Nothing Then rsTmp.Close()
        rsTmp = Nothing

        Exit Function

Err_Rtn:
        CR_fEnquadraValorPerc = False
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = 0
        Resume Exit_Proc
Err_Exit:
        CR_fEnquadraValorPerc = False
        GoTo Exit_Proc

    End Function
    '=======================================================================
    'Retorna  o Agrupamento de Funcionarios (matricula) A/C por Tipo de Pessoa-----
    '=======================================================================
    Public Function CR_fGetAgrupMatricula(ByVal pCodTpPes As String, ByRef rRetorno As String) As Boolean

        On Error GoTo Err_Rtn
        Dim sSQL As String = ""
        Dim rsTmp As ADODB.Recordset

        CR_fGetAgrupMatricula = False
        rRetorno = ""

        '-------  Faz Conexao com o Banco de Dados  ----------
        If fMakeConexao() Then

            ' Looks up the person type; only its tppCodAgrupMatr column is used.
            sSQL = "SELECT * FROM TIPO_PESSOA "
            sSQL = sSQL & " WHERE tppCodTipoPessoa = '" & fSQLTexto(pCodTpPes) & "'"
            rsTmp = mCnx.Execute(sSQL, , 0)
            If Not rsTmp.EOF Then
                ' Null becomes empty text, and unlike the parameter lookups the value is not
                ' trimmed. A missing type returns True with "".
                rRetorno = "" & rsTmp.Fields("tppCodAgrupMatr").Value
            End If
            CR_fGetAgrupMatricula = True
        End If

Exit_Proc:
        If Not rsTmp Is Nothing Then rsTmp.Close()
        rsTmp = Nothing

        Exit Function

Err_Rtn:
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = 0
        mOndeOcorreu = "GetAgrupMatricula"
        Resume Exit_Proc
    End Function
    '=======================================================================
    'Retorna  número de vales do horário Referente ao mês -----
    '=======================================================================
    Public Function CR_fGetNroValesRef(ByVal pCodHor As String,
                                       ByVal pMes As Short,
                                       ByVal pCampo As Short,
                                       ByRef rRetorno As Double) As Boolean

        On Error GoTo Err_Rtn
        Dim sSQL As String = ""
        Dim rsTmp As ADODB.Recordset

        CR_fGetNroValesRef = False
        rRetorno = 0

        '-------  Faz Conexao com o Banco de Dados  ----------
        If fMakeConexao() Then

            ' The schedule's company comes from EMPRESA_DESCRITOR: the row for mCodEmpresa
            ' supplies dcrCodEmpHorar. The voucher rows must belong to that company, to the group
            ' of schedule pCodHor, and to month pMes.
            sSQL = "SELECT HV.* FROM RGL_HORARIO_VALE HV,RGL_HORARIO H,EMPRESA_DESCRITOR "
            sSQL = sSQL & " WHERE HV.CodEmpresa=H.CodEmpresa"
            sSQL = sSQL & " AND HV.CodGrupo=H.CodGrupo "
            sSQL = sSQL & " AND HV.CodEmpresa=dcrCodEmpHorar"
            sSQL = sSQL & " AND dcrCodEmpresa='" & fSQLTexto(mCodEmpresa) & "'"
            sSQL = sSQL & " AND H.CodHorario='" & fSQLTexto(pCodHor) & "'"
            sSQL = sSQL & " AND HV.NroMes=" & pMes
            rsTmp = mCnx.Execute(sSQL, , 0)
            If Not rsTmp.EOF Then
                ' Only pCampo 1 is mapped, to column Valor1; any other value returns 0 with True.
                Select Case pCampo
                    Case 1
                        ' Prefixing 0 turns a Null column into "0" before CR_fFormataValor
                        ' converts it.
                        rRetorno = oDll.CR_fFormataValor(0 & rsTmp.Fields("Valor1").Value)
                    Case Else
                        rRetorno = 0
                End Select
            End If
            CR_fGetNroValesRef = True
        End If

Exit_Proc:
        If Not rsTmp Is Nothing Then rsTmp.Close()
        rsTmp = Nothing

        Exit Function

Err_Rtn:
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = 0
        mOndeOcorreu = "GetNroValesRef"
        Resume Exit_Proc

    End Function
    '=======================================================================
    '------- Calcula avos de ferias perdidos  -----
    '=======================================================================
    Public Function CR_fAvosAfastamento(ByVal pCodPessoa As Integer, _
                                       ByVal pDtInicio As String, _
                                       ByVal pDtFinal As String, _
                                       ByRef rAvosPerdidos As Short, _
                                       ByRef rAvosLicMat As Short) As Boolean

        Dim rsTmp As ADODB.Recordset
        Dim sSQL As String = ""
        Dim dtDtIniAfast As String = ""
        Dim dtDtFimAfast As String = ""
        Dim nMes As Short
        Dim nDia As Short
        ' One cell per month and day of a single year, indexed from 1, so index 0 in either
        ' dimension is never used. A cell holds 0 for a day with no absence, 1 for an absence and
        ' 4 for an absence of type "04".
        Dim aAfast(12, 31) As Short

        On Error GoTo Err_Rtn

        CR_fAvosAfastamento = False
        rAvosPerdidos = 0
        rAvosLicMat = 0

        If Not fMakeConexao() Then
            Exit Function
        End If

        For nMes = 1 To 12
            For nDia = 1 To 31
                aAfast(nMes, nDia) = 0
            Next nDia
        Next nMes

        ' The array has no year dimension, so the window is cut at the end of pDtInicio's year.
        ' Otherwise days from the next year would land on the same month-and-day cells.
        If Year(CDate(pDtFinal)) > Year(CDate(pDtInicio)) Then
            pDtFinal = Format6("31/12" & "/" & Year(CDate(pDtInicio)), "dd/mm/yyyy", 0, 0)
        End If

        sSQL = "SELECT hafTipoAfastamento,hafDataInicioAfast, hafDataRetorno"
        sSQL = sSQL & " FROM HIST_AFASTAMENTO,TIPO_AFASTAMENTO"
        sSQL = sSQL & " WHERE hafTipoAfastamento=tafTipoAfastamento"
        ' Only absence types whose tafAfetaFerias is 2 or 3 are read.
        sSQL = sSQL & " AND (tafAfetaFerias=2 OR tafAfetaFerias=3)"
        sSQL = sSQL & " AND hafCodPessoa=" & pCodPessoa
        ' Overlap test: the absence starts on or before the window end, and is either still open
        ' or returns on or after the window start.
        sSQL = sSQL & " AND hafDataInicioAfast <= " & oDll.CR_FormatData(pDtFinal, mClasseBD)
        sSQL = sSQL & " AND (hafDataRetorno is Null or hafDataRetorno >=" & oDll.CR_FormatData(pDtInicio, mClasseBD) & ")"
        sSQL = sSQL & " ORDER BY hafDataInicioAfast DESC"

        rsTmp = mCnx.Execute(sSQL, , 0)

        ' With no overlapping absence no avo is lost, and both outputs stay 0 with True.
        If rsTmp.EOF Then
            CR_fAvosAfastamento = True
            GoTo Exit_Proc
        End If

        With rsTmp
            While Not .EOF
                'Movimenta Array com Afastamentos ---------
                If Not (.Fields("hafTipoAfastamento").Value = "04" AndAlso _
                    (Format6(.Fields("hafDataInicioAfast").Value, "yyyy/mm/dd", 0, 0) <= Format6(CDate6("30/11/1999"), "yyyy/mm/dd", 0, 0) Or _
                    Format6(.Fields("hafDataInicioAfast").Value, "yyyy/mm/dd", 0, 0) >= Format6(CDate6("01/09/2003"), "yyyy/mm/dd", 0, 0))) Then
                    ' An absence that began before the window is clipped to start at pDtInicio.
                    If DateDiff6("d", CDate(pDtInicio), .Fields("hafDataInicioAfast").Value, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 0 Then
                        dtDtIniAfast = pDtInicio
                    Else
                        dtDtIniAfast = .Fields("hafDataInicioAfast").Value
                    End If

                    ' An open absence runs to the window end, and a return date after the window
                    ' end is clipped to pDtFinal.
                    If IsNull6(.Fields("hafDataRetorno").Value) Then
                        dtDtFimAfast = pDtFinal
                    Else
                        If DateDiff6("d", .Fields("hafDataRetorno").Value, CDate(pDtFinal), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 0 Then
                            dtDtFimAfast = pDtFinal
                        Else
                            dtDtFimAfast = .Fields("hafDataRetorno").Value
                        End If
                    End If
                    ' Marks every day from start to end, both inclusive; the loop stops when the
                    ' current day's text equals the end day's text. Rows arrive newest start
                    ' first, so where absences overlap, the older row's mark is written last and
                    ' wins, turning a 4 into a 1 or the reverse.
                    Do
                        If .Fields("hafTipoAfastamento").Value = "04" Then
                            ' Only the month and day index the array, which relies on the one-year
                            ' clipping above.
                            aAfast(Month(CDate(dtDtIniAfast)), Day(CDate(dtDtIniAfast))) = 4
                        Else
                            aAfast(Month(CDate(dtDtIniAfast)), Day(CDate(dtDtIniAfast))) = 1
                        End If
                        If dtDtIniAfast = dtDtFimAfast Then Exit Do
                        dtDtIniAfast = CStr(DateAdd6("d", 1, CDate(dtDtIniAfast)))
                    Loop
                End If
                .MoveNext()
            End While
        End With

        Dim nDiasAfast As Short = 0
        Dim nAvosPerdidos As Short = 0
        Dim nDiasLicMat As Short = 0
        Dim nAvosLicMat As Short = 0


        '***************************
        'ANALIZA  ARRAY PARA DEFINIR PERDA DE AVO DE FERIAS
        ''*************************
        For nMes = 1 To 12
            For nDia = 1 To 31
                ' nDiasAfast counts all absent days in the month. nDiasLicMat counts only type "04"
                ' days.
                If aAfast(nMes, nDia) = 1 Or aAfast(nMes, nDia) = 4 Then
                    nDiasAfast = nDiasAfast + 1
                End If
                If aAfast(nMes, nDia) = 4 Then
                    nDiasLicMat = nDiasLicMat + 1
                End If
            Next nDia

            ' In the month of pDtFinal, the avo is tested only when that day is the 15th or later.
            ' It is lost when the days present up to it fall below 15. For example, a final day of
            ' 20 with 8 absent days gives 20 - 8 = 12, so one avo is lost. A final day before the
            ' 15th never loses the avo.
            If nMes = Month(CDate(pDtFinal)) Then
                If Day(CDate(pDtFinal)) >= 15 Then
                    If Day(CDate(pDtFinal)) - nDiasAfast < 15 Then
                        nAvosPerdidos = nAvosPerdidos + 1
                    End If
                End If
            Else
                ' Other months use their full day count from oDll for pDtInicio's year. A 30-day
                ' month with 16 absent days leaves 14 and loses the avo. Months with no marks keep
                ' at least 28 days, so they never lose one.
                If oDll.CR_fUltimoDiaMes(nMes, Year(CDate(pDtInicio))) - nDiasAfast < 15 Then
                    nAvosPerdidos = nAvosPerdidos + 1
                End If
            End If
            ' The counter is reset per month once its test has read it.
            nDiasAfast = 0

            ' The same test runs on the type "04" days alone. Those days are also counted in
            ' nDiasAfast, so a month can count in both totals.
            If nMes = Month(CDate(pDtFinal)) Then
                If Day(CDate(pDtFinal)) >= 15 Then
                    If Day(CDate(pDtFinal)) - nDiasLicMat < 15 Then
                        nAvosLicMat = nAvosLicMat + 1
                    End If
                End If
            Else
                If oDll.CR_fUltimoDiaMes(nMes, Year(CDate(pDtInicio))) - nDiasLicMat < 15 Then
                    nAvosLicMat = nAvosLicMat + 1
                End If
            End If
            nDiasLicMat = 0
        Next nMes
        rAvosLicMat = nAvosLicMat
        rAvosPerdidos = nAvosPerdidos

        CR_fAvosAfastamento = True

Exit_Proc:
        If Not rsTmp Is Nothing Then rsTmp.Close()
        rsTmp = Nothing

        Exit Function

Err_Rtn:
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = 0
        mOndeOcorreu = "AvosAfastamento"
        CR_fAvosAfastamento = False
        Resume Exit_Proc

    End Function
    '=======================================================================
    'Retorna  a UF de uma determina filial -------
    '=======================================================================
    Public Function CR_fGetUFFilial(ByVal pEmp As String, ByVal pNroFilial As Integer, ByRef rRetorno As String) As Boolean

        On Error GoTo Err_Rtn
        Dim sSQL As String = ""
        Dim rsTmp As ADODB.Recordset

        CR_fGetUFFilial = False
        rRetorno = ""

        '-------  Faz Conexao com o Banco de Dados  ----------
        If fMakeConexao() Then

            ' The branch is keyed by company and branch number. A missing branch returns True with
            ' "", and a Null filEndEstado also becomes "".
            sSQL = "SELECT * FROM FILIAL "
            sSQL = sSQL & " WHERE filCodEmpresa = '" & fSQLTexto(pEmp) & "' "
            sSQL = sSQL & " AND filNroFilial = " & pNroFilial
            rsTmp = mCnx.Execute(sSQL, , 0)
            If Not rsTmp.EOF Then
                rRetorno = "" & rsTmp.Fields("filEndEstado").Value
            End If
            CR_fGetUFFilial = True
        End If

Exit_Proc:
        If Not rsTmp Is Nothing Then rsTmp.Close()
        rsTmp = Nothing

        Exit Function

Err_Rtn:
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = 0
        mOndeOcorreu = "GetUFFilial"
        Resume Exit_Proc

    End Function
    '=======================================================================
    'Retorna  a UF de um determinado sindicato -------
    '=======================================================================
    Public Function CR_fGetUFSindicato(ByVal pCodSind As String, ByRef rRetorno As String) As Boolean

        On Error GoTo Err_Rtn
        Dim sSQL As String = ""
        Dim rsTmp As ADODB.Recordset

        CR_fGetUFSindicato = False
        rRetorno = ""

        '-------  Faz Conexao com o Banco de Dados  ----------
        If fMakeConexao() Then

            ' Keyed by union code alone. A missing union, or a Null state, returns True with "".
            sSQL = "SELECT * FROM SINDICATO WHERE sinCodSindicato = '" & fSQLTexto(pCodSind) & "'"
            rsTmp = mCnx.Execute(sSQL, , 0)
            If Not rsTmp.EOF Then
                rRetorno = "" & rsTmp.Fields("sinEndEstado").Value
            End If
            CR_fGetUFSindicato = True
        End If

Exit_Proc:
        If Not rsTmp Is Nothing Then rsTmp.Close()
        rsTmp = Nothing

        Exit Function

Err_Rtn:
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = 0
        mOndeOcorreu = "GetUFSindicato"
        Resume Exit_Proc

    End Function
    '=======================================================================
    'Retorna  a Folha Calculada para Sindicato/CAGED, dado o codigo da Rubrica ---
    '=======================================================================
    Public Function CR_fGetFolhaRubDef(ByVal pRubrica As Short, ByVal pFolha As String, ByRef rRetorno As String) As Boolean

        On Error GoTo Err_Rtn
        Dim sSQL As String = ""
        Dim rsTmp As ADODB.Recordset

        CR_fGetFolhaRubDef = False
        rRetorno = ""

        '-------  Faz Conexao com o Banco de Dados  ----------
        If fMakeConexao() Then

            sSQL = "SELECT ttrTipoFolha FROM TIPOFOLHA_RUBRICA"
            ' Always queries company "000", whatever mCodEmpresa holds.
            sSQL = sSQL & " WHERE ttrCodEmpresa='000'"
            sSQL = sSQL & " AND ttrCodigoRubrica=" & pRubrica
            ' When pFolha is given, the query only confirms the pair exists and returns pFolha
            ' itself or "". When pFolha is empty, the function returns the payroll type of the
            ' first row linked to the rubric.
            If pFolha <> "" Then
                sSQL = sSQL & " AND ttrTipoFolha='" & fSQLTexto(pFolha) & "'"
            End If
            rsTmp = mCnx.Execute(sSQL, ADODB.CursorTypeEnum.adOpenForwardOnly)
            If rsTmp.EOF Then
                rRetorno = ""
            Else
                rRetorno = "" & rsTmp.Fields("ttrTipoFolha").Value
            End If
            CR_fGetFolhaRubDef = True
        End If

Exit_Proc:
        If Not rsTmp Is Nothing Then rsTmp.Close()
        rsTmp = Nothing

        Exit Function

Err_Rtn:
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = 0
        mOndeOcorreu = "GetFolhaRubDef"
        Resume Exit_Proc

    End Function

    '=======================================================================
    'Busca Rubrica a ser acumulada ------
    '=======================================================================
    Public Function CR_fBuscaRubAcum(ByVal pCodPessoa As Integer,
                                     ByVal pNroMeses As Short,
                                     ByVal pFuncao As Short,
                                     ByVal pCodRubrica As Short,
                                     ByVal pConvDias As Short,
                                     ByVal pTipoFolha As String,
                                     ByVal pDtReferencia As String,
                                     ByRef rRetorno As Double) As Boolean

        On Error GoTo Err_Rtn
        Dim sSQL As String = ""
        Dim dtDtInic As String = ""
        mOndeOcorreu = "BuscaRubAcum"
        Dim rTotal As Double
        ' rRetorno is read before it is zeroed. Its incoming value is kept in rHorasMes as the monthly
        ' hours base, used when an entry has no fihHorasDia, so callers must load it before
        ' calling.
        Dim rHorasMes As Double = rRetorno
        Dim rsTmp As ADODB.Recordset

        rRetorno = 0
        CR_fBuscaRubAcum = False

        ' A connection failure returns False with rRetorno already 0 and the error fields filled
        ' by fMakeConexao.
        If Not fMakeConexao() Then
            Exit Function
        End If

        '-------  Checa Data -------------
        If Not IsDate6(pDtReferencia) Then
            mCodErro = 22
            mMsgErro = ""
            mTipoErro = 1
            GoTo Err_Exit
        End If
        '-------  Checa Pessoa -------- 
        If pCodPessoa = 0 Then
            mCodErro = 24
            mMsgErro = ""
            mTipoErro = 1
            GoTo Err_Exit
        End If

        ' A pTipoFolha starting with "@" carries its own window start in its last 10 characters. In
        ' that case pTipoFolha is cleared, so no movTipoFolhaSecund filter is applied.
        If Left(pTipoFolha, 1) = "@" Then
            dtDtInic = Right(pTipoFolha, 10)
            pTipoFolha = ""
        Else
            ' The window runs from pNroMeses months before pDtReferencia plus one day, up to
            ' pDtReferencia, both ends inclusive. For example, pNroMeses = 3 and a reference on the
            ' 15th start the window on the 16th, three months earlier.
            dtDtInic = DateAdd6("m", pNroMeses * -1, pDtReferencia)
            dtDtInic = DateAdd6("d", 1, dtDtInic)
        End If
        sSQL = "SELECT movReferencia, movValor, fihHorasDia "
        ' The LEFT JOIN keeps movements with no matching financial header. Their fihHorasDia is
        ' then Null, which the day conversion below handles through rHorasMes.
        sSQL = sSQL & " FROM MOVIMENTO LEFT JOIN FICHAFINANC_HEADER "
        sSQL = sSQL & " ON (movCodPessoa=fihCodPessoa AND movDataCompetencia=fihDataCompet "
        sSQL = sSQL & " AND movDtInicVigencial=fihDtInicVigencia "
        sSQL = sSQL & " AND movTipoFolhaSecund=fihTipoFolhasecund)"
        sSQL = sSQL & " WHERE"
        ' Both ends of the window are inclusive on movDtLancamento.
        sSQL = sSQL & " movDtLancamento >= " & oDll.CR_FormatData(dtDtInic, mClasseBD)
        sSQL = sSQL & " AND movDtLancamento <= " & oDll.CR_FormatData(pDtReferencia, mClasseBD)
        ' An empty pTipoFolha, including the "@" form, sums entries of every payroll type.
        If Len6(pTipoFolha) <> 0 Then sSQL = sSQL & " AND movTipoFolhaSecund='" & fSQLTexto(pTipoFolha) & "'"
        sSQL = sSQL & " AND movCodPessoa=" & pCodPessoa
        sSQL = sSQL & " AND movCodRubrica=" & pCodRubrica
        rTotal = 0
        rsTmp = mCnx.Execute(sSQL, , 0)
        With rsTmp
            ' The fields are bound once by position, so the SELECT order movReferencia, movValor,
            ' fihHorasDia must be kept.
            Dim pcReferencia As ADODB.Field = .Fields(0)
            Dim pcValor As ADODB.Field = .Fields(1)
            Dim pcHorasDia As ADODB.Field = .Fields(2)
            While Not rsTmp.EOF
                ' pFuncao = 0 sums movReferencia, optionally converted to days by pConvDias. Any
                ' other pFuncao sums movValor.
                If pFuncao = 0 Then 'Função "Soma"
                    If pConvDias = 0 Then
                        rTotal = rTotal + oDll.CR_fFormataValor(pcReferencia.Value)
                    Else
                        If IsNull6(pcHorasDia.Value) Then
                            If rHorasMes > 0 Then
                                ' With no header hours, the reference is converted using a 30-day
                                ' month of rHorasMes hours. For example, 44 / (220 / 30) = 6.00. Each
                                ' term is rounded to two decimals through a text round trip before
                                ' it is added. Rows with rHorasMes <= 0 add nothing.
                                rTotal = rTotal + CDbl(Format6(oDll.CR_fFormataValor(pcReferencia.Value) / (rHorasMes / 30), "##0.00", 0, 0))
                            End If
                        Else
                            ' With header hours, the reference is divided by fihHorasDia and
                            ' rounded to two decimals; for example, 16 / 8 = 2.00.
                            rTotal = rTotal + CDbl(Format6(oDll.CR_fFormataValor(pcReferencia.Value) / oDll.CR_fFormataValor(pcHorasDia.Value), "##0.00", 0, 0))
                        End If
                    End If
                Else 'Se a Funcao "Acumula"
                    ' pConvDias plays no part when values are accumulated.
                    rTotal = rTotal + oDll.CR_fFormataValor(pcValor.Value)
                End If
                rsTmp.MoveNext()
            End While
            ' When no movement matches, the function returns True with 0.
            rRetorno = rTotal
            CR_fBuscaRubAcum = True
        End With
Exit_Proc:
        If Not rsTmp Is Nothing Then rsTmp.Close()
        rsTmp = Nothing

        Exit Function

Err_Rtn:
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = 0
        CR_fBuscaRubAcum = False
        ' Any runtime error discards the partial total and returns 0.
        rRetorno = 0
        Resume Exit_Proc

Err_Exit:
        CR_fBuscaRubAcum = False
        rRetorno = 0
        GoTo Exit_Proc

    End Function
    '=======================================================================
    'Busca Perfis de um Usuário ------
    '=======================================================================
    Public Function CR_fGetPerfisUsuario(ByVal pUserID As String, ByRef rRetorno As String) As Boolean

        On Error GoTo Err_Rtn
        Dim sSQL As String = ""
        Dim rsTmp As ADODB.Recordset
        ' bOK becomes True only after the whole read. It is assigned to the result at Exit_Proc,
        ' so the success and error paths share one exit.
        Dim bOK As Boolean = False
        Dim sSep As String = ""

        rRetorno = ""
        If fMakeConexao() Then
            sSQL = "SELECT P.CodPerfil "
            sSQL = sSQL & " FROM  SIS_USUARIO_PERFIL P"
            sSQL = sSQL & " WHERE P.CodUsuario='" & fSQLTexto(pUserID) & "'"
            rsTmp = mCnx.Execute(sSQL, ADODB.CursorTypeEnum.adOpenForwardOnly)
            With rsTmp
                While Not .EOF
                    ' Each profile is wrapped as $[code] and the entries are joined by commas; for
                    ' example, profiles ADM and RH give "$[ADM],$[RH]". A user with no profiles
                    ' gets "" with True.
                    rRetorno = rRetorno & (sSep & "$[" & .Fields("CodPerfil").Value & "]")
                    sSep = ","
                    .MoveNext()
                    ' DoEvents6 yields to the message loop after each row read.
                    DoEvents6()
                End While
            End With
            bOK = True
        End If

Exit_Proc:
        ' After an error mid-read, the result is False but rRetorno keeps the profiles appended so
        ' far.
        CR_fGetPerfisUsuario = bOK
        If Not rsTmp Is Nothing Then rsTmp.Close()
        rsTmp = Nothing

        Exit Function

Err_Rtn:
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = 0
        mOndeOcorreu = "GetPerfisUsuario"
        Resume Exit_Proc

    End Function
    '=======================================================================
    'Verifica se existe algum Cadastro no Sistema ---------------------------------
    '=========================================================================
    Public Function CR_fCadastroVazio() As Boolean

        On Error GoTo Err_Rtn
        Dim sSQL As String = ""
        Dim rsTmp As ADODB.Recordset

        ' Starts True, so a connection failure or a runtime error also reports the register as
        ' empty.
        CR_fCadastroVazio = True

        '---------  Faz Conexao com o Banco de Dados  ----------
        If Not fMakeConexao Then
            Exit Function
        End If

        ' Any row in EMPRESA makes the result False; only EOF is tested.
        sSQL = "SELECT * FROM EMPRESA "

        rsTmp = mCnx.Execute(sSQL, , 0)
        If rsTmp.EOF Then
            GoTo Exit_Proc
        Else
            CR_fCadastroVazio = False
        End If

Exit_Proc:
        If Not rsTmp Is Nothing Then rsTmp.Close()
        Exit Function

Err_Rtn:
        mCodErro = Err.Number
        mMsgErro = Err.Description
        mTipoErro = 0
        mOndeOcorreu = "CadastroVazio"
        Resume Exit_Proc

    End Function
    '============== Inicializadores da Classe ================
    Private Sub Class_Initialize_VB6()
        '-------  Requerido pelo VB6Support  ----------
        VisualBasic6_Support.EnsureVB6LibraryInitialization()
    End Sub
    '============== Finalizador da Classe =================
    Private Sub Class_Terminate_VB6()
        ' Errors while closing are skipped, so termination runs to the end, including on a
        ' repeated call where mCnx is already Nothing.
        On Error Resume Next
        If mCnx.State <> ADODB.ObjectStateEnum.adStateClosed Then mCnx.Close()
        ' After this the object cannot reconnect: a later lookup fails inside fMakeConexao's error
        ' handler, because mCnx is Nothing.
        mCnx = Nothing
        mConectado = False
    End Sub
    Public Sub New()
        MyBase.New()
        ' Runs the library initialization required by VB6Support before any member is used.
        Class_Initialize_VB6()
    End Sub
#Region " IDisposable Support "
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' SuppressFinalize skips finalization once the object has been disposed explicitly.
        System.GC.SuppressFinalize(Me)
    End Sub
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The disposing flag is not consulted, so every call closes and releases the connection.
        Class_Terminate_VB6()
    End Sub
#End Region
End Class
