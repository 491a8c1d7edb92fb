' Builds and runs an INSERT of one row from the DataSQL lists. It inherits AmendData for the
' parameter list and the parameter-binding ExecuteSQL, and replaces only the SQL text and the step
' order, which has no WHERE clause. String values travel as positional ? parameters, while other
' values are written into the text.
Imports System.Data.OleDb

Imports Brarozo.App.Conversion.ExceptionHandler
Imports Brarozo.App.Conversion.Common.Utilities

Public Class AddData
    Inherits AmendData

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' CreateSQL must run before SetupOLEDB because the command copies SQL when it is created.
    ''' </summary>
    Public Overrides Sub ProcessData()
        'redefine the inherited sql action
        CreateSQL()
        SetupOLEDB()
        ExecuteSQL()
        CompleteOLEDB()
    End Sub

    '##ModelId=3DEC5CF70005
    Friend Overrides Sub CreateSQL()

        With SQL

            ' Cleared first so values from an earlier call do not shift the positional binding.
            m_ParameterValues.Clear()

            Try

                'Build the SQL to perform the specific data layer function
                .Append("INSERT INTO ")
                'lets not worry about the data holder for any add or amends
                'or at the cursor for that matter
                .Append( _
                    "[" & DataSQL.DataHolder.Item(0).ToString & "] ( " _
                    )
                ' Only the first DataHolder item is used as the table, and columns and values are
                ' paired by position. For example, Code, Qty and Price with values A1, 3 and 2.5D
                ' give INSERT INTO [Stock] ( [Code], [Qty], [Price] ) VALUES ( ?, 3, 2.5) with A1
                ' as the only parameter.
                For i As Integer = 0 To DataSQL.DataEntities.Count - 1

                    .Append( _
                        "[" & DataSQL.DataEntities.Item(i).ToString & "], " _
                        )

                Next
                .Remove(SQL.Length - 2, 2)
                .Append(" ) VALUES ( ")

            Catch ex As Exception
                Throw New ConversionException(ex.ToString, ex, "", "", SQL.ToString, "Brarozo.App.Conversion.DataStorage.AddData: CreateSQL()")
            End Try

            'Process all the variant data types
            For i As Integer = 0 To DataSQL.DataEntityValues.Count - 1
                Try
                    Dim vbType As String = DataSQL.DataEntityValues.Item(i).GetType.ToString()
                    Dim strArg As String = DataSQL.DataEntityValues.Item(i).ToString()
                    ' Types not listed, such as Integer or Boolean, fall through and are written
                    ' as their unquoted ToString text.
                    Select Case vbType
                        Case GetType(String).ToString
                            m_ParameterValues.Add(strArg)
                            strArg = "?"
                        Case GetType(DBNull).ToString
                            strArg = "NULL"
                        ' The invariant culture keeps the decimal point as "." whatever the
                        ' machine locale, so 2.5 is never written as 2,5.
                        Case GetType(Decimal).ToString, GetType(Double).ToString, GetType(Single).ToString
                            strArg = Convert.ToString(DataSQL.DataEntityValues.Item(i), Globalization.CultureInfo.InvariantCulture)
                        Case GetType(DateTime).ToString
                            ' Date.MinValue is treated as no date and stored as NULL.
                            If CDate(DataSQL.DataEntityValues.Item(i)) = Date.MinValue Then
                                strArg = "NULL"
                            Else
                                strArg = """" & FormatDateTime(CDate(strArg), DateFormat.GeneralDate) & """"
                            End If
                    End Select
                    .Append(strArg & ", ")
                Catch ex As Exception
                    Throw New ConversionException(ex.ToString, ex, "", "", SQL.ToString, "Brarozo.App.Conversion.DataStorage.AddData: CreateSQL()")
                End Try
            Next i

            .Remove(SQL.Length - 2, 2)
            .Append(")")

        End With

    End Sub

    '##ModelId=3DEC6B8C025A
    Public Overrides ReadOnly Property ActionType() As String

        Get
            Return "INSERT"
        End Get

    End Property

End Class
