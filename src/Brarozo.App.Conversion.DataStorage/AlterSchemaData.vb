' Builds an ALTER TABLE statement from the DataSQL lists and runs it without parameters.
' ProcessData appends any WHERE criteria, creates the command on the cached connection, executes
' it and then returns the connection, in that order.
Imports System.Data.OleDb

Imports Brarozo.App.Conversion.Common.Utilities
Imports Brarozo.App.Conversion.ExceptionHandler

'##ModelId=40A9D7090304
Public Class AlterSchemaData
    Inherits ActionBase

    Public Sub New()

        MyBase.New()

    End Sub

    '##ModelId=40A9D70D0163
    Public Overrides Sub ProcessData()

        CreateSQL()
        CreateSQLWhere()
        SetupOLEDB()
        ExecuteSQL()
        CompleteOLEDB()

    End Sub

    '##ModelId=40A9D70D0172
    Friend Overrides Sub CreateSQL()

        With SQL

            'Build the SQL to perform the specific data layer function
            Try
                .Append("ALTER TABLE ")
                ' Each DataHolder item is bracketed and comma-joined, and the trailing ", " is
                ' removed before the opening parenthesis.
                For i As Integer = 0 To DataSQL.DataHolder.Count - 1
                    .Append("[" & DataSQL.DataHolder.Item(i).ToString & "], ")
                Next

                .Remove(SQL.Length - 2, 2)
                .Append(" ( ")
            Catch ex As Exception
                Throw New ConversionException(ex.ToString, ex, "", "", SQL.ToString, "Brarozo.App.Conversion.DataStorage.AlterSchemaData: CreateSQL()")
            End Try

            Try
                ' DataEntities items are written verbatim without brackets, so each carries its
                ' own clause text; for example, table t with the item ADD COLUMN X TEXT gives
                ' ALTER TABLE [t] ( ADD COLUMN X TEXT ).
                For i As Integer = 0 To DataSQL.DataEntities.Count - 1
                    .Append(DataSQL.DataEntities.Item(i).ToString)
                    .Append(", ")
                Next

                .Remove(SQL.Length - 2, 2)
                .Append(" ) ")
            Catch ex As Exception
                Throw New ConversionException(ex.ToString, ex, "", "", SQL.ToString, "Brarozo.App.Conversion.DataStorage.AlterSchemaData: CreateSQL()")
            End Try

        End With

    End Sub

    '##ModelId=40A9D70D0181
    Friend Overrides Sub ExecuteSQL()

        ' The count from ExecuteNonQuery is kept for RecordsAffected, and any failure is rethrown
        ' as a ConversionException with the connection string, its state and the command text.
        Try

            'assign the command type to text - as we no longer support pegasus stored procedures
            sqlCommand.CommandType = CommandType.Text

            'should be ready to use command object
            m_RecordsAffected = sqlCommand.ExecuteNonQuery

        Catch ex As Exception
            Throw New ConversionException(ex.ToString, ex, sqlCommand.Connection.ConnectionString, sqlCommand.Connection.State.ToString, sqlCommand.CommandText, "Brarozo.App.Conversion.DataStorage.AlterSchemaData: ExecuteSQL()")
        End Try

    End Sub

    '##ModelId=40A9D7090322
    Public Overrides ReadOnly Property ActionType() As String

        Get
            Return "ALTER TABLE"
        End Get

    End Property

End Class
