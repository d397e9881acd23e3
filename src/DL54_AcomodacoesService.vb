Imports GalmelioDal
Imports GalmelioDal.IdentOrmModel

Public Class DL54_AcomodacoesService

    ''' <summary>Whether any pupil's accommodation uses the measure.</summary>
    Public Shared Function IsMedidaEmUso(idMedida As Integer) As Boolean
        Return IdentDataConnection.Any(Of DL54_AlunoAcomodacao)(Function(x) x.IdMedida = idMedida)
    End Function

End Class
