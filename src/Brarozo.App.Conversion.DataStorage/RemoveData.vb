''' <summary>This class is where an Delete SQL statement is specialised.
''' </summary>
''' <remarks>The class is used primarily to create
''' a SQL string to carry out Deletes on the database.
''' Inherits AmendData as this is a database changinf action, so the class will
''' probably benefit from the code used in amend.
''' </remarks>
Public Class RemoveData
    Inherits AmendData

    ''' <summary>This is the sequence that manipulates the data/SQL statement order to get the
    ''' relevant methods to be fired.</summary>
    ''' <remarks>Best to stick with this sequence - you may need to override it should
    ''' you chose to.</remarks>
    Public Overrides Sub ProcessData()
        ' A DELETE takes no ORDER BY, so only the WHERE step follows CreateSQL, and its text comes
        ' after the table name that CreateSQL writes.
        CreateSQL()

        CreateSQLWhere()

        'There is a relevant order of processing, so don't change the order - suggested anyhow!
        'You can insert extra lines should you need to in the middle, 
        'but as a good practice can be no less than these methods should be called
        SetupOLEDB()
        ExecuteSQL()
        ' CompleteOLEDB runs last, after ExecuteSQL has used the command.
        CompleteOLEDB()
    End Sub

    ''' <summary>
    ''' This method links all the SQL clauses that create the full SQL statement. The 
    ''' SQL statement will affect a singular record with the use of the WHERE statement
    '''  which is found in the main DataSQL.
    ''' </summary>
    ''' <remarks>Be aware that the statement will affect one or many records depending
    ''' on the WHERE statement used.  That's the open door I'm afraid.</remarks>
    Friend Overrides Sub CreateSQL()
        ' Only the first DataHolder entry is used as the target table, and it is bracketed as in
        ' GetData, e.g. "Orders" gives "DELETE FROM [Orders] ". A DELETE removes whole rows, so
        ' no column names follow it.
        Dim sqlBuilder As System.Text.StringBuilder = SQL

        'Append the start of the SQL statement
        sqlBuilder.Append("DELETE FROM ")
        'Append the table name
        sqlBuilder.Append("[" & Me.DataSQL.DataHolder(0).ToString & "] ")
        ' Setting the local to Nothing drops only this variable's reference, not the text that was
        ' built.
        sqlBuilder = Nothing

    End Sub

    ''' <summary>
    ''' This method returns the type of SQL class this is used with
    ''' It's only really used for reporting purposes. Can be viewed in the log file
    ''' </summary>
    ''' <value>Returns literally "DELETE" for the log.</value>
    ''' <returns>DELETE is returned from the property</returns>
    ''' <remarks>This is the same as the Transaction name should it be asked for
    ''' from the outer shell.</remarks>
    Public Overrides ReadOnly Property ActionType() As String
        Get
            ' A fixed label that names this action in the log.
            Return "DELETE"
        End Get
    End Property
End Class
