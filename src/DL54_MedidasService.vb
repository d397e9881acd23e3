' Manages the inclusive-education support measures stored per school year: loading, saving,
' ordering, activating, deleting and copying them from one year to another. The Load variants
' build their query and pass the rows to BuildMedidas, which turns database rows into DL54_Medida
' objects. Changes go through Save, AtivarDesativar, Delete, UpdateOrdem and RecuperarDeAno. All
' of these except UpdateOrdem write an entry through DL54_ConfigLogService after the database
' work. Fixed internal codes identify specific measures across years regardless of their editable
' descriptions, and year-to-year mapping relies on those codes or, when absent, on description and
' category.
Imports System.Data
Imports i9.ExcelManager
Imports GalmelioDal
Imports GalmelioDal.IdentOrmModel
Imports GalmelioServices
Imports GalmelioServices.EnsinoBasico
Imports ServiceStack.OrmLite
Imports GalmelioMais.Avaliacoes
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions
Imports DL54_Medida_Db = GalmelioDal.IdentOrmModel.DL54_Medida

Public Class DL54_MedidasService

    ' Dúvida:
    ' por ter nome demasiado explícito "Acomodações Curriculares" não permite correr outro tipo de medidas nas Secundárias
    ' Optei por definir CodInterno fixo, para conseguir fazer a lógica em relação ao que não depende do utilizador
    Public Const CodInternoAcomodacoesCurriculares As Integer = 2
    ''' <summary>
    ''' Further fixed internal codes for measures that other code must find by code; a
    ''' CodigoInterno of 0 is treated by GetIdsMedidasFromTo as a measure with no fixed code.
    ''' </summary>
    Public Const CodInternoAdaptacoesSignificativas As Integer = 12
    Public Const CodInternoEnsinoEstruturado As Integer = 14
    Public Const CodInternoAutonomiaPessoalSocial As Integer = 15
    Public Const CodInternoPIT As Integer = 13

    ''' <summary>
    ''' Overload that opens and disposes its own connection, for callers that do not already
    ''' hold one.
    ''' </summary>
    Public Shared Function GetIdMedidaAcomodacoesCurriculares(anoLetivo As Integer) As Integer
        Using dbConn = IdentDataConnection.DBFactory.OpenDbConnection
            Return GetIdMedidaAcomodacoesCurriculares(dbConn, anoLetivo)
        End Using
    End Function

    ''' <summary>
    ''' Returns the Id of the official row with the Curricular Accommodations internal code in
    ''' the given year; rows with Oficial false are ignored even if they carry the same code.
    ''' </summary>
    Public Shared Function GetIdMedidaAcomodacoesCurriculares(db As IDbConnection, anoLetivo As Integer) As Integer
        Return db.GetScalar(Of DL54_Medida_Db, Integer)(Function(x) x.Id,
                                                        Function(x) x.AnoLetivo = anoLetivo AndAlso
                                                            x.CodigoInterno = CodInternoAcomodacoesCurriculares AndAlso
                                                            x.Oficial = True)
    End Function

    ''' <summary>
    ''' Unlike GetIdMedidaAcomodacoesCurriculares, this does not filter on Oficial, so any row
    ''' in the year with that internal code can supply the Ativa value.
    ''' </summary>
    Public Shared Function IsMedidaAcomodacoesCurricularesAtiva(anoLetivo As Integer) As Boolean
        Return IdentDataConnection.GetScalar(Of DL54_Medida_Db, Boolean)(Function(x) x.Ativa,
                                                                         Function(w) w.AnoLetivo = anoLetivo AndAlso w.CodigoInterno = CodInternoAcomodacoesCurriculares)
    End Function

    ''' <summary>
    ''' Maps each requested internal code to the Ids of the year's measures carrying it, for
    ''' example codes {2, 12} can give {2: [31], 12: [40, 41]}; codes with no measure in the
    ''' year are absent from the result.
    ''' </summary>
    Friend Shared Function GetCodsInternosEMedidasAssociadas(anoLetivo As Integer,
                                                             codsInternos As IEnumerable(Of Integer)) _
                                                         As Dictionary(Of Integer, List(Of Integer))
        Using dbConn = IdentDataConnection.DBFactory.OpenDbConnection
            Dim q = dbConn.CreateExpression(Of DL54_Medida_Db)().
                    SelectDistinct(Function(x) New With {.cod = x.CodigoInterno, .id = x.Id}).
                    Where(Function(x) x.AnoLetivo = anoLetivo AndAlso Sql.In(x.CodigoInterno, codsInternos))

            ' Lookup groups by the first selected column and collects the second, so the
            ' select order cod then id decides which is key and which is value.
            Return dbConn.Lookup(Of Integer, Integer)(q.ToSelectStatement())
        End Using
    End Function

    ''' <summary>
    ''' Translates measure Ids from another year into the matching Ids in anoLetivoTo; source
    ''' Ids without a match are left out of the dictionary rather than mapped to 0.
    ''' </summary>
    Friend Shared Function GetIdsMedidasFromTo(anoLetivoTo As Integer,
                                               idsMedidasFrom As IEnumerable(Of Integer)) _
                                          As Dictionary(Of Integer, Integer)

        Dim dicIdsMedidas As New Dictionary(Of Integer, Integer)

        Using dbConn = IdentDataConnection.DBFactory.OpenDbConnection
            Dim fromBD = dbConn.GetByIds(Of DL54_Medida_Db)(idsMedidasFrom)
            Dim toBD = Load(anoLetivoTo)
            Dim lookupTo = toBD.ToLookup(Function(x) x.CodigoInterno)

            For Each medida In fromBD
                ' Measures without an internal code are matched on exact description plus
                ' category, because they have no stable code to follow across years.
                If medida.CodigoInterno = 0 Then
                    Dim medidaExistente = toBD.Find(Function(x) x.Descricao = medida.Descricao AndAlso x.Categoria.Id = medida.IdCategoria)
                    If medidaExistente IsNot Nothing Then
                        dicIdsMedidas(medida.Id) = medidaExistente.Id
                    End If
                Else
                    If lookupTo.Contains(medida.CodigoInterno) Then
                        ' When several target measures share the internal code, the first one
                        ' returned by the lookup is used.
                        dicIdsMedidas(medida.Id) = lookupTo(medida.CodigoInterno).FirstOrDefault.Id
                    End If
                End If
            Next
        End Using

        Return dicIdsMedidas
    End Function

    ''' <summary>
    ''' Returns the three categories in a fixed order: Universais, Seletivas, Adicionais.
    ''' </summary>
    Private Shared Function GetCategoriasMedidas() As List(Of DL54_Medida_Categoria)
        Return New List(Of DL54_Medida_Categoria) From {
                                                        DL54_Medida_Categoria.Universais,
                                                        DL54_Medida_Categoria.Seletivas,
                                                        DL54_Medida_Categoria.Adicionais}
    End Function

    ''' <summary>
    ''' Loads only the measures that the year's accommodations refer to, rather than every
    ''' measure of the year.
    ''' </summary>
    Public Shared Function LoadMedidasComSubMedidas(anoLetivo As Integer) As List(Of DL54_Medida)

        ' apanhar as medidas

        Using dbConn = IdentDataConnection.DBFactory.OpenDbConnection
            Dim qA = dbConn.CreateExpression(Of DL54_Acomodacao)().SelectDistinct(Function(x) x.IdMedida).
                    Where(Function(x) x.AnoLetivo = anoLetivo)
            Dim ids = dbConn.SqlList(Of Integer)(qA.ToSelectStatement())

            ' An empty id list returns early, so the Sql.In below is never built with no
            ' values.
            If Not ids.Any Then
                Return New List(Of DL54_Medida)
            End If

            ' The final select filters on Id only; the year restriction comes from the
            ' accommodations query.
            Return BuildMedidas(IdentDataConnection.Select(Of DL54_Medida_Db)(Function(x) Sql.In(x.Id, ids)))
        End Using

    End Function


    Friend Shared Function LoadByCodigoInterno(anoLetivo As Integer, codsInternos As IEnumerable(Of Integer)) As List(Of DL54_Medida)
        ' Null or empty code lists return an empty list without touching the database.
        If codsInternos Is Nothing OrElse Not codsInternos.Any Then
            Return New List(Of DL54_Medida)
        End If

        Return BuildMedidas(IdentDataConnection.Select(Of DL54_Medida_Db)(Function(x) x.AnoLetivo = anoLetivo AndAlso
                                                                                  Sql.In(x.CodigoInterno, codsInternos)))
    End Function

    Public Shared Function LoadById(id As Integer) As DL54_Medida
        ' Returns Nothing when no row has that Id.
        Return LoadByIds({id}).FirstOrDefault
    End Function

    Public Shared Function LoadByIds(ids As IEnumerable(Of Integer)) As List(Of DL54_Medida)
        If ids Is Nothing OrElse Not ids.Any Then
            Return New List(Of DL54_Medida)
        End If

        Return BuildMedidas(IdentDataConnection.Select(Of DL54_Medida_Db)(Function(x) Sql.In(x.Id, ids)))
    End Function

    Public Shared Function Load(anoLetivo As Integer) As List(Of DL54_Medida)
        Return BuildMedidas(IdentDataConnection.Select(Of DL54_Medida_Db)(Function(x) x.AnoLetivo = anoLetivo))
    End Function

    Public Shared Function Load(anoLetivo As Integer, ativas As Boolean) As List(Of DL54_Medida)
        Return BuildMedidas(IdentDataConnection.Select(Of DL54_Medida_Db)(Function(x) x.AnoLetivo = anoLetivo AndAlso
                                                                                  x.Ativa = ativas))
    End Function

    ''' <summary>
    ''' With no extra Ids this is the same as Load with ativas True; otherwise inactive measures
    ''' whose Ids are listed are returned alongside the active ones, so callers can still get
    ''' those measures.
    ''' </summary>
    Public Shared Function LoadAtivas(anoLetivo As Integer, idsACarregarMesmoDesativadas As List(Of Integer)) As List(Of DL54_Medida)
        If idsACarregarMesmoDesativadas Is Nothing OrElse Not idsACarregarMesmoDesativadas.Any Then
            Return Load(anoLetivo, True)
        End If

        Return BuildMedidas(IdentDataConnection.Select(Of DL54_Medida_Db)(Function(x) x.AnoLetivo = anoLetivo AndAlso
                                                                                  (x.Ativa = True OrElse Sql.In(x.Id, idsACarregarMesmoDesativadas))))
    End Function

    ''' <summary>
    ''' Single place where database rows become DL54_Medida objects; the category is resolved
    ''' from IdCategoria through DL54_Medida_Categoria.FromID.
    ''' </summary>
    Friend Shared Function BuildMedidas(fromBD As IEnumerable(Of DL54_Medida_Db)) As List(Of DL54_Medida)
        Return fromBD.Select(Function(m) New DL54_Medida(m.Id, m.Descricao, DL54_Medida_Categoria.FromID(m.IdCategoria), m.Oficial, m.Ativa, m.Ordem, m.CodigoInterno, m.AnoLetivo, 0)).ToList
    End Function

    ''' <summary>
    ''' Sets the measure's Ativa flag and audit fields; the steps are separate statements on one
    ''' connection with no transaction, so a failure midway can leave the measure changed but
    ''' its dependents not.
    ''' </summary>
    Public Shared Sub AtivarDesativar(anoLetivo As Integer, idMedida As Integer, descricao As String, ativa As Boolean, user As String, ip As String)
        Dim u = UtilService.BuildBySubSonic(user, ip, 250)

        Using dbConn = IdentDataConnection.DBFactory.OpenDbConnection
            dbConn.UpdateOnly(Of DL54_Medida_Db)(New DL54_Medida_Db() With {.Ativa = ativa,
                                                                            .ModifiedBy = u,
                                                                            .ModifiedOn = Now},
                                                 Function(x) New With {x.Ativa, x.ModifiedBy, x.ModifiedOn},
                                                 Function(z) z.Id = idMedida)

            ' Deactivation cascades to the accommodation categories and accommodations of this
            ' measure; activation changes only the measure row, so dependents stay inactive
            ' until changed elsewhere.
            If Not ativa Then
                dbConn.UpdateOnly(Of DL54_AcomodacaoCategoria)(New DL54_AcomodacaoCategoria() With {
                                                                .Ativa = ativa,
                                                                .ModifiedBy = u,
                                                                .ModifiedOn = Now},
                                                               Function(x) New With {x.Ativa, x.ModifiedBy, x.ModifiedOn},
                                                               Function(z) z.IdMedida = idMedida)

                dbConn.UpdateOnly(Of DL54_Acomodacao)(New DL54_Acomodacao() With {
                                                            .Ativa = ativa,
                                                            .ModifiedBy = u,
                                                            .ModifiedOn = Now},
                                                      Function(x) New With {x.Ativa, x.ModifiedBy, x.ModifiedOn},
                                                      Function(z) z.IdMedida = idMedida)
            End If
        End Using

        ' Logged after the connection is closed, whether or not any row matched idMedida; the
        ' caller's descricao is what appears in the log.
        DL54_ConfigLogService.AtivadaDesativada("Medidas", ativa, descricao, anoLetivo, user, ip)

    End Sub

    ''' <summary>
    ''' Inserts or updates a measure and logs what changed; the passed object gets the saved Id
    ''' and is returned.
    ''' </summary>
    Public Shared Function Save(m As DL54_Medida, user As String, ip As String) As DL54_Medida
        Dim medida As New DL54_Medida_Db(m.Id, m.Categoria.Id, m.Descricao, m.Oficial, m.Ativa, m.Ordem, m.CodigoInterno, m.AnoLetivo)
        Dim medidaOriginal As DL54_Medida_Db = Nothing

        ' The original row is read before saving so LogDiffs can compare old and new values;
        ' for Id 0 it stays Nothing and the change is logged as a creation.
        If m.Id <> 0 Then
            medidaOriginal = IdentDataConnection.FirstOrDefault(Of DL54_Medida_Db)(Function(x) x.Id = m.Id)
        End If

        Dim r = IdentDataConnection.Save(medida, UtilService.BuildBySubSonic(user, ip, 250))

        ' Copies the Id of the saved row back, so for a new measure the caller receives the Id
        ' the database assigned.
        m.Id = r.Id

        LogDiffs(medidaOriginal, medida, user, ip)

        Return m
    End Function

    ''' <summary>
    ''' Takes the highest Ordem among all rows of the category, without filtering by school
    ''' year.
    ''' </summary>
    Private Shared Function GetMaxOrdem(idCategoria As Integer) As Integer
        Return IdentDataConnection.GetScalar(Of DL54_Medida_Db, Integer)(Function(x) Sql.Max(x.Ordem),
                                                                         Function(w) w.IdCategoria = idCategoria)
    End Function

    Public Shared Function GetNextOrdem(idCategoria As Integer) As Integer
        ' For example, if the category's highest Ordem is 4, the next measure gets 5.
        Return GetMaxOrdem(idCategoria) + 1
    End Function

    ''' <summary>
    ''' Removes the measure first and then its accommodation categories and accommodations, as
    ''' separate statements without a transaction; the log uses the description from the passed
    ''' object.
    ''' </summary>
    Public Shared Sub Delete(m As DL54_Medida, user As String, ip As String)
        Using dbConn = IdentDataConnection.DBFactory.OpenDbConnection
            dbConn.DeleteByIdParam(Of DL54_Medida_Db)(m.Id)

            dbConn.Delete(Of DL54_AcomodacaoCategoria)(Function(x) x.IdMedida = m.Id)
            dbConn.Delete(Of DL54_Acomodacao)(Function(x) x.IdMedida = m.Id)
        End Using

        DL54_ConfigLogService.Apagada("Medidas", m.Descricao, m.AnoLetivo, user, ip)
    End Sub

    ''' <summary>
    ''' Sql.In with a single description works as an equality test on the exact text, within the
    ''' given year and category.
    ''' </summary>
    Public Shared Function ExisteMedida(anoLetivo As Integer, idCategoria As Integer, descricao As String) As Boolean
        Return IdentDataConnection.Any(Of DL54_Medida_Db)(Function(x) x.AnoLetivo = anoLetivo AndAlso
                                                              x.IdCategoria = idCategoria AndAlso
                                                              Sql.In(x.Descricao, descricao))
    End Function

    ''' <summary>
    ''' Checks process measures first and only asks DL54_AcomodacoesService when no process uses
    ''' the measure, saving the second query when the first already answers.
    ''' </summary>
    Public Shared Function IsEmUso(idMedida As Integer) As Boolean
        Dim emUso = IdentDataConnection.Any(Of DL54_ProcessoMedidas)(Function(x) x.IdMedida = idMedida)

        If Not emUso Then
            emUso = DL54_AcomodacoesService.IsMedidaEmUso(idMedida)
        End If

        Return emUso
    End Function

    ''' <summary>
    ''' Grouping by Id keeps the first Ordem for a duplicated Id, so ToDictionary does not
    ''' throw; for example two entries for Id 7 with Ordem 1 and 3 give {7: 1}.
    ''' </summary>
    Public Shared Sub UpdateOrdem(medidas As List(Of DL54_Medida), user As String, ip As String)
        UpdateOrdem(medidas.GroupBy(Function(x) x.Id).ToDictionary(Function(x) x.Key, Function(z) z.First.Ordem), user, ip)
    End Sub

    ''' <summary>
    ''' Runs one UpdateOnly per entry on a shared connection, without a transaction and without
    ''' a log entry.
    ''' </summary>
    Private Shared Sub UpdateOrdem(idsOrdens As Dictionary(Of Integer, Integer), user As String, ip As String)
        Dim u = UtilService.BuildBySubSonic(user, ip, 250)

        Using dbConn = IdentDataConnection.DBFactory.OpenDbConnection()
            For Each dic In idsOrdens
                Dim idMedida = dic.Key
                Dim ordem = dic.Value

                dbConn.UpdateOnly(Of DL54_Medida_Db)(New DL54_Medida_Db() With {
                                                                        .Ordem = ordem,
                                                                        .ModifiedBy = u,
                                                                        .ModifiedOn = Now},
                                                     Function(x) New With {x.Ordem, x.ModifiedBy, x.ModifiedOn},
                                                     Function(z) z.Id = idMedida)
            Next

        End Using
    End Sub

    ''' <summary>
    ''' Returns Id, description, order and category for the given Ids; null or empty input
    ''' returns an empty list without a query.
    ''' </summary>
    Public Shared Function GetNomeOrdemMedidas(idsMedidas As IEnumerable(Of Integer)) As List(Of DL54_MedidaNomeOrdem)
        If idsMedidas Is Nothing OrElse Not idsMedidas.Any Then
            Return New List(Of DL54_MedidaNomeOrdem)
        End If

        Using dbConn = IdentDataConnection.DBFactory.OpenDbConnection
            Dim q = dbConn.CreateExpression(Of DL54_Medida_Db)().
                    SelectDistinct(Function(x) New With {x.Id, x.Descricao, x.Ordem, x.IdCategoria}).
                    Where(Function(x) Sql.In(x.Id, idsMedidas))

            Return dbConn.SqlList(Of DL54_MedidaNomeOrdem)(q.ToSelectStatement())
        End Using
    End Function

    Public Shared Function GetNomeOrdemMedidasDictionary(idsMedidas As IEnumerable(Of Integer)) As Dictionary(Of Integer, DL54_MedidaNomeOrdem)
        ' Grouping by Id keeps one entry per Id, so duplicate rows cannot make ToDictionary
        ' throw.
        Return GetNomeOrdemMedidas(idsMedidas).GroupBy(Function(t) t.Id).ToDictionary(Function(t) t.Key, Function(t) t.First)
    End Function

    ''' <summary>
    ''' Maps each Id to its description; Dictionary takes the first selected column as key and
    ''' the second as value.
    ''' </summary>
    Public Shared Function GetNomesMedidas(idsMedidas As IEnumerable(Of Integer)) As Dictionary(Of Integer, String)
        If idsMedidas Is Nothing OrElse Not idsMedidas.Any Then
            Return New Dictionary(Of Integer, String)
        End If

        Using dbConn = IdentDataConnection.DBFactory.OpenDbConnection
            Dim q = dbConn.CreateExpression(Of DL54_Medida_Db)().
                    SelectDistinct(Function(x) New With {.id = x.Id, .descricao = x.Descricao}).
                    Where(Function(x) Sql.In(x.Id, idsMedidas))

            Return dbConn.Dictionary(Of Integer, String)(q.ToSelectStatement())
        End Using
    End Function

    ''' <summary>
    ''' Writes log entries for a save: creation when there is no original; otherwise one entry
    ''' for an Ativa change and one for a description change, so a single save can log both.
    ''' </summary>
    Friend Shared Sub LogDiffs(original As DL54_Medida_Db, changed As DL54_Medida_Db, user As String, ip As String)
        If original Is Nothing Then
            DL54_ConfigLogService.Criada("Medidas", changed.Descricao, changed.AnoLetivo, user, ip)
            Return
        End If

        If original.Ativa <> changed.Ativa Then
            DL54_ConfigLogService.AtivadaDesativada("Medidas", changed.Ativa, changed.Descricao, changed.AnoLetivo, user, ip)
        End If
        ' Trimmed comparison means changes only in leading or trailing spaces are not logged
        ' as a rename.
        If Trim(original.Descricao) <> Trim(changed.Descricao) Then
            DL54_ConfigLogService.AlteradaDePara("Medidas", original.Descricao, changed.Descricao, changed.AnoLetivo, user, ip)
        End If
    End Sub

    Friend Shared Function TemRegistosNoAno(anoLetivoFrom As Integer) As Boolean
        Return IdentDataConnection.Any(Of DL54_Medida_Db)(Function(x) x.AnoLetivo = anoLetivoFrom)
    End Function

    Friend Shared Function TemMedidasOficiaisNoAno(anoLetivoFrom As Integer) As Boolean
        Return IdentDataConnection.Any(Of DL54_Medida_Db)(Function(x) x.AnoLetivo = anoLetivoFrom AndAlso
                                                              x.Oficial = True)
    End Function

    ''' <summary>
    ''' Copies the measure setup from anoLetivoFrom into anoLetivoTo, updating measures that
    ''' already exist in the target year and creating the rest.
    ''' </summary>
    Friend Shared Function RecuperarDeAno(anoLetivoFrom As Integer, anoLetivoTo As Integer, user As String, ip As String) As ValidationResult
        Dim u = DL54_Service.BuildUserAndIp(user, ip)

        Dim fromBD = IdentDataConnection.Select(Of DL54_Medida_Db)(Function(x) x.AnoLetivo = anoLetivoFrom)

        If Not fromBD.Any Then
            Return ValidationResult.NotValidResult("Não existem medidas a recuperar.")
        End If

        ' Target measures are keyed by normalized description, so matching ignores whatever
        ' NormalizeString removes; with several target rows under one key, the first is
        ' updated.
        Dim toBD = IdentDataConnection.Select(Of DL54_Medida_Db)(Function(x) x.AnoLetivo = anoLetivoTo).ToLookup(Function(x) NormalizeString(x.Descricao))

        Dim toSave = New List(Of DL54_Medida_Db)

        For Each m In fromBD
            Dim mTo = toBD(NormalizeString(m.Descricao)).FirstOrDefault
            ' For an existing target measure only Ativa and Ordem are copied; description,
            ' category and internal code stay as they are. If two source rows normalize to the
            ' same key, the later one's values win.
            If mTo IsNot Nothing Then ' existe no TO é update
                mTo.Ativa = m.Ativa
                mTo.Ordem = m.Ordem
                toSave.Add(mTo)
            Else ' senão é create
                ' The source row is reused as a new row: Id 0 makes the save insert it, and
                ' the year and audit fields are reset so the copy is not tied to the source
                ' year.
                m.Id = 0
                m.AnoLetivo = anoLetivoTo
                m.ModifiedBy = ""
                m.ModifiedOn = Nothing
                toSave.Add(m)
            End If
        Next

        If Not toSave.Any Then
            Return ValidationResult.NotValidResult("Não foi aplicada qualquer configuração.")
        End If

        ' All rows are saved in one transaction, so either every update and insert applies or
        ' none does.
        Dim r = IdentDataConnection.SaveAllWithTransaction(toSave, u)

        ' The log entry is written for success and failure alike, with Not r marking a failed
        ' copy.
        DL54_ConfigLogService.RecuperarAnoAnterior("Medidas", anoLetivoTo, Not r, user, ip)

        If r Then
            Return ValidationResult.ValidResult
        Else
            Return ValidationResult.NotValidResult("Não foi possível concluir a operação.")
        End If
    End Function

    ''' <summary>
    ''' Collects the distinct categories of the given measures and hands them to
    ''' DL54_EstadoMedidas.FromIdsCategorias; null or empty input returns an empty
    ''' DL54_EstadoMedidas without a query.
    ''' </summary>
    Public Shared Function GetTiposCategoriasByIdsMedidas(ids As IEnumerable(Of Integer)) As DL54_EstadoMedidas
        If ids Is Nothing OrElse Not ids.Any Then
            Return New DL54_EstadoMedidas
        End If

        Using dbConn = IdentDataConnection.DBFactory.OpenDbConnection
            Dim q = dbConn.CreateExpression(Of DL54_Medida_Db)().
                    SelectDistinct(Function(x) x.IdCategoria).
                    Where(Function(x) Sql.In(x.Id, ids))

            Return DL54_EstadoMedidas.FromIdsCategorias(dbConn.SqlList(Of Integer)(q.ToSelectStatement()))
        End Using
    End Function

    ''' <summary>
    ''' Applies StripExtraBlanks, StripAccents and StripSpaces in that order, giving the
    ''' comparison key RecuperarDeAno uses to match descriptions across years.
    ''' </summary>
    Private Shared Function NormalizeString(s As String) As String
        Return s.StripExtraBlanks.StripAccents.StripSpaces
    End Function

End Class
