' Holds one record with an id, a student id, student and class names, two dates and a deadline
' flag, set either through the full constructor or property by property.
Namespace API

    Public Class ProcessoPorHomologar
        Public Property Id As Integer
        Public Property IdAluno As Integer
        Public Property Aluno As String
        Public Property Turma As String
        Public Property DataAprovacaoEE As DateTime
        Public Property PrazoAprovacao As DateTime
        Public Property PrazoOk As Boolean = False

        ''' <summary>
        ''' Arguments run in a different order from the properties: the flag comes before aluno and
        ''' turma.
        ''' </summary>
        Public Sub New(id As Integer, idAluno As Integer, dataAprovacaoEE As DateTime, prazoAprovar As DateTime, prazoOk As Boolean, aluno As String, turma As String)
            Me.Id = id
            Me.IdAluno = idAluno
            Me.DataAprovacaoEE = dataAprovacaoEE
            Me.PrazoAprovacao = prazoAprovar
            Me.Aluno = aluno
            Me.Turma = turma
            Me.PrazoOk = prazoOk
        End Sub
        ''' <summary>
        ''' Leaves every property at its default, with PrazoOk at False.
        ''' </summary>
        Public Sub New()

        End Sub

    End Class

End Namespace
