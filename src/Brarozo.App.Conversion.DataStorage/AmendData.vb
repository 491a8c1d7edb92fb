' Builds and runs an UPDATE that sets the listed columns on the rows matched by the DataSQL
' criteria. CreateSQL writes the SET list, collects string values in m_ParameterValues and writes
' a ? for each. CreateSQLWhere then adds the criteria, SetupOLEDB creates the command, and
' ExecuteSQL binds the collected values in order before executing. AddData reuses this parameter
' list and ExecuteSQL.
Imports System.Collections.Generic
Imports System.Data.OleDb

Imports Brarozo.App.Conversion.ExceptionHandler
Imports Brarozo.App.Conversion.Common.Utilities


'##ModelId=3DEC5E8D033C
Public Class AmendData
    Inherits ActionBase

    ''' <summary>
    ''' Values for the ? placeholders, in the order they appear in the SQL; Friend so AddData can
    ''' fill it too.
    ''' </summary>
    Friend m_ParameterValues As New List(Of Object)

    '##ModelId=3DEC6B95008B
    Public Sub New()

        MyBase.New()

    End Sub

    '##ModelId=3DF3661E03CC
    Public Overrides Sub ProcessData()

        CreateSQL()
        CreateSQLWhere()
        SetupOLEDB()
        ExecuteSQL()
        CompleteOLEDB()

    End Sub

    '##ModelId=3DEC5E8E0208
    Friend Overrides Sub CreateSQL()

        With SQL

            m_ParameterValues.Clear()

            'Build the SQL to perform the specific data layer function
            Try
                .Append("UPDATE ")
                ' Each DataHolder item is bracketed and comma-joined, and the trailing ", " is
                ' removed before SET.
                For i As Integer = 0 To DataSQL.DataHolder.Count - 1
                    .Append("[" & DataSQL.DataHolder.Item(i).ToString & "], ")
                Next
            Catch ex As Exception
                Throw New ConversionException(ex.ToString, ex, "", "", SQL.ToString, "Brarozo.App.Conversion.DataStorage.AmendData: CreateSQL()")
            End Try
            .Remove(SQL.Length - 2, 2)
            .Append(" SET ")

            ' Columns and values are paired by index, and a value list shorter than DataEntities
            ' fails here and is reported as a ConversionException. For example, Price 2.5D and
            ' Name Bob give SET [Price] = 2.5, [Name] = ? with Bob as the parameter.
            For i As Integer = 0 To DataSQL.DataEntities.Count - 1
                Try

                    .Append("[" & DataSQL.DataEntities.Item(i).ToString & "] = ")
                    Dim vbType As String = DataSQL.DataEntityValues.Item(i).GetType.ToString()
                    ' Types outside the cases below, such as Integer, keep this SqlQuotes text.
                    Dim strArg As String = SqlQuotes(DataSQL.DataEntityValues.Item(i).ToString)
                    Select Case vbType
                        Case GetType(String).ToString
                            m_ParameterValues.Add(DataSQL.DataEntityValues.Item(i).ToString)
                            strArg = "?"
                        Case GetType(DBNull).ToString
                            strArg = "NULL"
                        Case GetType(Decimal).ToString, GetType(Double).ToString, GetType(Single).ToString
                            strArg = Convert.ToString(DataSQL.DataEntityValues.Item(i), Globalization.CultureInfo.InvariantCulture)
                        Case GetType(DateTime).ToString
                            If CDate(DataSQL.DataEntityValues.Item(i)) = Date.MinValue Then
                                strArg = "NULL"
                            Else
                                strArg = """" & FormatDateTime(CDate(strArg), DateFormat.GeneralDate) & """"
                            End If
                    End Select
                    .Append(strArg & ", ")
                Catch ex As Exception
                    Throw New ConversionException(ex.ToString, ex, "", "", SQL.ToString, "Brarozo.App.Conversion.DataStorage.AmendData: CreateSQL()")
                End Try

            Next i

            .Remove(SQL.Length - 2, 2)

        End With

    End Sub

    '##ModelId=3DEC670E01FA
    Friend Overrides Sub ExecuteSQL()

        'has to be one of the messiest bits of code living

        Try

            ' Cleared before each run so an earlier failure does not leave the flag set.
            InError = False

            'assign the command type to text
            sqlCommand.CommandType = CommandType.Text

            ' Old parameters are dropped and each collected value is bound under the name ?. OLE
            ' DB binds by position, so the list order must match the order of ? in the text. WHERE
            ' values are inlined by CreateSQLWhere and need no parameter.
            sqlCommand.Parameters.Clear()
            For Each parameterValue As Object In m_ParameterValues
                sqlCommand.Parameters.AddWithValue("?", parameterValue)
            Next

            'SHOULD BE ready to use command object
            m_RecordsAffected = sqlCommand.ExecuteNonQuery

        Catch ex As OleDbException

            'get the error information for the offending SQL statement
            Throw New ConversionException(ex.ToString, ex, sqlCommand.Connection.ConnectionString, sqlCommand.Connection.State.ToString, sqlCommand.CommandText, "Brarozo.App.Conversion.DataStorage.AmendData: ExecuteSQL()")

        Catch ex As Exception

            Throw New ConversionException(ex.ToString, ex, sqlCommand.Connection.ConnectionString, sqlCommand.Connection.State.ToString, sqlCommand.CommandText, "Brarozo.App.Conversion.DataStorage.AmendData: ExecuteSQL()")

        End Try

    End Sub

    '##ModelId=3DF55A4D01E3
    Public Overrides ReadOnly Property ActionType() As String

        Get
            Return "UPDATE"
        End Get

    End Property

End Class
