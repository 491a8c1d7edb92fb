Option Explicit On
Option Strict On

Imports System.Xml
Imports System.Xml.XPath

Imports Brarozo.App.Conversion.Common
Imports Brarozo.App.Conversion.ExceptionHandler

''' <summary>
''' Parses the settings file on each request and keeps the one matching definition in a shared
''' DataSQL; RemoveAll or Dispose releases it.
''' </summary>
Public Class DataSQLXMLCache
    Implements IDisposable

    ''' <summary>
    ''' Shared by all callers, so a successful GetDataSQL call replaces what earlier callers
    ''' received.
    ''' </summary>
    Private Shared m_DataSQLInstance As DataSQL

    ''' <summary>
    ''' ConfigLocation must end with a separator, because the file name is appended directly.
    ''' </summary>
    Private Shared m_ConversionXMLPath As String = Utilities.GetConfigInfo("ConfigLocation") & "ConversionDAL.xml"

    ''' <summary>
    ''' Re-reads and re-parses the file on every call. When no DataRequirement matches, the field is
    ''' left untouched, so the result is the previous definition or Nothing.
    ''' </summary>
    Public Shared Function GetDataSQL(ByVal currentDataRequirement As String) As DataSQL

        StoreXMLCache(currentDataRequirement)

        Return m_DataSQLInstance

    End Function


    ''' <summary>
    ''' Clears the shared definition, not anything owned by this instance.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        DataSQLXMLCache.RemoveAll()
    End Sub

    Public Shared Sub RemoveAll()

        If m_DataSQLInstance IsNot Nothing Then
            m_DataSQLInstance.CleanUp()
            m_DataSQLInstance = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Walks each ServiceType's child elements until one whose DataRequirement equals the argument
    ''' (case-sensitive) has been read in full. The matching ServiceType's other children, and their
    ''' element children, are fed to GetNodeInfo.
    ''' </summary>
    Private Shared Sub StoreXMLCache(ByVal dataRequirement As String)

        Dim configDocument As XPathDocument = Nothing
        Dim configNavigator As XPathNavigator
        Dim serviceTypeIterator As XPathNodeIterator
        Dim childIterator As XPathNodeIterator
        Dim grandchildIterator As XPathNodeIterator
        Dim strServiceTypeDescription As String = ""
        Dim strDataRequirement As String = ""
        Dim foundDataRequirements As Boolean = False

        Try
            Dim readerSettings As New XmlReaderSettings
            ' DTD declarations are ignored and no resolver is set, so reading fetches no external
            ' entities.
            readerSettings.DtdProcessing = DtdProcessing.Ignore
            readerSettings.XmlResolver = Nothing
            Using configReader As XmlReader = XmlReader.Create(m_ConversionXMLPath, readerSettings)
                configDocument = New XPathDocument(configReader)
            End Using
        Catch ex As Exception
            Throw New ConversionException(ex.ToString, ex, "", "", "", "Brarozo.App.Conversion.DataStorage.DataSQLXMLCache: StoreXMLCache()")
        End Try

        configNavigator = configDocument.CreateNavigator
        serviceTypeIterator = configNavigator.Select("/ServiceData/ServiceType")

        ' And evaluates both sides, so MoveNext runs once more after a match. The flag is checked
        ' only between ServiceTypes, so the matching ServiceType's later children are still read.
        Do While serviceTypeIterator.MoveNext And Not foundDataRequirements
            Try
                If serviceTypeIterator.Current.HasChildren Then
                    childIterator = serviceTypeIterator.Current.SelectChildren(XPathNodeType.Element)
                    Do While childIterator.MoveNext
                        Try
                            If childIterator.Current.Name.Equals("DataRequirement") Then

                                ' DataRequirement is expected as the first child. On a mismatch,
                                ' Exit Do skips the rest of that ServiceType, but any children
                                ' placed before it would already have gone to GetNodeInfo.
                                If childIterator.Current.Value.Equals(dataRequirement) Then
                                    ' A fresh DataSQL with empty lists replaces the shared one
                                    ' only on a match.
                                    m_DataSQLInstance = New DataSQL
                                    strDataRequirement = childIterator.Current.Value
                                    foundDataRequirements = True
                                Else
                                    Exit Do
                                End If
                            Else
                                ' Value is the concatenated text of the element and all its
                                ' descendants, so a wrapper element is passed here too; its name
                                ' matches no case and is ignored.
                                If childIterator.Current.Value.Length > 0 Then
                                    GetNodeInfo(childIterator.Current.Name, childIterator.Current.Value, strDataRequirement)
                                End If
                            End If
                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                        End Try
                        Try
                            ' Leaf children of a wrapper are handled here, one level down only;
                            ' e.g. a wrapper holding two DataEntity elements adds both, in order.
                            If childIterator.Current.HasChildren Then
                                grandchildIterator = childIterator.Current.SelectChildren(XPathNodeType.Element)
                                Do While grandchildIterator.MoveNext
                                    If grandchildIterator.Current.Value.Length > 0 Then
                                        GetNodeInfo(grandchildIterator.Current.Name, grandchildIterator.Current.Value, strDataRequirement)
                                    End If
                                Loop
                            End If
                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                        End Try
                    Loop
                End If
            Catch ex As Exception
                ExceptionLogger.LogException(ex)
            End Try
        Loop

        configDocument = Nothing
        configNavigator = Nothing
        serviceTypeIterator = Nothing

    End Sub


    ''' <summary>
    ''' Dispatches one element by its exact, case-sensitive name. List-type names append, the two
    ''' single values overwrite, and unknown names are ignored. It writes to the shared instance,
    ''' which must already exist.
    ''' </summary>
    Private Shared Sub GetNodeInfo(ByVal nodeName As String, _
                        ByVal nodeValue As String, _
                        ByVal currentDataRequirement As String)

        Try
            Select Case nodeName
                Case "ServiceTypeDescription"
                    m_DataSQLInstance.ServiceTypeDescription = nodeValue
                Case "DataSourceType"
                    m_DataSQLInstance.DataSourceType = nodeValue


                Case "DataHolder"
                    m_DataSQLInstance.DataHolder.Add(nodeValue)
                Case "DataEntity"
                    m_DataSQLInstance.DataEntities.Add(nodeValue)
                Case "DataEntityValue"
                    m_DataSQLInstance.DataEntityValues.Add(nodeValue)
                Case "DataCriteriaValue"
                    m_DataSQLInstance.DataCriteriaValues.Add(nodeValue)
                Case "DataCriteriaEntity"
                    m_DataSQLInstance.DataCriteriaEntites.Add(nodeValue)
                Case "DataCriteriaCondition"
                    m_DataSQLInstance.DataCriteriaConditions.Add(nodeValue)
                Case "DataSortedByEntities"
                    m_DataSQLInstance.DataSortedBy.Add(nodeValue)
            End Select

        Catch ex As Exception
            ExceptionLogger.LogException(ex)

        End Try

    End Sub


End Class
