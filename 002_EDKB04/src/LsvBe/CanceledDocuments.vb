' Cancels the stored document that matches an incoming contract message. It reuses
' ExistingDocuments for the search and passes its Results on.
Imports Common.Common

Namespace LsvBe
Public Class CanceledDocuments
    Inherits DocumentsDetermination

    Public Sub New()
        MyBase.New
    End Sub

    Public Overrides Function Render() As Boolean
        Dim result As Boolean = False

        Dim existingDocuments As New ExistingDocuments()
        existingDocuments.ConnectionString = Me.ConnectionString
        existingDocuments.Contract = Me.Contract
        existingDocuments.Render()
        Results.AddRange(existingDocuments.Results)

        ' Cancels only when exactly one document matched; none or several leave everything
        ' untouched and Render returns False. Items receives the document only if its status
        ' afterwards is aufgehoben.
        If existingDocuments.Items.Count = 1 Then
            For Each item As EdokaDokument In existingDocuments.Items
                result = item.Cancel("EDKB04 hat eine LSV Stammdaten Message von Avaloq erhalten und deshalb das Dokument aufgehoben")
                If result Then
                    Items.Add(item)
                End If
            Next
        End If

        Return result
    End Function

End Class
End Namespace
