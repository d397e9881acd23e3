' Tests for the measures catalogue service: saving and logging, loading variants, activation
' cascades, deletion and in-use checks, reordering, internal codes, cross-year mapping and
' recovery from another year. Nova saves through the service with a fixed user and IP and returns
' the stored measure with its Id. Logs reads back a year's log actions in insertion order, so a
' test can assert exactly which changes were logged and in what sequence. Each test uses its own
' year number, so its counts and logs are not mixed with rows from other tests;
' ConsultaEstatisticaTests also builds its measures through Nova.
Imports DL54_Medida_Db = GalmelioDal.IdentOrmModel.DL54_Medida

''' <summary>The measures catalogue (jobs 1 to 6); each test takes its own school year.</summary>
Public Class MedidasServiceTests

    Private Const U As String = "teste", Ip As String = "10.0.0.1"

    Friend Shared Function Nova(ano As Integer, descricao As String, categoria As DL54_Medida_Categoria, Optional ordem As Integer = 1,
                                Optional ativa As Boolean = True, Optional codigo As Integer = 0, Optional oficial As Boolean = True) As DL54_Medida
        Return DL54_MedidasService.Save(New DL54_Medida(0, descricao, categoria, oficial, ativa, ordem, codigo, ano, 0), U, Ip)
    End Function

    Private Shared Function Logs(ano As Integer) As List(Of String)
        ' Ordering by Id gives the actions in the order they were written.
        Return IdentDataConnection.Select(Of DL54_ConfigLog)(Function(x) x.AnoLetivo = ano).OrderBy(Function(x) x.Id).Select(Function(x) x.Acao).ToList
    End Function

    <Fact>
    Public Sub Save_CreatesWithIdAndLog_ThenLogsRenameAndDeactivationOnly()
        ' Order 900 is above the orders the other tests use, so the next order for category 3,
        ' which ExisteMedida shows is the one Adicionais matches, is expected to be 901.
        Dim m = Nova(3001, "Tutoria", DL54_Medida_Categoria.Adicionais, ordem:=900)
        Assert.NotEqual(0, m.Id)
        Dim lida = DL54_MedidasService.Load(3001).Single
        Assert.Equal((m.Id, "Tutoria", "Adicionais"), (lida.Id, lida.Descricao, lida.CategoriaPlural))
        Assert.Equal("teste (10.0.0.1)", IdentDataConnection.FirstOrDefault(Of DL54_Medida_Db)(Function(x) x.Id = m.Id).ModifiedBy)
        Assert.True(DL54_MedidasService.ExisteMedida(3001, 3, "Tutoria"))
        Assert.False(DL54_MedidasService.ExisteMedida(3001, 2, "Tutoria"))
        Assert.Equal(901, DL54_MedidasService.GetNextOrdem(3))

        ' A change only in surrounding spaces is saved but not logged. The later rename entry
        ' shows the old value " Tutoria " with its spaces.
        m.Descricao = " Tutoria "
        DL54_MedidasService.Save(m, U, Ip)
        m.Descricao = "Tutoria de pares"
        m.Ativa = False
        DL54_MedidasService.Save(m, U, Ip)

        ' One save that both renames and deactivates is expected to log the deactivation before
        ' the rename.
        Assert.Equal({"Criada: Tutoria", "Desativada: Tutoria de pares", "Alterada de:  Tutoria  para: Tutoria de pares"}, Logs(3001))
        ' Load without a filter still returns the now inactive measure.
        Assert.Single(DL54_MedidasService.Load(3001))
    End Sub

    <Fact>
    Public Sub Load_VariantsFilterByYearActiveIdsAndAccommodations()
        Dim a = Nova(3002, "A", DL54_Medida_Categoria.Universais)
        Dim b = Nova(3002, "B", DL54_Medida_Categoria.Seletivas, ativa:=False)
        Dim c = Nova(3002, "C", DL54_Medida_Categoria.Seletivas, ativa:=False)
        ' This accommodation makes b the only measure with sub-measures in 3002.
        IdentDataConnection.Save(New DL54_Acomodacao With {.IdMedida = b.Id, .AnoLetivo = 3002, .Ativa = True}, U)

        Assert.Equal({a.Id}, DL54_MedidasService.Load(3002, True).Select(Function(x) x.Id))
        Assert.Equal({b.Id, c.Id}, DL54_MedidasService.Load(3002, False).Select(Function(x) x.Id).OrderBy(Function(x) x))
        ' LoadAtivas adds the listed inactive measures to the active ones; with Nothing only
        ' active ones come back.
        Assert.Equal({a.Id, b.Id}, DL54_MedidasService.LoadAtivas(3002, {b.Id}.ToList).Select(Function(x) x.Id).OrderBy(Function(x) x))
        Assert.Equal({a.Id}, DL54_MedidasService.LoadAtivas(3002, Nothing).Select(Function(x) x.Id))
        Assert.Equal("C", DL54_MedidasService.LoadById(c.Id).Descricao)
        Assert.Null(DL54_MedidasService.LoadById(-1))
        Assert.Equal({b.Id}, DL54_MedidasService.LoadMedidasComSubMedidas(3002).Select(Function(x) x.Id))
        Assert.Empty(DL54_MedidasService.LoadMedidasComSubMedidas(3099))
    End Sub

    <Fact>
    Public Sub AtivarDesativar_DeactivationCascades_ActivationChangesMeasureOnly()
        Dim m = Nova(3003, "Apoio", DL54_Medida_Categoria.Seletivas)
        ' The category link has no year field, so the deactivation cascade reaches it by measure
        ' Id alone.
        IdentDataConnection.Save(New DL54_AcomodacaoCategoria With {.IdMedida = m.Id, .Ativa = True}, U)
        IdentDataConnection.Save(New DL54_Acomodacao With {.IdMedida = m.Id, .AnoLetivo = 3003, .Ativa = True}, U)

        ' Deactivation is expected to switch off the measure and both kinds of accommodation row.
        DL54_MedidasService.AtivarDesativar(3003, m.Id, m.Descricao, False, U, Ip)
        Assert.False(DL54_MedidasService.LoadById(m.Id).Ativa)
        Assert.False(IdentDataConnection.Any(Of DL54_AcomodacaoCategoria)(Function(x) x.IdMedida = m.Id AndAlso x.Ativa))
        Assert.False(IdentDataConnection.Any(Of DL54_Acomodacao)(Function(x) x.IdMedida = m.Id AndAlso x.Ativa))

        ' Reactivation restores only the measure; its accommodations stay inactive.
        DL54_MedidasService.AtivarDesativar(3003, m.Id, m.Descricao, True, U, Ip)
        Assert.True(DL54_MedidasService.LoadById(m.Id).Ativa)
        Assert.False(IdentDataConnection.Any(Of DL54_Acomodacao)(Function(x) x.IdMedida = m.Id AndAlso x.Ativa))
        Assert.Equal({"Criada: Apoio", "Desativada: Apoio", "Ativada: Apoio"}, Logs(3003))
    End Sub

    <Fact>
    Public Sub Delete_Cascades_AndIsEmUsoLooksAtCasesThenPupilAccommodations()
        Dim livre = Nova(3004, "Livre", DL54_Medida_Categoria.Universais)
        Dim doProcesso = Nova(3004, "Do processo", DL54_Medida_Categoria.Universais)
        Dim doAluno = Nova(3004, "Do aluno", DL54_Medida_Categoria.Universais)
        ' A case link or a pupil accommodation each marks a measure as in use. Process Id 1 needs
        ' no matching case row.
        IdentDataConnection.Save(New DL54_ProcessoMedidas With {.IdProcesso = 1, .IdMedida = doProcesso.Id}, U)
        IdentDataConnection.Save(New DL54_AlunoAcomodacao With {.IdProcesso = 1, .IdMedida = doAluno.Id}, U)
        IdentDataConnection.Save(New DL54_AcomodacaoCategoria With {.IdMedida = livre.Id, .Ativa = True}, U)
        IdentDataConnection.Save(New DL54_Acomodacao With {.IdMedida = livre.Id, .AnoLetivo = 3004, .Ativa = True}, U)

        ' livre has only catalogue accommodations, which do not count as use.
        Assert.Equal({False, True, True}, {livre, doProcesso, doAluno}.Select(Function(x) DL54_MedidasService.IsEmUso(x.Id)))

        ' Delete removes the measure and its accommodation rows, leaves the other two measures and
        ' logs "Apagada".
        DL54_MedidasService.Delete(livre, U, Ip)
        Assert.Null(DL54_MedidasService.LoadById(livre.Id))
        Assert.False(IdentDataConnection.Any(Of DL54_AcomodacaoCategoria)(Function(x) x.IdMedida = livre.Id))
        Assert.False(IdentDataConnection.Any(Of DL54_Acomodacao)(Function(x) x.IdMedida = livre.Id))
        Assert.Equal(2, DL54_MedidasService.Load(3004).Count)
        Assert.Equal("Apagada: Livre", Logs(3004).Last)
    End Sub

    <Fact>
    Public Sub UpdateOrdem_ChangesOrder_AndNameLookupsReadIt()
        Dim a = Nova(3005, "A", DL54_Medida_Categoria.Universais, ordem:=1)
        Dim b = Nova(3005, "B", DL54_Medida_Categoria.Adicionais, ordem:=2)
        a.Ordem = 7
        ' Only a's order changes; b is sent unchanged and keeps 2.
        DL54_MedidasService.UpdateOrdem({a, b}.ToList, U, Ip)

        Dim nomes = DL54_MedidasService.GetNomeOrdemMedidasDictionary({a.Id, b.Id})
        Assert.Equal(("A", 7, 1), (nomes(a.Id).Descricao, nomes(a.Id).Ordem, nomes(a.Id).IdCategoria))
        Assert.Equal(2, nomes(b.Id).Ordem)
        Assert.Equal("B", DL54_MedidasService.GetNomesMedidas({a.Id, b.Id})(b.Id))
        ' A Nothing list of Ids gives an empty result.
        Assert.Empty(DL54_MedidasService.GetNomeOrdemMedidas(Nothing))
    End Sub

    <Fact>
    Public Sub InternalCodes_FindOfficialMeasuresAndMapAcrossYears()
        Dim oficial = Nova(3006, "Acomodações curriculares", DL54_Medida_Categoria.Universais, codigo:=DL54_MedidasService.CodInternoAcomodacoesCurriculares)
        Nova(3006, "Acomodações (cópia)", DL54_Medida_Categoria.Universais, codigo:=DL54_MedidasService.CodInternoAcomodacoesCurriculares, oficial:=False)
        Dim pit = Nova(3006, "PIT", DL54_Medida_Categoria.Adicionais, codigo:=DL54_MedidasService.CodInternoPIT, ativa:=False)
        Dim semCodigo = Nova(3006, "Sem código", DL54_Medida_Categoria.Seletivas)
        Dim pitTo = Nova(3007, "PIT novo", DL54_Medida_Categoria.Adicionais, codigo:=DL54_MedidasService.CodInternoPIT)
        Dim semCodigoTo = Nova(3007, "Sem código", DL54_Medida_Categoria.Seletivas)
        Nova(3007, "Sem código", DL54_Medida_Categoria.Universais)

        Assert.Equal(oficial.Id, DL54_MedidasService.GetIdMedidaAcomodacoesCurriculares(3006))
        Assert.True(DL54_MedidasService.IsMedidaAcomodacoesCurricularesAtiva(3006))
        ' Year 3007 has no measure with that code.
        Assert.False(DL54_MedidasService.IsMedidaAcomodacoesCurricularesAtiva(3007))
        ' The keys are the two codes used above, with two measures under the
        ' curricular-accommodations code. Code 14 has no measure in 3006 and is omitted.
        Dim codigos = DL54_MedidasService.GetCodsInternosEMedidasAssociadas(3006, {2, 13, 14})
        Assert.Equal({2, 13}, codigos.Keys.OrderBy(Function(x) x))
        Assert.Equal(2, codigos(2).Count)
        ' The lookup by code also returns the inactive PIT measure.
        Assert.Equal({pit.Id}, DL54_MedidasService.LoadByCodigoInterno(3006, {13}).Select(Function(x) x.Id))
        ' pit maps by code despite its new description. semCodigo maps by description and category
        ' to the Seletivas one, not the Universais twin. oficial has no counterpart in 3007 and is
        ' left out.
        Dim mapa = DL54_MedidasService.GetIdsMedidasFromTo(3007, {oficial.Id, pit.Id, semCodigo.Id})
        Assert.Equal({pit.Id, semCodigo.Id}, mapa.Keys.OrderBy(Function(x) x))
        Assert.Equal((pitTo.Id, semCodigoTo.Id), (mapa(pit.Id), mapa(semCodigo.Id)))

        Dim estado = DL54_MedidasService.GetTiposCategoriasByIdsMedidas({oficial.Id, pit.Id})
        ' Universais from oficial and Adicionais from pit; an empty Id list leaves every flag
        ' False.
        Assert.Equal((True, False, True), (estado.TemUniversais, estado.TemSeletivas, estado.TemAdicionais))
        Assert.False(DL54_MedidasService.GetTiposCategoriasByIdsMedidas({}).TemUniversais)
        Assert.True(DL54_MedidasService.TemMedidasOficiaisNoAno(3006))
        Assert.False(DL54_MedidasService.TemRegistosNoAno(3098))
    End Sub

    <Fact>
    Public Sub RecuperarDeAno_UpdatesNormalizedMatchesAndCreatesTheRest()
        ' The source name differs from the target only by extra spaces and an accent, and is
        ' expected to match it after normalization.
        Nova(3008, "Apoio  à   leitura", DL54_Medida_Categoria.Universais, ordem:=4, ativa:=False)
        Nova(3008, "Tutoria", DL54_Medida_Categoria.Seletivas, ordem:=2)
        Dim existente = Nova(3009, "Apoio a leitura", DL54_Medida_Categoria.Universais, ordem:=1)

        Dim r = DL54_MedidasService.RecuperarDeAno(3008, 3009, U, Ip)
        Assert.True(r.IsValid)
        Dim destino = DL54_MedidasService.Load(3009).OrderBy(Function(x) x.Id).ToList
        Assert.Equal(2, destino.Count)
        ' The matched target keeps its Id and description but takes order 4 and the inactive state
        ' from the source. Tutoria has no match and is created, and the source year keeps both of
        ' its measures.
        Assert.Equal((existente.Id, "Apoio a leitura", 4, False), (destino(0).Id, destino(0).Descricao, destino(0).Ordem, destino(0).Ativa))
        Assert.Equal(("Tutoria", "Seletivas"), (destino(1).Descricao, destino(1).CategoriaPlural))
        Assert.Equal(2, DL54_MedidasService.Load(3008).Count)
        Assert.Equal("Recuperada do ano anterior", Logs(3009).Last)

        ' A source year with no measures fails with a message and changes nothing.
        Dim vazio = DL54_MedidasService.RecuperarDeAno(3097, 3009, U, Ip)
        Assert.Equal((False, "Não existem medidas a recuperar."), (vazio.IsValid, vazio.Message))
    End Sub

End Class
