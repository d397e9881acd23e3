' Builds Excel workbooks that rate how well support measures worked, per subject and assessment
' period, for school classes. GetZip builds one single-sheet workbook per class and compresses
' them, keyed by file name. One GetExcel overload puts every class on its own sheet of one
' workbook, and the other builds a workbook for a single class. All three routes go through
' FillSheet, which loads subjects and ratings and sorts pupils. It then writes, in order, the
' title, the year, the header rows, one row per pupil and the legend onto the sheet it creates.
' The GetCell overloads fix colour, span, alignment and borders for each kind of cell.
Imports Model = Relatorios.Alunos.Model
Imports DL54.DL54Service
Imports Telerik.Reporting.Drawing
Imports i9.ExcelManager
Imports i9.ExcelManager.PrettyXLSX
Imports InovarMais.Core.Shared
Imports InovarMais.Core.Web.Classes.ReportingServices
Imports InovarServices
Imports InovarServices.API

Public Class DL54_AvaliacaoExcelService

    Public Shared Function GetZip(turmas As List(Of DALDTOs.DTOTurmas), anoLetivo As Integer, momentos As List(Of InovarDal.IdentOrmModel.OrganizacaoPeriodo), numProcesso As Boolean, comObservacoes As Boolean) As Byte()
        Dim dict As New Dictionary(Of String, Byte())

        For Each t In turmas
            Dim bytes = GetExcel(t.AppItem_, t.PK_Turma, anoLetivo, t.NomeTurmaComNomeAnoEscolar, momentos, numProcesso, comObservacoes)
            ' The key is the class name with invalid file-name characters and spaces removed.
            ' Two classes reducing to the same name make Dictionary.Add throw, so no zip is
            ' produced.
            dict.Add(t.NomeTurmaComNomeAnoEscolar.ReplaceInvalidFileNameChars("").Replace(" ", "") & ".xlsx", bytes)
        Next

        Return Zip.CompressBytes(dict)
    End Function

    Public Shared Function GetExcel(turmas As List(Of DALDTOs.DTOTurmas), anoLetivo As Integer, momentos As List(Of InovarDal.IdentOrmModel.OrganizacaoPeriodo), numProcesso As Boolean, comObservacoes As Boolean) As Byte()
        Using wk As New PrettyXLSX

            For Each t In turmas
                ' Every class is written into the same workbook, on a sheet named after the
                ' class with spaces stripped.
                FillSheet(wk, t.AppItem_, t.PK_Turma, anoLetivo, t.NomeTurmaComNomeAnoEscolar.Replace(" ", ""), momentos, numProcesso, comObservacoes)
            Next

            Return wk.AsByteArray
        End Using
    End Function
    Public Shared Function GetExcel(app As AppItem, idTurma As Integer, anoLetivo As Integer, nomeTurma As String, momentos As List(Of InovarDal.IdentOrmModel.OrganizacaoPeriodo), numProcesso As Boolean, comObservacoes As Boolean) As Byte()
        Using wk As New PrettyXLSX
            FillSheet(wk, app, idTurma, anoLetivo, nomeTurma, momentos, numProcesso, comObservacoes)
            Return wk.AsByteArray
        End Using
    End Function

    Private Shared Function FillSheet(
            wk As PrettyXLSX,
            app As AppItem,
            idTurma As Integer,
            anoLetivo As Integer,
            nomeTurma As String,
            momentos As List(Of InovarDal.IdentOrmModel.OrganizacaoPeriodo),
            numProcesso As Boolean,
            comObservacoes As Boolean
            ) As PrettyXLSX

        Dim disciplinas As List(Of DL54_DisciplinaComNome) = DL54_Service_PorAplicacao.GetDisciplinasTurma(app, idTurma)
        ' This flag is passed to IsEqual when ratings are matched to subjects, and it is true
        ' only for the Studentes application.
        Dim asl As Boolean = app = AppItem.Studentes
        Dim listAlunos = DL54_AvaliacaoMedidasService.GetAvaliacoesPorTurma(app, idTurma, anoLetivo).AsEnumerable()
        ' Sorting receives selectors for name, class order number and record number; pupil
        ' rows below are written in listAlunos' order.
        Alunos.AlunosService.SetStudentsSorted(listAlunos, Function(x) x.Aluno.Nome, Function(x) x.Aluno.NumeroOrdem, Function(x) x.Aluno.Processo, app, 1)

        wk.CreatSingleShet(nomeTurma)
        ' The remarks column appears only when remarks are requested and exactly one period is
        ' chosen. In that case each subject spans two columns (Av, Obs); otherwise it spans
        ' one column per period.
        Dim mostraColunaObs As Boolean = comObservacoes AndAlso momentos.Count = 1
        Dim colsPorDiscipina_Periodo As Integer = If(mostraColunaObs, 2, momentos.Count)

        Dim header As New List(Of Cell)
        header.Add(GetCell_Header("N.º", 1))
        header.Add(GetCell_Header("Nome", 1))
        Dim skipColumns = header.Count
        ' Example: with 4 subjects and 3 periods, 2 + 4 * 3 = 14 columns, which the title,
        ' year and legend rows span.
        Dim numColumns As Integer = skipColumns + disciplinas.Count * colsPorDiscipina_Periodo
        wk.AddRowSemFormatacao({GetCell_LeftAligned("DL54: AVALIAÇÃO DA EFICÁCIA DAS MEDIDAS", numColumns)}, 11)

        ' Example: 2023 gives "2023/24"; the substring takes the last two digits of the
        ' following year.
        Dim ano = $"{anoLetivo}/{(anoLetivo + 1).ToString.Substring(2, 2)}"
        If momentos.Count = 1 Then
            ano &= " - " & momentos.FirstOrDefault.Designacao
        End If
        AddEmptyRow(wk)
        wk.AddRowSemFormatacao({GetCell_LeftAligned(ano, numColumns)}, 11)
        AddEmptyRow(wk)

        Dim subheader As New List(Of Cell)
        For Each disc In disciplinas
            header.Add(GetCell_Header(disc.Sigla, colsPorDiscipina_Periodo))
            If mostraColunaObs Then
                subheader.Add(GetCell_SubHeader("Av"))
                subheader.Add(GetCell_SubHeader("Obs"))
            End If
            ' With one period and no remarks, no subheader cells are added, so each subject is
            ' a single column under its header.
            If momentos.Count > 1 Then
                For Each m In momentos
                    subheader.Add(GetCell_SubHeader(m.DesignacaoCurta))
                Next
            End If
        Next

        wk.AddRow(header.ToArray, 12)
        If subheader.Any Then
            ' The subheader is shifted past the N.º and Nome columns so it lines up under the
            ' subject headers.
            wk.AddRow(subheader.ToArray, 12, skipColumns)
        End If
        For Each a In listAlunos

            Dim lista As New List(Of Cell)
            ' numProcesso selects the record number instead of the class order number.
            lista.Add(GetCell_LeftAligned(If(Not numProcesso, a.Aluno.NumeroOrdem.ToString, a.Aluno.Processo.ToString)))
            lista.Add(GetCell_LeftAligned(a.Aluno.Nome))

            For Each disc In disciplinas

                ' Each pupil's ratings are filtered once per subject. Each period is then
                ' matched by comparing MomentoAvaliacao with the period Id as text.
                Dim avs = a.Avaliacoes.FindAll(Function(x) x.Disciplina.IsEqual(disc.Disciplina, asl))
                For Each momento In momentos

                    Dim av = avs.Find(Function(x) x.Avaliacao.MomentoAvaliacao = momento.Id.ToString)

                    Dim Sigla As String = ""
                    Dim Obs As String = ""
                    ' A missing rating, a null Avaliacao or a null EficaciaMedidas leaves both
                    ' values empty. A cell is still added, so columns stay aligned with the
                    ' headers.
                    If Not av Is Nothing AndAlso Not av.Avaliacao Is Nothing AndAlso Not av.Avaliacao.EficaciaMedidas Is Nothing Then
                        Sigla = av.Avaliacao.EficaciaMedidas.Sigla
                        Obs = av.Avaliacao.Obs
                    End If
                    lista.Add(GetCell(Sigla))
                    ' The remarks cell is written only in single-period mode, filling the
                    ' second column of that subject's two-column span.
                    If mostraColunaObs Then
                        lista.Add(GetCell_LeftAligned(Obs))
                    End If
                Next
            Next
            wk.AddRow(lista.ToArray, 11)
        Next
        AddEmptyRow(wk)
        ' The ratings legend is placed after a blank spacer row and spans the full table
        ' width.
        wk.AddRowSemFormatacao({GetCell_LeftAligned(DL54_AvaliacaoMedidas.GetAllAsLegenda, numColumns)}, 10)

        Return wk
    End Function

    Private Shared Sub AddEmptyRow(wk As PrettyXLSX)
        ' A single empty cell with font size 10 acts as a visual spacer row.
        wk.AddRowSemFormatacao({GetCell("")}, 10)
    End Sub

    Private Shared Function GetCell_Header(valor As String, colSpan As Integer) As Cell
        ' Headers use colour index 31, centred text and no borders, while other cells default
        ' to colour 64.
        Return GetCell(valor, 31, colSpan, HorizontalAlignment.Center, False)
    End Function
    Private Shared Function GetCell_SubHeader(valor As String) As Cell
        Return GetCell(valor, 64, 1, HorizontalAlignment.Center, False)
    End Function

    Private Shared Function GetCell(valor As String) As Cell
        Return GetCell(valor, 64)
    End Function
    Private Shared Function GetCell_LeftAligned(valor As String, colSpan As Integer) As Cell
        Return GetCell(valor, 64, colSpan, HorizontalAlignment.LeftAligned, True)
    End Function
    Private Shared Function GetCell_LeftAligned(valor As String) As Cell
        Return GetCell(valor, 64, 1, HorizontalAlignment.LeftAligned, True)
    End Function

    Private Shared Function GetCell(valor As String, colorIndex As Short) As Cell
        ' This overload defaults to a one-column, centred cell with borders, as used for the
        ' rating cells.
        Return GetCell(valor, colorIndex, 1, HorizontalAlignment.Center, True)
    End Function
    Private Shared Function GetCell(valor As String, colorIndex As Short, colSpan As Integer) As Cell
        Return GetCell(valor, colorIndex, colSpan, HorizontalAlignment.Center, True)
    End Function
    Private Shared Function GetCell(valor As String, colorIndex As Short, colSpan As Integer, alignment As HorizontalAlignment, showBorders As Boolean) As Cell
        ' Every overload ends here, so all cells are built by this one constructor call and
        ' the ShowBorders setting.
        Return New Cell(valor, colSpan, colorIndex, alignment) With {.ShowBorders = showBorders}
    End Function

End Class
