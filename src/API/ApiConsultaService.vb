' Answers consultation requests for one pupil in one school year. GetDados gathers the decided
' measures and flags for which reports are published. GetRPT, GetPEI and GetPIT all go through
' GetReport, which checks that the report is published before it looks up the active process and
' returns the report as PDF bytes.
Imports Relatorios.Alunos

Namespace API


    Public Class ApiConsultaService

        Shared Function GetDados(idAluno As Integer, anoLetivo As Integer) As DL54_ConsultaDados

            Dim dados As New DL54_ConsultaDados

            ' The single pupil id is wrapped in a list to reuse the multi-pupil query, and each
            ' decided measure is reduced to its plural category name, description and order.
            dados.Medidas = DL54_Service.GetMedidasAlunosDecididas(anoLetivo, {idAluno}.ToList).Select(Function(x) New DL54_ConsultaMedida With {.Categoria = x.CategoriaPlural, .Descricao = x.Descricao, .Ordem = x.Ordem}).ToList
            Dim relProc = DL54_Service.GetRelatoriosPublicados(idAluno, anoLetivo)

            dados.MostraRTP = relProc.RTP_Publicado
            dados.MostraPEI = relProc.PEI_Publicado
            dados.MostraPIT = relProc.PIT_Publicado

            Return dados


        End Function

        Shared Function GetRPT(idAluno As Integer, anoLetivo As Integer) As Byte()
            Return GetReport(idAluno, anoLetivo, EB209_RTP_PEI_PIT.Relatorio.RTP, "CS24")
        End Function

        Shared Function GetPEI(idAluno As Integer, anoLetivo As Integer) As Byte()
            Return GetReport(idAluno, anoLetivo, EB209_RTP_PEI_PIT.Relatorio.PEI, "CS25")
        End Function

        Shared Function GetPIT(idAluno As Integer, anoLetivo As Integer) As Byte()
            Return GetReport(idAluno, anoLetivo, EB209_RTP_PEI_PIT.Relatorio.PIT, "CS26")
        End Function

        Shared Function GetReport(idAluno As Integer, anoLetivo As Integer, tipo As EB209_RTP_PEI_PIT.Relatorio, nome As String) As Byte()
            ' An unpublished report gives Nothing rather than an empty array, so callers must
            ' check for Nothing.
            If Not DL54_Service.GetTemReportPublicado(idAluno, anoLetivo, tipo) Then
                Return Nothing
            End If
            Dim idProcesso = DL54_Service.GetIdProcessoAtivo(idAluno, anoLetivo)
            ' The report is built from the active process id, not the pupil id, and nome is passed
            ' on with the PDF content type.
            Return Reports.EB209f.GetAsByteArray(tipo, idProcesso, GalmelioMais.Core.[Shared].DownloadContentType.Pdf, nome)
        End Function

    End Class

    Public Class DL54_ConsultaMedida
        Public Property Categoria As String
        Public Property Descricao As String
        Public Property Ordem As Integer
    End Class

    Public Class DL54_ConsultaDados

        Public Property Medidas As List(Of DL54_ConsultaMedida)
        Public Property MostraRTP As Boolean
        Public Property MostraPEI As Boolean
        Public Property MostraPIT As Boolean

    End Class

End Namespace
