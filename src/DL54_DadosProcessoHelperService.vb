' Bundles a case's records in a DadosProcessoRaw so they can be written together or read back.
' TrySaveDadosProcesso writes the signalling record first, then the case to obtain its Id, then
' stamps that Id onto measures, questionnaires, responsible staff and internships before saving
' them. VerificaMedidasAGravar must run after stale measures are deleted and before measures are
' saved, because it sets validation dates by comparing with the database. Loading goes from the
' flag overload of GetDadosProcesso to the list overload; GetDadosProcessoComSubMedidas then adds
' per-student, per-year data on a second connection.
Option Strict On
Option Explicit On

Imports System.Data
Imports ServiceStack.OrmLite
Imports InovarDal.IdentOrmModel
Imports InovarDal
Imports InovarDal.IdentDataConnection
Imports InovarServices

Class DL54_DadosProcessoHelperService
    ''' <summary>
    ''' Holds one case with all its child collections; the list properties start empty, so
    ''' callers can iterate without null checks.
    ''' </summary>
    Friend Class DadosProcessoRaw
        Public property Sinalizacao As DL54_Sinalizacao
        Public property Processo As DL54_Processo
        Public property Medidas As New List(of DL54_ProcessoMedidas)

        Public Property Questionarios As New List(of DL54_QuestionarioRespostas)

        Public Property Estagios As New List(of DL54_Estagio)
        Public Property Responsaveis As New List(of DL54_Responsavel)

        Public Property SubMedidas As New List(of DL54_AcomodacaoAluno)
        Public Property FundamentacoesAlunoDisciplina As New List(of DL54_FundamentacaoAlunoDisciplina)

        ''' <summary>
        ''' Zeroes every Id so the bundle looks new; TrySaveDadosProcesso treats Processo.Id = 0
        ''' as creation, so it skips deleting old children and also saves SubMedidas and
        ''' FundamentacoesAlunoDisciplina.
        ''' </summary>
        Public Sub ResetAllIds()
            If Sinalizacao IsNot Nothing Then Sinalizacao.Id = 0
            If Processo IsNot Nothing Then Processo.Id = 0
            If Medidas.HasItems() Then Medidas.ForEach(Sub(x) x.Id = 0)

            If Questionarios.HasItems Then Questionarios.ForEach(Sub(x) x.Id = 0)

            If Responsaveis.HasItems Then Responsaveis.ForEach(Sub(x) x.Id = 0)
            If Estagios.HasItems Then Estagios.ForEach(Sub(x) x.Id = 0)

            If SubMedidas.HasItems Then SubMedidas.ForEach(Sub(x) x.Id = 0)
            If FundamentacoesAlunoDisciplina.HasItems Then FundamentacoesAlunoDisciplina.ForEach(Sub(x) x.Id = 0)
        End Sub
    End Class

    ''' <summary>
    ''' Returns False instead of throwing when any step fails, after rolling back everything
    ''' written in this call.
    ''' </summary>
    Friend Shared Function TrySaveDadosProcesso(dados As DadosProcessoRaw, saveSinalizacao As Boolean, user As String, ip As String) As Boolean
        Const CACHE_MILISECONDS As Integer = 250

        ' The resulting user string is passed to every Save and SaveAll below.
        Dim strSubSonicUser As String = InovarServices.EnsinoBasico.UtilService.BuildBySubSonic(user, ip, CACHE_MILISECONDS)
        Dim creating As Boolean = dados.Processo.Id = 0

        Dim idProcessoNovo As Integer

        ' Captured before saving, so it holds only the Ids of measures that already existed
        ' when the call began.
        Dim medidasGravadas As List(Of Integer) =
            dados.Medidas.Where(Function(x) x.Id > 0).Select(Function(x) x.Id).ToList

        Using db = DBFactory.OpenDbConnection()
            Using trans = db.OpenTransaction()

                Try
                    ' With saveSinalizacao False, Processo keeps its current IdSinalizacao,
                    ' yet questionnaires below still take AnoLetivo from dados.Sinalizacao.
                    If saveSinalizacao Then
                        db.Save(dados.Sinalizacao, strSubSonicUser)
                        dados.Processo.IdSinalizacao = dados.Sinalizacao.Id
                    End If

                    db.Save(dados.Processo, strSubSonicUser)
                    idProcessoNovo = dados.Processo.Id

                    Dim idAluno = dados.Processo.IdAluno
                    Dim anoLetivo = dados.Processo.AnoLetivo

                    If Not creating Then
                        If medidasGravadas.Any() Then
                            ' Removes this case's measures that the caller dropped; with rows
                            ' 3, 4 and 5 in the database and incoming Ids 3, 5 and 0, only row
                            ' 4 is deleted.
                            db.Delete(Of DL54_ProcessoMedidas)(Function(x) x.IdProcesso = idProcessoNovo AndAlso Not Sql.In(x.Id, medidasGravadas))
                        Else
                            ' No existing measure was kept, so every stored measure of the
                            ' case is deleted and only new ones are inserted.
                            db.Delete(Of DL54_ProcessoMedidas)(Function(x) x.IdProcesso = idProcessoNovo)
                        End If

                    End If

                    VerificaMedidasAGravar(db, dados.Medidas, idProcessoNovo)

                    db.SaveAll(dados.Medidas, strSubSonicUser)

                    ' These per-student records are written only when the case is created;
                    ' updates leave them untouched.
                    If creating Then
                        If (dados.SubMedidas IsNot Nothing) AndAlso (dados.SubMedidas.Any()) Then
                            db.SaveAll(dados.SubMedidas, strSubSonicUser)
                        End If

                        If (dados.FundamentacoesAlunoDisciplina IsNot Nothing) AndAlso (dados.FundamentacoesAlunoDisciplina.Any()) Then
                            db.SaveAll(dados.FundamentacoesAlunoDisciplina, strSubSonicUser)
                        End If
                    End If

                    ' Each questionnaire is saved one by one through its own service on the
                    ' same connection, after it gets the case Id and school year.
                    For Each questionario In dados.Questionarios
                        questionario.AnoLetivo = dados.Sinalizacao.AnoLetivo
                        questionario.IdProcesso = idProcessoNovo

                        QuestionarioRespostas_Service.Save(db, questionario)
                    Next

                    'Se for atualiza, apaga primeiro os responsaveis antigos
                    If Not creating Then
                        ' Responsible staff and internships are replaced wholesale: old rows
                        ' are deleted, then the incoming list is inserted under the case Id.
                        db.Delete(Of DL54_Responsavel)(Function(x) x.IdProcesso = idProcessoNovo)
                    End If

                    If dados.Responsaveis.Any() Then
                        dados.Responsaveis.ForEach(Sub(x) x.IdProcesso = idProcessoNovo)
                        db.SaveAll(dados.Responsaveis, strSubSonicUser)
                    End If

                    If Not creating Then
                        db.Delete(Of DL54_Estagio)(Function(x) x.IdProcesso = idProcessoNovo)
                    End If

                    If dados.Estagios.Any() Then
                        dados.Estagios.ForEach(Sub(x) x.IdProcesso = idProcessoNovo)
                        db.SaveAll(dados.Estagios, strSubSonicUser)
                    End If

                    trans.Commit()

                    Return True
                Catch
                    trans.Rollback()
                    Return False
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Sets IdProcesso on each measure and keeps DataValidacao in step with the Decidida flag.
    ''' </summary>
    Private Shared Sub VerificaMedidasAGravar(db As IDbConnection, medidas As List(Of DL54_ProcessoMedidas), idProcessoNovo As Integer)
        If medidas IsNot Nothing AndAlso medidas.Any() Then

            Dim medidas_Db As New List(Of Integer)

            ' Only previously stored measures that are now decided need a database check; new
            ' ones (Id 0) get a date anyway.
            Dim medidasGravadas As List(Of Integer) =
                medidas.Where(Function(x) x.Id > 0 AndAlso x.Decidida).Select(Function(x) x.Id).Distinct.ToList()

            If medidasGravadas.Any Then
                Dim q As SqlExpressionVisitor(Of DL54_ProcessoMedidas) =
                db.CreateExpression(Of DL54_ProcessoMedidas)().SelectDistinct(Function(x) x.Id) _
                    .Where(Function(x) Sql.In(x.Id, medidasGravadas) AndAlso x.Decidida)
                ' Holds the Ids among those that were already decided in the database, so
                ' their original validation date is kept.
                medidas_Db = db.SqlList(Of Integer)(q.ToSelectStatement())
            End If

            For Each medida In medidas
                medida.IdProcesso = idProcessoNovo
                If medida.Decidida Then
                    ' Example: measure 7 is decided; if row 7 was already decided in the
                    ' database its date stays, and if it was not, it gets the current time.
                    If medida.Id = 0 OrElse (Not medidas_Db.Contains(medida.Id)) Then
                        medida.DataValidacao = Date.Now
                    End If
                Else
                    ' An undecided measure never keeps a validation date, even one it had
                    ' before.
                    medida.DataValidacao = Nothing
                End If
            Next
        End If
    End Sub

    Friend Shared Function GetDadosProcessoComSubMedidas(idProcesso As Integer, idAluno As Integer, anoLetivo As Integer,
                                                         getRTP As Boolean, getPEI As Boolean, getPIT As Boolean) As DadosProcessoRaw

        ' Loads the signalling record and case as well, with the requested questionnaire
        ' types.
        Dim dadosProcesso = GetDadosProcesso(idProcesso, getRTP, getPEI, getPIT)
        If dadosProcesso Is Nothing Then Return Nothing

        Using db = DBFactory.OpenDbConnection()
            ' Uses a separate connection from the one GetDadosProcesso opened and closed; both
            ' lists are chosen by student and school year, not by case.
            dadosProcesso.SubMedidas = DL54_Service.GetSubMedidasValidadas(db, idAluno, anoLetivo)

            dadosProcesso.FundamentacoesAlunoDisciplina =
                db.SelectParam(Of DL54_FundamentacaoAlunoDisciplina)(Function(x) x.IdAluno = idAluno AndAlso x.AnoLetivo = anoLetivo)
        End Using

        Return dadosProcesso
    End Function

    ''' <summary>
    ''' Always loads the signalling record and case; the flags only choose the questionnaire
    ''' types, in the order RTP, PEI, PIT.
    ''' </summary>
    Friend Shared Function GetDadosProcesso(idProcesso As Integer,
                                            getRTP As Boolean, getPEI As Boolean, getPIT As Boolean) As DadosProcessoRaw


        Dim tiposQuestionariosGet As New List(Of DL54_TipoQuestionario)
        If getRTP Then tiposQuestionariosGet.Add(DL54_TipoQuestionario.RTP)
        If getPEI Then tiposQuestionariosGet.Add(DL54_TipoQuestionario.PEI)
        If getPIT Then tiposQuestionariosGet.Add(DL54_TipoQuestionario.PIT)

        Return GetDadosProcesso(idProcesso, True, True, tiposQuestionariosGet)
    End Function

    ''' <summary>
    ''' Returns Nothing when the requested case or its signalling record does not exist.
    ''' </summary>
    Friend Shared Function GetDadosProcesso(idProcesso As Integer, getSinalizacao As Boolean, getProcesso As Boolean,
                                            tiposQuestionarios As List(Of DL54_TipoQuestionario)) As DadosProcessoRaw
        Dim resultado As New DadosProcessoRaw

        Using db = DBFactory.OpenDbConnection()

            If getProcesso Then
                resultado.Processo = db.GetByIdParam(Of DL54_Processo)(idProcesso)
                If resultado.Processo Is Nothing Then
                    Return Nothing
                End If
            End If

            If getSinalizacao Then
                ' Looks the signalling record up by the case's IdSinalizacao, so it relies on
                ' Processo having been loaded above.
                resultado.Sinalizacao = db.FirstOrDefault(Of DL54_Sinalizacao)(Function(x) x.Id = resultado.Processo.IdSinalizacao)
                If resultado.Sinalizacao Is Nothing Then
                    Return Nothing
                End If
            End If

            resultado.Medidas = db.Where(Of DL54_ProcessoMedidas)(Function(x) x.IdProcesso = idProcesso)

            ' Collects the IdTipo values used to filter responsible staff; requesting only PEI
            ' adds nothing, so Responsaveis stays an empty list.
            Dim tiposQ As New List(Of Integer)


            If tiposQuestionarios.Contains(DL54_TipoQuestionario.RTP) Then
                tiposQ.Add(DL54_TipoQuestionario.RTP)
            End If

            ' Internships are loaded only when PIT is requested; otherwise Estagios stays the
            ' empty default list.
            If tiposQuestionarios.Contains(DL54_TipoQuestionario.PIT) Then
                tiposQ.Add(2)
                resultado.Estagios = db.Where(Of DL54_Estagio)(Function(x) x.IdProcesso = idProcesso)

            End If

            ' With no types requested, Questionarios stays empty and no questionnaire query
            ' runs.
            If tiposQuestionarios.Any Then
                resultado.Questionarios = QuestionarioRespostas_Service.GetRegistos(idProcesso, tiposQuestionarios)
            End If

            If tiposQ.Any Then
                resultado.Responsaveis = db.Where(Of DL54_Responsavel)(Function(x) x.IdProcesso = idProcesso AndAlso Sql.In(x.IdTipo, tiposQ))
            End If

        End Using

        Return resultado
    End Function

End Class
