Imports System.Xml

''' <summary>
''' Reads values out of a message. Element names compare without regard to case, because the
''' callers spell one element both AvqObjId and avqObjId.
''' </summary>
Public Class XmlHelper

    Private Shared Function ElementsByName(ByVal doc As XmlDocument, ByVal tagName As String) As List(Of XmlElement)
        Dim result As New List(Of XmlElement)
        For Each node As XmlNode In doc.SelectNodes("//*")
            If String.Equals(node.LocalName, tagName, StringComparison.OrdinalIgnoreCase) Then
                result.Add(CType(node, XmlElement))
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' The InnerText of the first element of that name in document order, "" when there is none.
    ''' </summary>
    Public Shared Function GetItemValueByTagName(ByVal doc As XmlDocument, ByVal tagName As String) As String
        Dim elements As List(Of XmlElement) = ElementsByName(doc, tagName)
        If elements.Count = 0 Then
            Return ""
        End If
        Return elements(0).InnerText
    End Function

    ''' <summary>
    ''' One row per element of that name, one String column per child element name in the order
    ''' first seen, "" where a row lacks a child.
    ''' </summary>
    Public Shared Function ConvertXmlNodeListToDataTable(ByVal doc As XmlDocument, ByVal tagName As String) As DataTable
        Dim table As New DataTable(tagName)
        Dim elements As List(Of XmlElement) = ElementsByName(doc, tagName)
        For Each element As XmlElement In elements
            For Each child As XmlNode In element.ChildNodes
                If TypeOf child Is XmlElement AndAlso Not table.Columns.Contains(child.LocalName) Then
                    table.Columns.Add(child.LocalName, GetType(String)).DefaultValue = ""
                End If
            Next
        Next
        For Each element As XmlElement In elements
            Dim row As DataRow = table.NewRow()
            For Each child As XmlNode In element.ChildNodes
                If TypeOf child Is XmlElement Then
                    row(child.LocalName) = child.InnerText
                End If
            Next
            table.Rows.Add(row)
        Next
        Return table
    End Function

End Class
