' The case reports RTP, PEI and PIT, rendered with PdfSharpCore in place of the product's reporting engine.
Imports DL54
Imports GalmelioDal
Imports GalmelioDal.IdentOrmModel
Imports GalmelioMais.Core.[Shared]
Imports PdfSharpCore.Drawing
Imports PdfSharpCore.Pdf

Namespace Global.Relatorios.Alunos

    ''' <summary>
    ''' Relatorio picks both the report title here and which published flag DL54_Service reads.
    ''' </summary>
    Public Class EB209_RTP_PEI_PIT
        Public Enum Relatorio
            RTP
            PEI
            PIT
        End Enum

        ''' <summary>
        ''' Any value other than RTP or PEI, including an integer outside the enum cast to
        ''' Relatorio, gets the PIT title.
        ''' </summary>
        Public Shared Function Titulo(tipo As Relatorio) As String
            Select Case tipo
                Case Relatorio.RTP : Return "Relatório Técnico-Pedagógico"
                Case Relatorio.PEI : Return "Programa Educativo Individual"
                Case Else : Return "Plano Individual de Transição"
            End Select
        End Function
    End Class

End Namespace

Namespace Global.Relatorios.Alunos.Reports

    Public Class EB209f

        ''' <summary>The case's report of the given type: title, code, pupil, school year and decided measures by category.</summary>
        Public Shared Function GetAsByteArray(tipo As EB209_RTP_PEI_PIT.Relatorio, idProcesso As Integer, contentType As DownloadContentType, nome As String) As Byte()
            ' idProcesso must name an existing case. Otherwise processo is Nothing and building
            ' the pupil line below throws.
            Dim processo = IdentDataConnection.FirstOrDefault(Of DL54_Processo)(Function(x) x.Id = idProcesso)
            ' Only decided measures reach the report.
            Dim idsMedidas = IdentDataConnection.Select(Of DL54_ProcessoMedidas)(Function(x) x.IdProcesso = idProcesso AndAlso x.Decidida).Select(Function(x) x.IdMedida).ToList
            Dim medidas = DL54_MedidasService.LoadByIds(idsMedidas)

            Dim linhas As New List(Of String) From {nome, $"Aluno {processo.IdAluno} - Ano letivo {processo.AnoLetivo}"}
            ' Groups come out in category order 1, 2, 3, each with a blank line, a heading and
            ' then its measures by Ordem. For example, Tutoria in Seletivas with order 3 prints
            ' "Medidas Seletivas" and then "3. Tutoria". A category with no decided measure gets
            ' no heading.
            For Each categoria In medidas.GroupBy(Function(x) x.Categoria.Id).OrderBy(Function(g) g.Key)
                linhas.Add("")
                linhas.Add($"Medidas {categoria.First.CategoriaPlural}")
                linhas.AddRange(categoria.OrderBy(Function(x) x.Ordem).Select(Function(x) $"{x.Ordem}. {x.Descricao}"))
            Next

            Using doc As New PdfDocument
                Dim page = doc.AddPage
                Using gfx = XGraphics.FromPdfPage(page)
                    ' WinAnsi writes the text as plain strings, so a reader of the PDF finds it.
                    Dim opcoes As New XPdfFontOptions(PdfFontEncoding.WinAnsi)
                    ' Everything goes on this one page at 20-point steps below the title at y 50,
                    ' so the nome line sits at 70 and the pupil line at 90.
                    Dim y = 50.0
                    gfx.DrawString(EB209_RTP_PEI_PIT.Titulo(tipo), New XFont("DejaVu Sans", 16, XFontStyle.Bold, opcoes), XBrushes.Black, 40, y)
                    Dim fonte As New XFont("DejaVu Sans", 11, XFontStyle.Regular, opcoes)
                    For Each linha In linhas
                        y += 20
                        gfx.DrawString(linha, fonte, XBrushes.Black, 40, y)
                    Next
                End Using
                Using ms As New System.IO.MemoryStream
                    ' False leaves the stream open, which ToArray needs after the save.
                    doc.Save(ms, False)
                    Return ms.ToArray
                End Using
            End Using
        End Function

    End Class

End Namespace
