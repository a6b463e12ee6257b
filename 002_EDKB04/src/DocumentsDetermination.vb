' Abstract base for document determinations: holds the contract XML and connection string, starts
' with empty item and result lists, and leaves Render to subclasses.
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports bms

Public MustInherit Class DocumentsDetermination
    Implements Determination

    Public Property Contract() As XmlDocument
    Public Property ConnectionString() As String

    Public Property Items() As List(Of EdokaDokument)
    Public Property Results() As List(Of Result)

    Public Sub New()
        Items = New List(Of EdokaDokument)
        Results = New List(Of Result)
    End Sub

    Public MustOverride Function Render() As Boolean Implements Determination.Render

End Class
