''' <summary>
''' Plain record bundling an Aluno, Turma, Disciplina and Avaliacao; it holds no logic.
''' </summary>
Public Class DL54_EstatisticaAvaliacao
    Public Property Aluno As DL54_Aluno
    Public Property Turma As DL54_Turma
    Public Property Disciplina As DL54_DisciplinaSimplesComNome
    Public Property Avaliacao As DL54_AvaliacaoMedidasMomento

End Class

''' <summary>
''' Explicit values keep each code fixed if members move.
''' </summary>
Public Enum TiposDeAvaliacaoAPI
    DL54_EficaciaMedidas = 0
    DL54_EficaciaMedidasObs = 1
End Enum
