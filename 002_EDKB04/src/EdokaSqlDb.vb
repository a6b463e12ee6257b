''' <summary>
''' Runs document status and mail operations against the database, opening a new connection per call
''' from the stored connection string. The status number comes from the newest status history row of
''' the document, ordered by creation time and joined to the status table; with no history row it is
''' 0. IsDokumentAbgeschlossen and IsDokumentAufgehoben only compare that number with -2 and -3.
''' SendMail cuts the message to its first 1020 characters before passing address, subject and text
''' to a stored procedure. CancelDocument passes the id and message to the cancel procedure.
''' </summary>
Public Class EdokaSqlDb

    Public Property ConnectionString() As String

    Public Sub New(connectionString As String)
        Me.ConnectionString = connectionString
    End Sub

    Public Function GetDokumentStatusBezeichnungsNr(dokumentId As String) As Integer
        Dim result As Integer = 0

        Using sqlConnection As New SqlClient.SqlConnection(Me.ConnectionString)
            Using sqlCommand As New SqlClient.SqlCommand("select top 1 ds.status_bezeichnungnr from dbo.statushistory sh
inner join dbo.dokument_status ds on ds.dokument_statusnr = sh.status
where dokumentid = @dokumentid
order by sh.erstellt_am desc", sqlConnection)

                Using dataTable As New DataTable
                    Using dataAdapter As New SqlClient.SqlDataAdapter
                        sqlCommand.Parameters.AddWithValue("@dokumentid", dokumentId)

                        dataAdapter.SelectCommand = sqlCommand
                        dataAdapter.Fill(dataTable)

                        If dataTable.Rows.Count = 1 Then
                            result = dataTable.Rows(0).Item(0)
                        End If
                    End Using
                End Using
            End Using
        End Using

        Return result
    End Function

    Public Function IsDokumentAbgeschlossen(dokumentId As String) As Boolean
        Dim result As Boolean = False

        If GetDokumentStatusBezeichnungsNr(dokumentId) = -2 Then
            result = True
        End If

        Return result
    End Function

    Public Function IsDokumentAufgehoben(dokumentId As String) As Boolean
        Dim result As Boolean = False

        If GetDokumentStatusBezeichnungsNr(dokumentId) = -3 Then
            result = True
        End If

        Return result
    End Function

    Public Sub SendMail(email As String, betreff As String, meldung As String)
        If meldung.Length > 1020 Then
            meldung = meldung.Substring(0, 1020)
        End If

        Using sqlConnection As New SqlClient.SqlConnection(Me.ConnectionString)
            Using sqlCommand As New SqlClient.SqlCommand("dbo.sp_sendmail", sqlConnection)
                sqlConnection.Open()
                sqlCommand.CommandType = CommandType.StoredProcedure
                sqlCommand.Parameters.AddWithValue("@email", email)
                sqlCommand.Parameters.AddWithValue("@betreff", betreff)
                sqlCommand.Parameters.AddWithValue("@meldung", meldung)
                sqlCommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub CancelDocument(dokumentId As String, meldung As String)
        Using sqlConnection As New SqlClient.SqlConnection(Me.ConnectionString)
            Using sqlCommand As New SqlClient.SqlCommand("dbo.sp_dokument_aufheben_nach_dokumentid", sqlConnection)
                sqlConnection.Open()
                sqlCommand.CommandType = CommandType.StoredProcedure
                sqlCommand.Parameters.AddWithValue("@dokumentid", dokumentId)
                sqlCommand.Parameters.AddWithValue("@Meldung ", meldung)
                sqlCommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub


End Class
