''' <summary>
''' Save result codes, with Nenhum at zero, the default of any unassigned variable of this enum.
''' </summary>
Public Enum DL54_TipoResultadoGravacaoAcomodacoes
    Nenhum = 0
    Gravou = 1
    GravouCriouProcesso = 2
    GravouEliminouProcesso = 3
End Enum
