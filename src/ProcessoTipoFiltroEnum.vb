''' <summary>
''' Process filter kinds; Nenhum is zero, so an unset filter variable defaults to it.
''' </summary>
Public Enum ProcessoTipoFiltroEnum
    Nenhum = 0
    ComRelatorios = 1
    ComMedidasValidadas = 2
End Enum
