Imports GalmelioDal
Imports GalmelioDal.IdentOrmModel
Imports GalmelioServices.EnsinoBasico
Imports Relatorios.Alunos
Imports ServiceStack.OrmLite

''' <summary>
''' What the pupils' cases give other parts: the audit string, the decided measures and the
''' published reports of the active case of a pupil in a school year.
''' </summary>
Public Class DL54_Service

    Public Shared Function BuildUserAndIp(user As String, ip As String) As String
        Return UtilService.BuildBySubSonic(user, ip, 250)
    End Function

    ''' <summary>The decided measures of the given pupils' active cases in the year.</summary>
    Public Shared Function GetMedidasAlunosDecididas(anoLetivo As Integer, idsAlunos As List(Of Integer)) As List(Of DL54_Medida)
        Dim idsProcessos = IdentDataConnection.Select(Of DL54_Processo)(Function(x) x.AnoLetivo = anoLetivo AndAlso x.Ativo AndAlso
                                                                            Sql.In(x.IdAluno, idsAlunos)).Select(Function(x) x.Id).ToList
        If Not idsProcessos.Any Then
            Return New List(Of DL54_Medida)
        End If

        Dim idsMedidas = IdentDataConnection.Select(Of DL54_ProcessoMedidas)(Function(x) x.Decidida AndAlso Sql.In(x.IdProcesso, idsProcessos)).Select(Function(x) x.IdMedida).Distinct.ToList
        Return DL54_MedidasService.LoadByIds(idsMedidas).OrderBy(Function(x) x.Categoria.Id).ThenBy(Function(x) x.Ordem).ToList
    End Function

    Public Shared Function GetRelatoriosPublicados(idAluno As Integer, anoLetivo As Integer) As DL54_RelatoriosPublicados
        Dim p = GetProcessoAtivo(idAluno, anoLetivo)
        If p Is Nothing Then
            Return New DL54_RelatoriosPublicados
        End If
        Return New DL54_RelatoriosPublicados With {.RTP_Publicado = p.RTP_Publicado, .PEI_Publicado = p.PEI_Publicado, .PIT_Publicado = p.PIT_Publicado}
    End Function

    Public Shared Function GetTemReportPublicado(idAluno As Integer, anoLetivo As Integer, tipo As EB209_RTP_PEI_PIT.Relatorio) As Boolean
        Dim r = GetRelatoriosPublicados(idAluno, anoLetivo)
        Select Case tipo
            Case EB209_RTP_PEI_PIT.Relatorio.RTP : Return r.RTP_Publicado
            Case EB209_RTP_PEI_PIT.Relatorio.PEI : Return r.PEI_Publicado
            Case Else : Return r.PIT_Publicado
        End Select
    End Function

    ''' <summary>0 when the pupil has no active case in the year.</summary>
    Public Shared Function GetIdProcessoAtivo(idAluno As Integer, anoLetivo As Integer) As Integer
        Return If(GetProcessoAtivo(idAluno, anoLetivo)?.Id, 0)
    End Function

    Private Shared Function GetProcessoAtivo(idAluno As Integer, anoLetivo As Integer) As DL54_Processo
        Return IdentDataConnection.FirstOrDefault(Of DL54_Processo)(Function(x) x.IdAluno = idAluno AndAlso x.AnoLetivo = anoLetivo AndAlso x.Ativo)
    End Function

End Class
