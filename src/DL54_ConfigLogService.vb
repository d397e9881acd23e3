' Each public method turns one kind of configuration change into a fixed Portuguese action text
' and passes it to Log. Log saves the text together with the area, school year, user, IP and
' current time. The new row has Id 0, so IdentDataConnection.Save always inserts it and never
' overwrites an earlier entry.
Imports GalmelioDal
Imports GalmelioDal.IdentOrmModel

''' <summary>
''' Writes one DL54_ConfigLog row for each change to the configuration of a school year.
''' </summary>
Public Class DL54_ConfigLogService

    Public Shared Sub Criada(area As String, descricao As String, anoLetivo As Integer, user As String, ip As String)
        Log(area, anoLetivo, $"Criada: {descricao}", user, ip)
    End Sub

    Public Shared Sub AlteradaDePara(area As String, de As String, para As String, anoLetivo As Integer, user As String, ip As String)
        Log(area, anoLetivo, $"Alterada de: {de} para: {para}", user, ip)
    End Sub

    Public Shared Sub AtivadaDesativada(area As String, ativa As Boolean, descricao As String, anoLetivo As Integer, user As String, ip As String)
        ' For example, ativa False with "Tutoria" gives "Desativada: Tutoria".
        Log(area, anoLetivo, $"{If(ativa, "Ativada", "Desativada")}: {descricao}", user, ip)
    End Sub

    Public Shared Sub Apagada(area As String, descricao As String, anoLetivo As Integer, user As String, ip As String)
        Log(area, anoLetivo, $"Apagada: {descricao}", user, ip)
    End Sub

    Public Shared Sub RecuperarAnoAnterior(area As String, anoLetivo As Integer, erro As Boolean, user As String, ip As String)
        Log(area, anoLetivo, If(erro, "Erro ao recuperar do ano anterior", "Recuperada do ano anterior"), user, ip)
    End Sub

    Private Shared Sub Log(area As String, anoLetivo As Integer, acao As String, user As String, ip As String)
        ' Data is the server's local time when the call runs, not a time given by the caller.
        IdentDataConnection.Save(New DL54_ConfigLog With {.Area = area, .AnoLetivo = anoLetivo, .Acao = acao,
                                                          .Utilizador = user, .Ip = ip, .Data = Now}, user)
    End Sub

End Class
