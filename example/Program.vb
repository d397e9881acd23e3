' Saves, lists, reorders, deactivates and deletes measures of a school year, stores a pupil's case
' with decided measures and a published RTP, then consults it as the rest of the system would.
Imports DL54
Imports DL54.API
Imports GalmelioDal
Imports GalmelioDal.IdentOrmModel

Module Program

    Sub Main()
        ' A school year of its own for each run, so that reruns do not mix their measures.
        Dim ano = 2000 + DateTime.Now.Second + 60 * (DateTime.Now.Minute Mod 10)
        Dim user = "exemplo", ip = "127.0.0.1"

        ' Arguments follow the DL54_Medida constructor: Id 0, description, category, official,
        ' active, order, internal code, year and a pupil count of 0. The case rows below use the
        ' Id of the measure that comes back.
        Dim tutoria = DL54_MedidasService.Save(New DL54_Medida(0, "Tutoria", DL54_Medida_Categoria.Seletivas, True, True, 1, 0, ano, 0), user, ip)
        Dim apoio = DL54_MedidasService.Save(New DL54_Medida(0, "Apoio psicopedagógico", DL54_Medida_Categoria.Universais, True, True, 1, 0, ano, 0), user, ip)
        Dim antecipacao = DL54_MedidasService.Save(New DL54_Medida(0, "Antecipação e reforço", DL54_Medida_Categoria.Seletivas, True, True, 2, 0, ano, 0), user, ip)
        Dim extra = DL54_MedidasService.Save(New DL54_Medida(0, "Medida por apagar", DL54_Medida_Categoria.Adicionais, False, True, 1, 0, ano, 0), user, ip)
        Listar($"Medidas de {ano}", ano)

        tutoria.Ordem = 3
        ' Only tutoria is passed, carrying its new order 3.
        DL54_MedidasService.UpdateOrdem({tutoria}.ToList, user, ip)
        DL54_MedidasService.AtivarDesativar(ano, antecipacao.Id, antecipacao.Descricao, False, user, ip)
        Console.WriteLine($"Em uso '{extra.Descricao}': {DL54_MedidasService.IsEmUso(extra.Id)}")
        DL54_MedidasService.Delete(extra, user, ip)
        Listar("Depois de reordenar, desativar e apagar", ano)

        ' Ten times the year keeps pupils of different runs apart; year 2445 gives pupil 24450,
        ' and 24451 is a pupil with no case.
        Dim idAluno = ano * 10
        ' IdentDataConnection.Save returns the same row, so processo.Id holds the Id that the
        ' insert set. Only RTP_Publicado is set, so PEI and PIT stay unpublished.
        Dim processo = IdentDataConnection.Save(New DL54_Processo With {.IdAluno = idAluno, .AnoLetivo = ano, .Ativo = True, .RTP_Publicado = True}, user)
        ' The antecipacao row is not decided, so queries over decided measures, such as
        ' DL54_Service.GetMedidasAlunosDecididas, leave it out. The Boolean result, False after a
        ' rollback, is ignored here.
        IdentDataConnection.SaveAllWithTransaction({
            New DL54_ProcessoMedidas With {.IdProcesso = processo.Id, .IdMedida = tutoria.Id, .Decidida = True},
            New DL54_ProcessoMedidas With {.IdProcesso = processo.Id, .IdMedida = apoio.Id, .Decidida = True},
            New DL54_ProcessoMedidas With {.IdProcesso = processo.Id, .IdMedida = antecipacao.Id, .Decidida = False}}, user)

        Dim dados = ApiConsultaService.GetDados(idAluno, ano)
        Console.WriteLine($"GetDados do aluno {idAluno}: RTP {dados.MostraRTP}, PEI {dados.MostraPEI}, PIT {dados.MostraPIT}")
        For Each m In dados.Medidas
            Console.WriteLine($"  {m.Categoria} {m.Ordem}. {m.Descricao}")
        Next

        Dim pdf = ApiConsultaService.GetRPT(idAluno, ano)
        IO.File.WriteAllBytes("RTP.pdf", pdf)
        Console.WriteLine($"GetRPT: {pdf.Length} bytes escritos em RTP.pdf")
        Console.WriteLine($"GetPEI é Nothing: {ApiConsultaService.GetPEI(idAluno, ano) Is Nothing}")

        For Each e In DL54_EstatisticaService.GetAlunosCategoriaMedidas(ano, {idAluno, idAluno + 1}.ToList)
            Console.WriteLine($"Aluno {e.IdAluno}: {String.Join(", ", e.CategoriasMedidas.Select(Function(c) c.NomePlural))}")
        Next
        Console.WriteLine($"Aluno {idAluno + 1} não tem processo, por isso não aparece.")
    End Sub

    Private Sub Listar(titulo As String, ano As Integer)
        Console.WriteLine(titulo)
        ' Sorting by category number and then by order groups the lines as Universais, Seletivas,
        ' Adicionais.
        For Each m In DL54_MedidasService.Load(ano).OrderBy(Function(x) x.Categoria.Id).ThenBy(Function(x) x.Ordem)
            Console.WriteLine($"  [{m.Id}] {m.CategoriaPlural} {m.Ordem}. {m.Descricao} (ativa: {m.Ativa})")
        Next
    End Sub

End Module
