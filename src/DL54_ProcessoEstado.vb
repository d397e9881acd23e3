''' <summary>
''' Process state codes; explicit values keep each member's number fixed regardless of declaration
''' order.
''' </summary>
Public Enum DL54_ProcessoEstado
    Aceite = 0
    Rejeitado = 1
    Submetido = 2
End Enum
