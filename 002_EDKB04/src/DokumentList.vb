' Finds a partner's stored documents whose info values match values read from an XML message.
' Callers build the list with the message and partner number, call AddSelektor once per tag to
' compare, then call Fill; DokumentIds then holds the ids of documents that carry every selector's
' key and value. Fill tracks matches per document through the Filled flag on the shared selector
' objects.
Imports System.Xml

Public Class DokumentList

    Public Property Selektors() As List(Of DokumentSelektor)
    ''' <summary>
    ''' Maps the "key;value" text searched in the database back to its selector; two selectors with
    ''' the same text leave only the later one here.
    ''' </summary>
    Public Property SelektorFromInhalt() As Dictionary(Of String, DokumentSelektor)
    Public Property XmlDocument As XmlDocument
    Public Property PartnerNr As Integer
    Public Property DokumentIds As List(Of String)

    Public Sub New(xmlDocument As XmlDocument, partnerNr As Integer)
        Me.XmlDocument = xmlDocument
        Me.PartnerNr = partnerNr
        Me.Selektors = New List(Of DokumentSelektor)()
    End Sub

    ''' <summary>
    ''' Records a selector only when the tag's value is non-empty, so missing tags take no part in
    ''' the match. Spaces are removed first, then a ';'-separated value is cut to the element at the
    ''' zero-based useValueIndex (-1 keeps it whole), then dates are reformatted; "a;b;c" with index
    ''' 1 becomes "b".
    ''' </summary>
    Public Sub AddSelektor(xmlTagId As String, dokumentWertInhaltId As String, Optional ignoreSpaces As Boolean = False, Optional useValueIndex As Integer = -1, Optional isDate As Boolean = False)
        Dim selektor As New DokumentSelektor
        selektor.XmlTagId = xmlTagId
        selektor.DokumentWertInhaltId = dokumentWertInhaltId
        selektor.Wert = XmlHelper.GetItemValueByTagName(Me.XmlDocument, selektor.XmlTagId)
        If Not String.IsNullOrEmpty(selektor.Wert) Then
            If ignoreSpaces Then
                selektor.Wert = selektor.Wert.Replace(" ", "")
            End If
            If useValueIndex >= 0 Then
                Dim values() As String = selektor.Wert.Split(";")
                selektor.Wert = values(useValueIndex)
            End If
            If isDate Then
                selektor.Wert = GetInhaltDatumFromXmlDatum(selektor.Wert)
            End If

            Me.Selektors.Add(selektor)
        End If
    End Sub

    ''' <summary>
    ''' Expects at least eight characters ordered as four year, two month and two day digits, and
    ''' rearranges them to day.month.year with dots; shorter input makes Substring throw.
    ''' </summary>
    Private Function GetInhaltDatumFromXmlDatum(wert As String) As String
        Return wert.Substring(6, 2) + "." + wert.Substring(4, 2) + "." + wert.Substring(0, 4)
    End Function

    ''' <summary>
    ''' Rebuilds DokumentIds and SelektorFromInhalt on each call; with no selectors no query is sent
    ''' and DokumentIds stays empty.
    ''' </summary>
    Public Sub Fill()
        Me.DokumentIds = New List(Of String)
        Dim connectionString As String = Globals.sConnectionString_edoka
        Me.SelektorFromInhalt = New Dictionary(Of String, DokumentSelektor)
        Using sqlConnection As New SqlClient.SqlConnection(connectionString)
            Using dataTable As New DataTable()
                Using dataAdapter As New SqlClient.SqlDataAdapter()
                    Using sqlCommand As New SqlClient.SqlCommand()
                        sqlCommand.Connection = sqlConnection

                        Dim sqlParamIn As String = ""
                        Dim paramCount As Integer = 0
                        For Each selektor As DokumentSelektor In Me.Selektors
                            Dim sqlParam As String = "@Inhalt" & paramCount.ToString()
                            If sqlParamIn.Length > 0 Then
                                sqlParamIn = sqlParamIn + ","
                            End If
                            sqlParamIn = sqlParamIn + sqlParam
                            Dim inhalt As String = selektor.DokumentWertInhaltId + ";" + selektor.Wert
                            Me.SelektorFromInhalt(inhalt) = selektor
                            sqlCommand.Parameters.AddWithValue(sqlParam, inhalt)
                            paramCount += 1
                        Next
                        If paramCount > 0 Then
                            ' Each selector's value goes in as its own @InhaltN parameter in the
                            ' IN list; ordering by document id keeps one document's rows together,
                            ' which the grouping loop relies on.
                            Dim selectCommandText As String = String.Format("select d.dokumentid, diw.inhalt from dbo.dokument d 
inner join dbo.dokumentinfo_wert diw on d.dokumentid = diw.dokumentid
where d.dokumenttypnr = 1176
and d.nrpar00= {0}
and diw.inhalt in ({1})
order by d.dokumentid, diw.inhalt", Me.PartnerNr, sqlParamIn)
                            sqlCommand.CommandText = selectCommandText

                            dataAdapter.SelectCommand = sqlCommand
                            dataAdapter.Fill(dataTable)

                            ' Example with selectors A and B: rows (5,A), (5,B), (7,A) mark both
                            ' for 5; at the switch to 7, document 5 is kept and the flags are
                            ' cleared; after the loop, 7 lacks B and is dropped.
                            Dim lastDokumentId As String = ""
                            For Each dataRow As DataRow In dataTable.Rows
                                Dim dokumentId As String = dataRow(0)
                                If lastDokumentId = "" Then
                                    lastDokumentId = dokumentId
                                End If
                                If Not lastDokumentId = dokumentId Then
                                    If AllSelektorsFilled() Then
                                        Me.DokumentIds.Add(lastDokumentId)
                                    End If
                                    EmptyAllSelektors()
                                    lastDokumentId = dokumentId
                                End If
                                If lastDokumentId = dokumentId Then
                                    Dim inhalt As String = dataRow(1)
                                    Dim dokumentSelektor As New DokumentSelektor
                                    ' The dictionary holds the same objects as Selektors, so
                                    ' setting Filled here is what AllSelektorsFilled sees.
                                    If Me.SelektorFromInhalt.TryGetValue(inhalt, dokumentSelektor) Then
                                        dokumentSelektor.Filled = True
                                    End If
                                End If
                            Next
                            ' The last group has no following id change, so it is checked here;
                            ' the id stays empty only when no rows came back.
                            If Not lastDokumentId = "" Then
                                If AllSelektorsFilled() Then
                                    Me.DokumentIds.Add(lastDokumentId)
                                End If
                            End If
                        End If
                    End Using
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' An empty selector list yields True.
    ''' </summary>
    Private Function AllSelektorsFilled() As Boolean
        Dim result As Boolean = True
        For Each selektor As DokumentSelektor In Me.Selektors
            If Not selektor.Filled Then
                result = False
                Exit For
            End If
        Next
        Return result
    End Function

    Private Sub EmptyAllSelektors()
        For Each selektor As DokumentSelektor In Me.Selektors
            selektor.Filled = False
        Next
    End Sub
End Class
