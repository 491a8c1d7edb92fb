Imports Brarozo.App.Conversion.ExceptionHandler

''' <summary>
''' This class is where SELECT is specialised, the class is used primarily to create
''' a SQL string to carry out Selects on the database.  
''' </summary>
Public Class GetData
    Inherits ActionBase

    ''' <summary>
    ''' This is the sequence that manipulates the data/SQL statement order to get the
    ''' relevant methods to fire off.
    ''' </summary>
    ''' <remarks>Best to stick with this sequence - you may need to override it should
    ''' you chose.</remarks>
    Public Overrides Sub ProcessData()
        ' CreateSQL has to run first because it writes the SELECT and FROM text. The WHERE and
        ' ORDER BY steps then add their clauses after that text, and the OLE DB steps run only
        ' once the statement is complete.
        CreateSQL()
        CreateSQLWhere()
        CreateSQLOrderBy()
        SetupOLEDB()
        ExecuteSQL()
        CompleteOLEDB()
    End Sub

    ''' <summary>
    ''' Creates the Select SQL based on whether the Column names are enclosed in brackets
    ''' based on whether they are special characters; there are also exceptions like 
    ''' "Top 1" or values with "*" signs in them such as "CountOf(IASSAC)".
    ''' </summary>
    ''' <remarks>SQL statement will always select all columns - they have to because of
    ''' the conversion process.</remarks>
    Friend Overrides Sub CreateSQL()
        Dim intCounter As Integer
        Dim strColumnName As String = ""

        ' All the text below is appended through this reference to the builder that SQL returns.
        Dim sqlBuilder As System.Text.StringBuilder = SQL
        'Append the start of the SQL statement
        sqlBuilder.Append("SELECT ")
        'Cycle through the Column names creating the Select columns here
        For intCounter = 0 To Me.DataSQL.DataEntities.Count - 1
            ' Each column has its own Try, so a column that throws is logged and left out while
            ' the loop goes on with the next one.
            Try
                strColumnName = Me.DataSQL.DataEntities(intCounter).ToString
                'Actions these columns because we expect "*" or "(" characters within the column.
                If strColumnName.IndexOf("(") > 0 Or strColumnName.EndsWith("*") Or strColumnName.StartsWith("Top 1") Then
                    ' A name with a "(" after its first character, or ending in "*", or starting
                    ' with "Top 1", is appended without brackets, e.g. "Sum(Cost)" gives
                    ' "Sum(Cost), ". A "(" at index 0 does not count here, because IndexOf returns
                    ' 0.
                    sqlBuilder.Append(Me.DataSQL.DataEntities(intCounter).ToString & ", ")
                    'Actions these columns where there is a special character "-" in the title and should be
                    'enclosed at the start with a "[" only (because there is already an "]" at the end of the strColumnName.
                ElseIf strColumnName.IndexOf("]") > 0 Then
                    ' A name that already has its closing bracket only gets the opening one, so
                    ' "Part-No]" becomes "[Part-No], ".
                    sqlBuilder.Append("[" & Me.DataSQL.DataEntities(intCounter).ToString & ", ")
                Else
                    ' Every other name is wrapped in full, so "Name" becomes "[Name], ".
                    sqlBuilder.Append("[" & Me.DataSQL.DataEntities(intCounter).ToString & "], ")
                End If

            Catch ex As Exception
                ExceptionLogger.LogException(ex)
            End Try
        Next
        ' Every appended item ends in ", ", so the last two characters are cut after each list.
        ' With the columns "Name" and "Sum(Cost)" and the table "Orders", the text becomes "SELECT
        ' [Name], Sum(Cost) FROM [Orders]". This relies on at least one column and one table
        ' having been appended.
        Try
            'This will remove the last comma from the column selection part of the SQL statement
            sqlBuilder.Remove(sqlBuilder.Length - 2, 2)
            'This will add a FROM section of the Select statement for each table selection there is 
            'a minimum of one
            sqlBuilder.Append(" FROM ")
            'All the table names will follow the FROM statement (though mostly one)
            For intCounter = 0 To Me.DataSQL.DataHolder.Count - 1
                ' A table entry that begins with "(" is appended as it stands, and any other entry
                ' is bracketed. An empty entry makes Substring throw, which jumps to the Catch and
                ' leaves the FROM list unfinished.
                If Me.DataSQL.DataHolder(intCounter).ToString.Substring(0, 1) = "(" Then
                    sqlBuilder.Append(Me.DataSQL.DataHolder(intCounter).ToString & ", ")
                Else
                    sqlBuilder.Append("[" & Me.DataSQL.DataHolder(intCounter).ToString & "], ")
                End If
            Next
            'Remove the last two digits (ending with ", ") 
            sqlBuilder.Remove(SQL.Length - 2, 2)
        Catch ex As Exception
            ' Errors here are rethrown, so an unfinished statement is never run.
            Throw New ConversionException(ex.ToString, ex, "", "", SQL.ToString, "Brarozo.App.Conversion.DataStorage.GetData: CreateSQL()")
        End Try
        ' Setting the local to Nothing drops only this variable's reference and does not empty the
        ' builder.
        sqlBuilder = Nothing
    End Sub

    ''' <summary>
    ''' Executes the SQL Select statement creating a temporary DataSet to store the data
    ''' to be returned back into the main DataSQL.ResultSet
    ''' </summary>
    Friend Overrides Sub ExecuteSQL()
        ' A new DataSet is filled on each call, so ResultSet never keeps rows from an earlier
        ' statement.
        Dim dataHolder As New DataSet
        Try
            ' InError is reset at the start so that a flag left over from an earlier run does not
            ' carry over.
            InError = False
            Me.sqlAdapter.SelectCommand = Me.sqlCommand
            ' Fill runs the command and adds a table of results to dataHolder. DefaultData then
            ' walks Tables(0) of it before the DataSet is stored in ResultSet.
            Me.sqlAdapter.Fill(dataHolder)
            'DefaultData populates recordsets values based on their type and 
            'updates values for any empty, EMPTY or NULL etc. values.
            DefaultData(dataHolder)
            'Put result into the ResultSet dataSet
            Me.DataSQL.ResultSet = dataHolder
        Catch ex As OleDb.OleDbException
            ' Unlike CreateSQL's column loop, this method does not swallow failures. Both catches
            ' rethrow them as a ConversionException that carries the connection string, the
            ' connection state and the command text.
            Throw New ConversionException(ex.ToString, ex, sqlCommand.Connection.ConnectionString, sqlCommand.Connection.State.ToString, sqlCommand.CommandText, "Brarozo.App.Conversion.DataStorage.GetData: ExecuteSQL()")
        Catch ex As Exception
            Throw New ConversionException(ex.ToString, ex, sqlCommand.Connection.ConnectionString, sqlCommand.Connection.State.ToString, sqlCommand.CommandText, "Brarozo.App.Conversion.DataStorage.GetData: ExecuteSQL()")
        End Try
    End Sub

    ''' <summary>
    '''  Default the NULL and Empty fields for the DataReader, this has to be done as
    ''' the SQL has to select all fields varibles to be consistent.
    ''' </summary>
    ''' <param name="origDataSet">The DataSet to perfom the changes upon</param>
    ''' <remarks>This has to be done because it was decided to take the technique of
    ''' selecing all fields from the database to keep the conversion data struncture
    ''' layout in line with the database structure.</remarks>
    Private Function DefaultData(ByVal origDataSet As DataSet) As DataSet
        Dim col As DataColumn
        Dim row As DataRow
        Dim col2 As Integer

        Try
            For Each row In origDataSet.Tables(0).Rows

                For col2 = 0 To row.Table.Columns.Count - 1
                    col = row.Table.Columns(col2)
                    'Sets up the defaults here, IsDBNull changed from 
                    '   Length <= 0 Or col.ToString = "NULL"
                    'to defaulting Empty strings to "" or (Zero) 0 depending on fieldtype.
                    If IsDBNull(row.Item(col2)) Then
                        ' The replacement value is picked from the column's declared type: 0 for
                        ' Decimal, Int16 and Int32, "" for String and Date.MinValue for DateTime.
                        ' Columns of any other type are left unchanged.
                        If col.DataType Is GetType(Decimal) Then
                            row.Item(col2) = 0
                        ElseIf col.DataType Is GetType(Int16) Then
                            row.Item(col2) = 0
                        ElseIf col.DataType Is GetType(Int32) Then
                            row.Item(col2) = 0
                        ElseIf col.DataType Is GetType(String) Then
                            row.Item(col2) = ""
                        ElseIf col.DataType Is GetType(System.DateTime) Then
                            'The empty date, which AddData and AmendData write back as NULL.
                            row.Item(col2) = Date.MinValue
                        End If
                    End If
                Next col2
            Next ' row
            ' The same DataSet that was passed in is returned. ExecuteSQL ignores the return value
            ' and stores dataHolder itself, even when Nothing comes back after an error.
            Return origDataSet
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' This method returns the type of SQL class this is used with
    ''' It's only really used for reporting purposes. Can be viewed in the log file
    ''' </summary>
    ''' <value>Returns literally "SELECT" for the log</value>
    ''' <returns>SELECT is returned</returns>
    ''' <remarks>This is the same as the Transaction name should it be asked for
    ''' from the outer shell.</remarks>
    Public Overrides ReadOnly Property ActionType() As String
        Get
            Return "SELECT"
        End Get
    End Property

End Class
