' The table classes of the DL54 schema (src/DL54_Schema.sql): table = class name, column = property name.
Namespace Global.GalmelioDal.IdentOrmModel

    ''' <summary>
    ''' This is a separate class from the DL54_Medida handed to callers. Here the category is the
    ''' stored number, 1, 2 or 3, matching DL54_Medida_Categoria.
    ''' </summary>
    Public Class DL54_Medida
        Public Property Id As Integer
        Public Property IdCategoria As Integer
        Public Property Descricao As String
        Public Property Oficial As Boolean
        Public Property Ativa As Boolean
        Public Property Ordem As Integer
        Public Property CodigoInterno As Integer
        Public Property AnoLetivo As Integer
        Public Property ModifiedBy As String
        Public Property ModifiedOn As DateTime

        ''' <summary>
        ''' Declaring the other constructor removes the implicit parameterless one, which object
        ''' initializers and the row mapping need.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' ModifiedBy and ModifiedOn are left unset here because IdentDataConnection.Save stamps
        ''' them.
        ''' </summary>
        Public Sub New(id As Integer, idCategoria As Integer, descricao As String, oficial As Boolean, ativa As Boolean, ordem As Integer, codigoInterno As Integer, anoLetivo As Integer)
            Me.Id = id
            Me.IdCategoria = idCategoria
            Me.Descricao = descricao
            Me.Oficial = oficial
            Me.Ativa = ativa
            Me.Ordem = ordem
            Me.CodigoInterno = codigoInterno
            Me.AnoLetivo = anoLetivo
        End Sub
    End Class

    ''' <summary>
    ''' Its ModifiedBy and ModifiedOn columns are filled in by IdentDataConnection.Save on every
    ''' save.
    ''' </summary>
    Public Class DL54_AcomodacaoCategoria
        Public Property Id As Integer
        Public Property IdMedida As Integer
        Public Property Ativa As Boolean
        Public Property ModifiedBy As String
        Public Property ModifiedOn As DateTime
    End Class

    Public Class DL54_Acomodacao
        Public Property Id As Integer
        Public Property IdMedida As Integer
        Public Property AnoLetivo As Integer
        Public Property Ativa As Boolean
        Public Property ModifiedBy As String
        Public Property ModifiedOn As DateTime
    End Class

    ''' <summary>
    ''' No audit columns here, so saves leave it unstamped. DL54_Service treats the row with Ativo
    ''' True for a pupil and year as that pupil's current case.
    ''' </summary>
    Public Class DL54_Processo
        Public Property Id As Integer
        Public Property IdAluno As Integer
        Public Property AnoLetivo As Integer
        Public Property Ativo As Boolean
        Public Property RTP_Publicado As Boolean
        Public Property PEI_Publicado As Boolean
        Public Property PIT_Publicado As Boolean
    End Class

    ''' <summary>
    ''' Links a case to a measure. Rows with Decidida False stay stored, but the decided-measure
    ''' queries and the reports skip them.
    ''' </summary>
    Public Class DL54_ProcessoMedidas
        Public Property Id As Integer
        Public Property IdProcesso As Integer
        Public Property IdMedida As Integer
        Public Property Decidida As Boolean
    End Class

    ''' <summary>A pupil's accommodation under a measure, within one case.</summary>
    Public Class DL54_AlunoAcomodacao
        Public Property Id As Integer
        Public Property IdProcesso As Integer
        Public Property IdMedida As Integer
    End Class

    ''' <summary>
    ''' DL54_ConfigLogService fills every column, with Data set to the current local time.
    ''' </summary>
    Public Class DL54_ConfigLog
        Public Property Id As Integer
        Public Property Area As String
        Public Property AnoLetivo As Integer
        Public Property Acao As String
        Public Property Utilizador As String
        Public Property Ip As String
        Public Property Data As DateTime
    End Class

End Namespace
