''' <summary>
''' A support measure of one school year, as the services hand it to callers.
''' </summary>
Public Class DL54_Medida
    Public Property Id As Integer
    Public Property Descricao As String
    Public Property Categoria As DL54_Medida_Categoria
    Public Property Oficial As Boolean
    Public Property Ativa As Boolean
    Public Property Ordem As Integer
    Public Property CodigoInterno As Integer
    Public Property AnoLetivo As Integer
    ''' <summary>How many pupils have the measure; BuildMedidas does not count them and passes 0.</summary>
    Public Property NumeroAlunos As Integer

    ''' <summary>
    ''' This reads through Categoria, so a measure whose Categoria is Nothing, as FromID gives for
    ''' an unknown Id, throws NullReferenceException here.
    ''' </summary>
    Public ReadOnly Property CategoriaPlural As String
        Get
            Return Categoria.NomePlural
        End Get
    End Property

    Public Sub New(id As Integer, descricao As String, categoria As DL54_Medida_Categoria, oficial As Boolean, ativa As Boolean, ordem As Integer, codigoInterno As Integer, anoLetivo As Integer, numeroAlunos As Integer)
        Me.Id = id
        Me.Descricao = descricao
        Me.Categoria = categoria
        Me.Oficial = oficial
        Me.Ativa = ativa
        Me.Ordem = ordem
        Me.CodigoInterno = codigoInterno
        Me.AnoLetivo = anoLetivo
        Me.NumeroAlunos = numeroAlunos
    End Sub
End Class

''' <summary>
''' The three fixed categories of measures, stored as IdCategoria 1, 2 and 3.
''' </summary>
Public Class DL54_Medida_Categoria
    ''' <summary>
    ''' The constructor is private, so these three are the only instances. Each Id is the number
    ''' stored as IdCategoria, and categories can be compared by reference.
    ''' </summary>
    Public Shared ReadOnly Universais As New DL54_Medida_Categoria(1, "Universais")
    Public Shared ReadOnly Seletivas As New DL54_Medida_Categoria(2, "Seletivas")
    Public Shared ReadOnly Adicionais As New DL54_Medida_Categoria(3, "Adicionais")

    Public ReadOnly Property Id As Integer
    Public ReadOnly Property NomePlural As String

    Private Sub New(id As Integer, nomePlural As String)
        Me.Id = id
        Me.NomePlural = nomePlural
    End Sub

    ''' <summary>Nothing for an Id that is no category.</summary>
    Public Shared Function FromID(id As Integer) As DL54_Medida_Categoria
        ' For example, FromID(2) gives Seletivas and FromID(4) gives Nothing.
        Return {Universais, Seletivas, Adicionais}.FirstOrDefault(Function(c) c.Id = id)
    End Function
End Class

''' <summary>
''' This class keeps the category as the raw stored number, while DL54_Medida holds the category
''' object.
''' </summary>
Public Class DL54_MedidaNomeOrdem
    Public Property Id As Integer
    Public Property Descricao As String
    Public Property Ordem As Integer
    Public Property IdCategoria As Integer
End Class

''' <summary>
''' Which categories a set of measures has.
''' </summary>
Public Class DL54_EstadoMedidas
    Public Property TemUniversais As Boolean
    Public Property TemSeletivas As Boolean
    Public Property TemAdicionais As Boolean

    ''' <summary>
    ''' For example, {3, 1} gives TemUniversais and TemAdicionais True and TemSeletivas False.
    ''' Duplicates and unknown numbers change nothing, and a Nothing list throws.
    ''' </summary>
    Public Shared Function FromIdsCategorias(idsCategorias As List(Of Integer)) As DL54_EstadoMedidas
        Return New DL54_EstadoMedidas With {
            .TemUniversais = idsCategorias.Contains(DL54_Medida_Categoria.Universais.Id),
            .TemSeletivas = idsCategorias.Contains(DL54_Medida_Categoria.Seletivas.Id),
            .TemAdicionais = idsCategorias.Contains(DL54_Medida_Categoria.Adicionais.Id)}
    End Function
End Class

''' <summary>
''' The constructor is private, so results come only from the two factories below, and a valid
''' result always carries an empty message.
''' </summary>
Public Class ValidationResult
    Public ReadOnly Property IsValid As Boolean
    Public ReadOnly Property Message As String

    Private Sub New(isValid As Boolean, message As String)
        Me.IsValid = isValid
        Me.Message = message
    End Sub

    Public Shared Function NotValidResult(message As String) As ValidationResult
        Return New ValidationResult(False, message)
    End Function

    Public Shared Function ValidResult() As ValidationResult
        Return New ValidationResult(True, "")
    End Function
End Class
