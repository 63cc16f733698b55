'=======================================================================
'Biblioteca de rotinas de apoio -----
'=======================================================================
Public Class CRBiblioteca
    '=======================================================================
    'Retorna a data como literal SQL da classe do banco de dados -----
    '=======================================================================
    Public Function CR_FormatData(ByVal pData As Object, ByVal pClasseBD As Short) As String
        ' pData is a Date or day/month/year text. Class 1 (Oracle) reads 'dd/mm/yyyy' through the
        ' session format that fMakeConexao sets; every other class reads 'yyyy-mm-dd'.
        If pClasseBD = 1 Then
            CR_FormatData = "'" & Format(CDate(pData), "dd/MM/yyyy") & "'"
        Else
            CR_FormatData = "'" & Format(CDate(pData), "yyyy-MM-dd") & "'"
        End If
    End Function
    '=======================================================================
    'Retorna o numero contido num valor do banco de dados -----
    '=======================================================================
    Public Function CR_fFormataValor(ByVal pValor As Object) As Double
        ' Null, Nothing, empty or non-numeric gives 0. Text is read in the current culture.
        CR_fFormataValor = 0
        If IsNumeric(pValor) Then CR_fFormataValor = CDbl(pValor)
    End Function
    '=======================================================================
    'Retorna o ultimo dia do mes -----
    '=======================================================================
    Public Function CR_fUltimoDiaMes(ByVal pMes As Short, ByVal pAno As Short) As Short
        CR_fUltimoDiaMes = Date.DaysInMonth(pAno, pMes)
    End Function
End Class
