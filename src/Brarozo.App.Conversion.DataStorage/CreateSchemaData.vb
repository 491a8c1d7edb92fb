Option Explicit On
Option Strict On

Imports System.Text

Imports Brarozo.App.Conversion.ExceptionHandler

''' <summary>
''' Action that turns a DataSQL definition into one CREATE TABLE statement and runs it.
''' </summary>
Public Class CreateSchemaData
    Inherits ActionBase


    Public Sub New()
        MyBase.new()
    End Sub

    ''' <summary>
    ''' The statement text is built completely before SetupOLEDB, ExecuteSQL and CompleteOLEDB run,
    ''' in that order.
    ''' </summary>
    Public Overrides Sub ProcessData()

        CreateSQL()
        CreateSQLWhere()

        SetupOLEDB()
        ExecuteSQL()
        CompleteOLEDB()

    End Sub

    ''' <summary>
    ''' Table names from DataHolder are bracketed, and column definitions from DataEntities are
    ''' listed raw; DataHolder {"Clients"} with entities {"ID INTEGER", "Name TEXT(50)"} gives
    ''' "CREATE TABLE [Clients] ( ID INTEGER, Name TEXT(50) ) ".
    ''' </summary>
    Friend Overrides Sub CreateSQL()
        Dim i As Integer
        ' sqlBuilder refers to the same builder as SQL, so SQL.Length tracks every append.
        Dim sqlBuilder As StringBuilder = SQL

        Try
            sqlBuilder.Append("CREATE TABLE ")

            For i = 0 To Me.DataSQL.DataHolder.Count - 1
                sqlBuilder.Append("[" & Me.DataSQL.DataHolder(i).ToString & "], ")
            Next
            ' Drops the final ", " after the last table name.
            sqlBuilder.Remove(SQL.Length - 2, 2)
        Catch ex As Exception
            Throw New ConversionException(ex.ToString, ex, "", "", SQL.ToString, "Brarozo.App.Conversion.DataStorage.CreateSchemaData: CreateSQL()")
        End Try

        sqlBuilder.Append(" ( ")

        Try
            For i = 0 To Me.DataSQL.DataEntities.Count - 1
                sqlBuilder.Append(Me.DataSQL.DataEntities(i).ToString)
                sqlBuilder.Append(", ")
            Next
            sqlBuilder.Remove(SQL.Length - 2, 2)
            sqlBuilder.Append(" ) ")
        Catch ex As Exception
            Throw New ConversionException(ex.ToString, ex, "", "", SQL.ToString, "Brarozo.App.Conversion.DataStorage.CreateSchemaData: CreateSQL()")
        End Try

    End Sub


    ''' <summary>
    ''' Runs whatever text sqlCommand already holds. On failure a ConversionException is thrown,
    ''' and m_RecordsAffected keeps its earlier value.
    ''' </summary>
    Friend Overrides Sub ExecuteSQL()

        Try
            sqlCommand.CommandType = CommandType.Text

            m_RecordsAffected = sqlCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw New ConversionException(ex.ToString, ex, sqlCommand.Connection.ConnectionString, sqlCommand.Connection.State.ToString, sqlCommand.CommandText, "Brarozo.App.Conversion.DataStorage.CreateSchemaData: ExecuteSQL()")
        End Try

    End Sub

    Public Overrides ReadOnly Property ActionType() As String

        Get
            Return "CREATE TABLE"


        End Get

    End Property


End Class
