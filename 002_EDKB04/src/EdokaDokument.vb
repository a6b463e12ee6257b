''' <summary>
''' Wraps a document id and asks the database for its current status. Cancel acts only when the
''' latest status counts as abgeschlossen. It calls the cancel procedure and reports success only if
''' the status afterwards counts as aufgehoben. Each check opens its own database access.
''' </summary>
Public Class EdokaDokument

    Public Property Id As String

    Public Sub New()
    End Sub

    Public Function Cancel(message As String) As Boolean
        Dim result As Boolean = False

        If Me.IsAbgeschlossen Then
            Dim edokaSqlDb As New EdokaSqlDb(EDKB04.Globals.sConnectionString_edoka)
            edokaSqlDb.CancelDocument(Me.Id, message)
            result = Me.IsAufgehoben
        End If

        Return result
    End Function

    Public Function IsAbgeschlossen() As Boolean
        Dim edokaSqlDb As New EdokaSqlDb(EDKB04.Globals.sConnectionString_edoka)
        Return edokaSqlDb.IsDokumentAbgeschlossen(Me.Id)
    End Function

    Public Function IsAufgehoben() As Boolean
        Dim edokaSqlDb As New EdokaSqlDb(EDKB04.Globals.sConnectionString_edoka)
        Return edokaSqlDb.IsDokumentAufgehoben(Me.Id)
    End Function

End Class
