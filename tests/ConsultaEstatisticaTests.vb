' Tests that store measures, cases and decisions under a school year of their own, then check four
' things: query translation, pupil consultation data and its report PDF, per-pupil category
' statistics, and the formatted subjects line. NovoProcesso and Decidir insert the case rows and
' case–measure links the services read. TextoPdf turns a generated report back into text so
' assertions can search it. Measures come from MedidasServiceTests.Nova, so they go through the
' catalogue service rather than raw inserts.
Imports System.IO
Imports DL54.API
Imports PdfSharpCore.Pdf.Content
Imports PdfSharpCore.Pdf.Content.Objects
Imports PdfSharpCore.Pdf.IO
Imports ServiceStack.OrmLite
Imports DL54_Medida_Db = GalmelioDal.IdentOrmModel.DL54_Medida

''' <summary>The ORM translation, pupil consultation and reports, statistics and the subjects line.</summary>
Public Class ConsultaEstatisticaTests

    ''' <summary>
    ''' Returns the new case Id. rtp sets the published-report flag, and ativo:=False makes an
    ''' inactive case that the consultation and statistics tests expect to be ignored.
    ''' </summary>
    Private Shared Function NovoProcesso(ano As Integer, idAluno As Integer, Optional rtp As Boolean = False, Optional ativo As Boolean = True) As Integer
        Return IdentDataConnection.Save(New DL54_Processo With {.IdAluno = idAluno, .AnoLetivo = ano, .Ativo = ativo, .RTP_Publicado = rtp}, "teste").Id
    End Function

    ''' <summary>
    ''' With decidida False the measure stays pending, and the tests below expect pending measures
    ''' to be left out of the data, the report and the statistics.
    ''' </summary>
    Private Shared Sub Decidir(idProcesso As Integer, medida As DL54_Medida, decidida As Boolean)
        IdentDataConnection.Save(New DL54_ProcessoMedidas With {.IdProcesso = idProcesso, .IdMedida = medida.Id, .Decidida = decidida}, "teste")
    End Sub

    ''' <summary>
    ''' Reads only page 0, opened in Import mode for reading. The CString operands of every operator
    ''' are joined with line feeds, so text drawn by separate show operators lands on separate lines
    ''' and assertions match fragments with Contains.
    ''' </summary>
    Private Shared Function TextoPdf(pdf As Byte()) As String
        Dim doc = PdfReader.Open(New MemoryStream(pdf), PdfDocumentOpenMode.Import)
        Dim textos As New List(Of String)
        Dim conteudo = ContentReader.ReadContent(doc.Pages(0))
        For i = 0 To conteudo.Count - 1
            Dim op = TryCast(conteudo(i), COperator)
            ' For items that are not operators, op is Nothing, so the bound becomes -1 and the
            ' inner loop never runs; If short-circuits, so op.Operands is not read.
            For j = 0 To If(op Is Nothing, 0, op.Operands.Count) - 1
                If TypeOf op.Operands(j) Is CString Then textos.Add(DirectCast(op.Operands(j), CString).Value)
            Next
        Next
        Return String.Join(vbLf, textos)
    End Function

    <Fact>
    Public Sub Predicate_WithCapturedValueSqlInAndNot_SelectsTheRightRows()
        Dim a = MedidasServiceTests.Nova(3101, "O'Neil \ a", DL54_Medida_Categoria.Universais)
        Dim b = MedidasServiceTests.Nova(3101, "B", DL54_Medida_Categoria.Universais, ativa:=False)
        MedidasServiceTests.Nova(3101, "C", DL54_Medida_Categoria.Universais, ativa:=False)
        Dim ids = {a.Id, b.Id}.ToList
        Dim ano = 3101

        ' Of the three measures in year 3101, only B is both inactive and in ids; C is inactive
        ' but not listed.
        Assert.Equal({b.Id}, IdentDataConnection.Select(Of DL54_Medida_Db)(Function(x) x.AnoLetivo = ano AndAlso Not x.Ativa AndAlso Sql.In(x.Id, ids)).Select(Function(x) x.Id))
        ' Excluding a leaves B and C.
        Assert.Equal(2, IdentDataConnection.Select(Of DL54_Medida_Db)(Function(x) x.AnoLetivo = ano AndAlso Not Sql.In(x.Id, {a.Id})).Count)
        ' An empty list inside Sql.In must yield no rows rather than fail.
        Assert.Empty(IdentDataConnection.Select(Of DL54_Medida_Db)(Function(x) Sql.In(x.Id, New List(Of Integer))))
        ' The OrElse branch never matches, so only the description comparison selects a.
        Assert.Equal({a.Id}, IdentDataConnection.Select(Of DL54_Medida_Db)(Function(x) x.Descricao = a.Descricao OrElse x.Id < 0).Select(Function(x) x.Id))
        Assert.Equal("O'Neil \ a", DL54_MedidasService.GetNomesMedidas({a.Id})(a.Id))
        Using db = IdentDataConnection.DBFactory.OpenDbConnection
            ' Built directly on an OrmLite expression; distinct Ids with a different description
            ' in year 3101 are B and C.
            Dim q = db.CreateExpression(Of DL54_Medida_Db)().SelectDistinct(Function(x) x.Id).Where(Function(x) x.Descricao <> a.Descricao AndAlso x.AnoLetivo = ano)
            Assert.Equal(2, db.SqlList(Of Integer)(q.ToSelectStatement()).Count)
        End Using
    End Sub

    <Fact>
    Public Sub Consulta_GivesDecidedMeasuresFlagsAndPublishedReportOnly()
        Dim tutoria = MedidasServiceTests.Nova(3102, "Tutoria", DL54_Medida_Categoria.Seletivas, ordem:=2)
        Dim apoio = MedidasServiceTests.Nova(3102, "Apoio psicopedagógico", DL54_Medida_Categoria.Universais, ordem:=1)
        Dim outra = MedidasServiceTests.Nova(3102, "Por decidir", DL54_Medida_Categoria.Adicionais)
        ' This inactive case for the same pupil and year must not hide the active one created
        ' next.
        NovoProcesso(3102, 51, rtp:=True, ativo:=False)
        Dim p = NovoProcesso(3102, 51, rtp:=True)
        Decidir(p, tutoria, True)
        Decidir(p, apoio, True)
        Decidir(p, outra, False)

        Dim dados = ApiConsultaService.GetDados(51, 3102)
        ' Expected order is Universais/1 before Seletivas/2, although tutoria was inserted first;
        ' the undecided measure is absent.
        Assert.Equal({"Universais 1 Apoio psicopedagógico", "Seletivas 2 Tutoria"}, dados.Medidas.Select(Function(x) $"{x.Categoria} {x.Ordem} {x.Descricao}"))
        ' Only RTP is shown because only RTP_Publicado was set.
        Assert.Equal((True, False, False), (dados.MostraRTP, dados.MostraPEI, dados.MostraPIT))

        Dim texto = TextoPdf(ApiConsultaService.GetRPT(51, 3102))
        Assert.Contains("Relatório Técnico-Pedagógico", texto)
        Assert.Contains("CS24", texto)
        Assert.Contains("Aluno 51 - Ano letivo 3102", texto)
        Assert.Contains("Tutoria", texto)
        Assert.Contains("Apoio psicopedagógico", texto)
        Assert.DoesNotContain("Por decidir", texto)
        ' No PEI applies, so GetPEI gives Nothing.
        Assert.Null(ApiConsultaService.GetPEI(51, 3102))

        ' Pupil 52 has no case: no measures, every flag False and no report.
        Dim semProcesso = ApiConsultaService.GetDados(52, 3102)
        Assert.Empty(semProcesso.Medidas)
        Assert.Equal((False, False, False), (semProcesso.MostraRTP, semProcesso.MostraPEI, semProcesso.MostraPIT))
        Assert.Null(ApiConsultaService.GetRPT(52, 3102))
    End Sub

    <Fact>
    Public Sub Estatistica_GivesCategoriesPerPupilInCallersOrder()
        Dim universal = MedidasServiceTests.Nova(3103, "U", DL54_Medida_Categoria.Universais)
        Dim seletiva = MedidasServiceTests.Nova(3103, "S", DL54_Medida_Categoria.Seletivas)
        Dim adicional = MedidasServiceTests.Nova(3103, "A", DL54_Medida_Categoria.Adicionais)
        Dim p1 = NovoProcesso(3103, 61)
        Decidir(p1, universal, True)
        Decidir(p1, adicional, False)
        Dim p2 = NovoProcesso(3103, 62)
        Decidir(p2, seletiva, True)
        Decidir(p2, adicional, True)
        Decidir(NovoProcesso(3103, 63, ativo:=False), universal, True)

        ' Pupil 63 has only an inactive case and is dropped. The result keeps the caller's order
        ' (62 before 61), and pupil 61's pending Adicionais decision does not count.
        Dim r = DL54_EstatisticaService.GetAlunosCategoriaMedidas(3103, {62, 63, 61}.ToList)
        Assert.Equal({62, 61}, r.Select(Function(x) x.IdAluno))
        ' The categories are sorted before comparing because their order is not part of the
        ' contract.
        Assert.Equal({"Adicionais", "Seletivas"}, r(0).CategoriasMedidas.Select(Function(c) c.NomePlural).OrderBy(Function(x) x))
        Assert.Equal({"Universais"}, r(1).CategoriasMedidas.Select(Function(c) c.NomePlural))
        Assert.Empty(DL54_EstatisticaService.GetAlunosCategoriaMedidas(3103, New List(Of Integer)))
    End Sub

    <Fact>
    Public Sub Disciplinas_LineUsesShortOrFullNames()
        ' GetAlunoDisciplinasFormatted(True) uses Sigla and the default uses NomeExtenso, in the
        ' form "Processo - Nome (a, b)".
        Dim a As New DL54_EstatisticaAlunoDisciplinas With {.Processo = "P12", .NomeAluno = "Ana",
            .Disciplinas = {New DL54_DisciplinaSimplesComNome With {.Sigla = "PT", .NomeExtenso = "Português"},
                            New DL54_DisciplinaSimplesComNome With {.Sigla = "MAT", .NomeExtenso = "Matemática"}}.ToList}
        Assert.Equal("P12 - Ana (PT, MAT)", a.GetAlunoDisciplinasFormatted(True))
        Assert.Equal("P12 - Ana (Português, Matemática)", a.GetAlunoDisciplinasFormatted())
    End Sub

End Class
