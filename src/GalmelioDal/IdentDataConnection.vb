' The data layer that the services call: a connection factory built from the DL54_CONNECTION_STRING
' setting, and Shared helpers that open a connection for one call.
Imports System.Reflection
Imports ServiceStack.OrmLite

Namespace Global.GalmelioDal

    Public Class IdentDataConnection

        ''' <summary>
        ''' The factory is built once per process. It takes its connection string from the
        ''' environment variable, or from the fixed local default when that variable is unset.
        ''' </summary>
        Public Shared ReadOnly DBFactory As New OrmLiteConnectionFactory(
            If(Environment.GetEnvironmentVariable("DL54_CONNECTION_STRING"), "Server=localhost;Database=dl54;User ID=dl54;Password=dl54"))

        Public Shared Function [Select](Of T)(predicate As Expression(Of Func(Of T, Boolean))) As List(Of T)
            ' Each helper opens and disposes its own connection, so separate calls share neither a
            ' connection nor a transaction.
            Using db = DBFactory.OpenDbConnection
                Return db.Select(predicate)
            End Using
        End Function

        Public Shared Function GetScalar(Of T, TKey)(field As Expression(Of Func(Of T, TKey)), predicate As Expression(Of Func(Of T, Boolean))) As TKey
            Using db = DBFactory.OpenDbConnection
                Return db.GetScalar(field, predicate)
            End Using
        End Function

        Public Shared Function FirstOrDefault(Of T)(predicate As Expression(Of Func(Of T, Boolean))) As T
            ' This loads every matching row and takes the first, in whatever order the database
            ' returns them.
            Return [Select](predicate).FirstOrDefault
        End Function

        Public Shared Function Any(Of T)(predicate As Expression(Of Func(Of T, Boolean))) As Boolean
            Using db = DBFactory.OpenDbConnection
                Return db.Exists(predicate)
            End Using
        End Function

        ''' <summary>Inserts when Id is 0, else updates; stamps ModifiedBy and ModifiedOn where the row has them.</summary>
        Public Shared Function Save(Of T)(row As T, user As String) As T
            Using db = DBFactory.OpenDbConnection
                ' Stamping happens before db.Save so that the audit columns go out in the same
                ' insert or update.
                Stamp(row, user)
                db.Save(row)
            End Using
            Return row
        End Function

        ''' <summary>Saves all rows or none; False when it rolled back.</summary>
        Public Shared Function SaveAllWithTransaction(Of T)(rows As IEnumerable(Of T), user As String) As Boolean
            Using db = DBFactory.OpenDbConnection
                Using tx = db.BeginTransaction
                    Try
                        For Each row In rows
                            Stamp(row, user)
                            ' Every row is saved through the one transaction, so a failure on any
                            ' row also undoes the rows saved before it.
                            db.Save(row, tx)
                        Next
                        tx.Commit()
                        Return True
                    Catch ex As Exception
                        tx.Rollback()
                        Return False
                    End Try
                End Using
            End Using
        End Function

        Private Shared Sub Stamp(row As Object, user As String)
            ' The properties are looked up by name. A row type without them, such as
            ' DL54_Processo, is saved unstamped.
            row.GetType.GetProperty("ModifiedBy")?.SetValue(row, user)
            row.GetType.GetProperty("ModifiedOn")?.SetValue(row, Now)
        End Sub

    End Class

End Namespace
