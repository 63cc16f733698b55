'=======================================================================
'Suporte a biblioteca VB6 -----
'=======================================================================
Module VisualBasic6_Support
    Public Sub EnsureVB6LibraryInitialization()
        ' The VBLibrary stand-in keeps no state, so it needs nothing before first use.
    End Sub
End Module
