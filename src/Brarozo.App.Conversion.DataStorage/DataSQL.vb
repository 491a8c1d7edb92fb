Option Explicit On
Option Strict On

Imports System.Data

Imports Brarozo.App.Conversion.ExceptionHandler

''' <summary>
''' Holds one query definition read from the settings file: two single values, several lists filled
''' in document order, and a DataSet for results.
''' </summary>
Public Class DataSQL
    Private m_ServiceTypeDescription As String = ""
    Private m_DataSourceType As String = ""
    ''' <summary>
    ''' Carries table names, which CreateSchemaData brackets in its CREATE TABLE statement.
    ''' </summary>
    Private m_DataHolder As New ArrayList
    ''' <summary>
    ''' Entries are inserted verbatim into SQL text by CreateSchemaData, so each must already be
    ''' valid column syntax.
    ''' </summary>
    Private m_DataEntities As New ArrayList
    Private m_DataEntityValues As New ArrayList
    ''' <summary>
    ''' Criteria entities, conditions and values are each appended independently in document order;
    ''' nothing in this class ties an entry in one list to an entry in another.
    ''' </summary>
    Private m_DataCriteriaEntites As New ArrayList
    Private m_DataCriteriaConditions As New ArrayList
    Private m_DataCriteriaValues As New ArrayList
    Private m_DataSortedBy As New ArrayList
    Private m_ResultSet As New DataSet

    ''' <summary>
    ''' Empties every list and disposes the DataSet, then sets all fields to Nothing in Finally.
    ''' Afterwards every property returns Nothing, so the instance cannot be refilled, and a new
    ''' DataSQL is needed.
    ''' </summary>
    Public Sub CleanUp()
        Try
            If m_DataHolder IsNot Nothing Then
                m_DataHolder.Clear()
            End If
            If m_DataEntities IsNot Nothing Then
                m_DataEntities.Clear()
            End If
            If m_DataEntityValues IsNot Nothing Then
                m_DataEntityValues.Clear()
            End If
            If m_DataCriteriaEntites IsNot Nothing Then
                m_DataCriteriaEntites.Clear()
            End If
            If m_DataCriteriaConditions IsNot Nothing Then
                m_DataCriteriaConditions.Clear()
            End If
            If m_DataCriteriaValues IsNot Nothing Then
                m_DataCriteriaValues.Clear()
            End If
            If m_DataSortedBy IsNot Nothing Then
                m_DataSortedBy.Clear()
            End If
            If m_ResultSet IsNot Nothing Then
                m_ResultSet.Dispose()
            End If
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        Finally
            m_ServiceTypeDescription = Nothing
            m_DataSourceType = Nothing
            m_DataHolder = Nothing
            m_DataEntities = Nothing
            m_DataEntityValues = Nothing
            m_DataCriteriaEntites = Nothing
            m_DataCriteriaConditions = Nothing
            m_DataCriteriaValues = Nothing
            m_DataSortedBy = Nothing
            m_ResultSet = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Single-valued; the XML loader overwrites it for each matching element, so the last one wins.
    ''' </summary>
    Public Property ServiceTypeDescription() As String
        Get
            Return m_ServiceTypeDescription
        End Get
        Set(ByVal Value As String)
            m_ServiceTypeDescription = Value
        End Set
    End Property
    Public Property DataCriteriaConditions() As ArrayList
        Get
            Return m_DataCriteriaConditions
        End Get
        Set(ByVal Value As ArrayList)
            m_DataCriteriaConditions = Value
        End Set

    End Property

    Public Property DataCriteriaEntites() As ArrayList
        Get
            Return m_DataCriteriaEntites
        End Get
        Set(ByVal Value As ArrayList)
            m_DataCriteriaEntites = Value
        End Set
    End Property


    Public Property DataCriteriaValues() As ArrayList
        Get
            Return m_DataCriteriaValues
        End Get
        Set(ByVal Value As ArrayList)
            m_DataCriteriaValues = Value
        End Set
    End Property


    Public Property DataEntityValues() As ArrayList
        Get
            Return m_DataEntityValues
        End Get
        Set(ByVal Value As ArrayList)
            m_DataEntityValues = Value
        End Set
    End Property

    Public Property DataEntities() As ArrayList
        Get
            Return m_DataEntities
        End Get
        Set(ByVal Value As ArrayList)
            m_DataEntities = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting a list replaces the reference, so the caller's list becomes the stored one, and
    ''' later Adds by the XML loader go into it.
    ''' </summary>
    Public Property DataHolder() As ArrayList
        Get
            Return m_DataHolder
        End Get
        Set(ByVal Value As ArrayList)
            m_DataHolder = Value
        End Set
    End Property

    Public Property DataSortedBy() As ArrayList
        Get
            Return m_DataSortedBy
        End Get
        Set(ByVal Value As ArrayList)
            m_DataSortedBy = Value
        End Set
    End Property

    ''' <summary>
    ''' Single-valued like ServiceTypeDescription; the last matching element in the file wins.
    ''' </summary>
    Public Property DataSourceType() As String
        Get
            Return m_DataSourceType
        End Get
        Set(ByVal Value As String)
            m_DataSourceType = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty DataSet and is disposed by CleanUp, so a reference kept after CleanUp
    ''' points to a disposed object.
    ''' </summary>
    Public Property ResultSet() As DataSet
        Get
            Return m_ResultSet
        End Get
        Set(ByVal Value As DataSet)
            m_ResultSet = Value
        End Set
    End Property

End Class
