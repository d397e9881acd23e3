' Holds the data shapes for the DL54 statistics and reports, plus one query that maps each pupil
' to the categories of measures decided in their active process for a year. Its results keep the
' order of the requested ids. Two helpers build one-line summaries of a pupil and their subjects.
Imports GalmelioDal
Imports GalmelioMais.Core.Extensions.Collections
Imports ServiceStack.OrmLite

Public Class DL54_RelatoriosPublicados
    Public Property RTP_Publicado As Boolean
    Public Property PEI_Publicado As Boolean
    Public Property PIT_Publicado As Boolean
End Class

Public Class DL54_EstatisticaService

    Public Shared Function GetAlunosCategoriaMedidas(anoLetivo As Integer, idsAlunos As List(Of Integer)) As List(Of DL54_EstatisticaAlunoMedidas)

        Dim returnList = New List(Of DL54_EstatisticaAlunoMedidas)

        ' Null or empty input returns an empty list before any connection is opened, so the query
        ' never gets an empty IN list.
        If (idsAlunos Is Nothing OrElse Not idsAlunos.Any()) Then
            Return returnList
        End If

        ' recolhe os ids das categorias das medidas decididas de cada aluno
        Dim cmd = "select distinct p.IdAluno,m.IdCategoria " & _
                    " from dl54_ProcessoMedidas pm " & _
                    " join dl54_medida m on pm.IdMedida= m.Id " & _
                    " join DL54_Processo p on pm.IdProcesso = p.Id" & _
                    " Where p.Ativo= 1 AND p.AnoLetivo={0} AND IdAluno in ({1}) AND pm.Decidida = 1"
        ' Because of distinct, a pupil with two decided measures in the same category gets that
        ' category only once.
        cmd = String.Format(cmd, anoLetivo, idsAlunos.ToCsv)

        Dim categoriasPorAluno As Dictionary(Of Integer, List(Of Integer))
        Using dbc = IdentDataConnection.DBFactory.OpenDbConnection

            ' OrmLite's Lookup groups the rows by their first column, so each pupil id maps to the
            ' list of its category ids.
            categoriasPorAluno = dbc.Lookup(Of Integer, Integer)(cmd)

            For Each idAluno In idsAlunos

                ' Pupils with no active process or no decided measure have no key and are left out
                ' of the result.
                If Not categoriasPorAluno.ContainsKey(idAluno) Then
                    Continue For
                End If

                Dim aMedidas = New DL54_EstatisticaAlunoMedidas() _
                                With {.IdAluno = idAluno,
                                    .CategoriasMedidas = categoriasPorAluno(idAluno).Select(Function(x) DL54_Medida_Categoria.FromID(x)).ToList}

                returnList.Add(aMedidas)

            Next

        End Using

        Return returnList

    End Function

End Class

Public Class DL54_EstatisticaAlunoMedidas
    Public Property IdAluno As Integer
    Public Property Processo As String
    Public Property CategoriasMedidas As List(Of DL54_Medida_Categoria)
End Class

Public Class DL54_EstatisticaAlunoDisciplinas
    Public Property NomeAluno As String
    Public Property Processo As String
    Public Property OrdemAluno As Integer
    Public Property Disciplinas As List(Of DL54_DisciplinaSimplesComNome)
    Public Property TipoAvaliacao As DL54_AvaliacaoMedidas

    ''' <summary>
    ''' With Processo "P7", NomeAluno "X", subjects MAT and PORT, and sigla True, this gives "P7 - X
    ''' (MAT, PORT)".
    ''' </summary>
    Public Function GetAlunoDisciplinasFormatted(Optional sigla As Boolean = False) As String
        Return $"{ Processo } - { NomeAluno } ({ GetDisciplinasFormatted(sigla) })"
    End Function

    Public Function GetDisciplinasFormatted(Optional sigla As Boolean = False) As String
        ' Disciplinas must be set. An empty list gives an empty string, so the summary ends in
        ' "()".
        Return String.Join(", ", Disciplinas.Select(Function(x) If(sigla, x.Sigla, x.NomeExtenso)))
    End Function

End Class

Public Class DL54_DisciplinaSimplesComNome
    Public Property Sigla As String
    Public Property NomeExtenso As String
End Class

''' <summary>The kind of assessment of a pupil's measures; nothing in this library reads its members yet.</summary>
Public Class DL54_AvaliacaoMedidas
End Class
