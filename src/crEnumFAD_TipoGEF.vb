'=======================================================================
'Tipo de Parametro do Sistema (0 = Globais) -----
'=======================================================================
Public Enum crEnumFAD_TipoGEF
    cr1GEFEmpresa = 1
    cr2GEFFilial = 2
End Enum
