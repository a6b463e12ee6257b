''' <summary>
''' Pairs an XML tag with a stored info key and its value, plus a per-document match flag.
''' </summary>
Public Class DokumentSelektor

    Public Property XmlTagId() As String
    Public Property DokumentWertInhaltId() As String
    Public Property Wert() As String
    Public Property Filled() As Boolean

    Public Sub New()
        Me.Filled = False
    End Sub

End Class
