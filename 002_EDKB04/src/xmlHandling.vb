' Reads one incoming XML message and writes its contents into the EDOKA database, choosing the
' handler by the text of the resultName element. The constructor parses the XML into the shared
' doc field, copies a few values and repeated elements into fields, and calls the update routine
' for that message type. The routines read further values from doc through XmlHelper. They then
' insert or update rows with SqlDataAdapter and SqlCommandBuilder, or call stored procedures. A
' partner message runs Update_Partner, then Update_Angestelltenart, then Update_VIP, and stops at
' the first one that returns False; Update_Partner sets partnernr, which the later two need. The
' outcome is left in Result for the caller to read after construction.
Imports System
Imports System.Data
Imports System.Xml
Imports System.Data.SqlClient
Imports Common
Imports System.Collections.Generic

Public Class xmlHandling
    ''' <summary>
    ''' Backing field of Result; the constructor sets it to True first and each handler then
    ''' overwrites it with its own outcome.
    ''' </summary>
    Private m_result As Boolean
    ''' <summary>
    ''' Holds the "typ" element of a partner message; the value "BP" makes Update_PersonBeziehung
    ''' select and match relations by bp_nr, and any other value by person_nummer.
    ''' </summary>
    Dim Partner_Typ As String
    ''' <summary>
    ''' Holds the "art" element; Update_Partner writes cdpaw00 as "N" for "NAT", "J" for "JUR" and
    ''' "U" for any other value, including a missing one.
    ''' </summary>
    Dim Partner_Art As String
    Dim Resultvalue As String
    ''' <summary>
    ''' Rows built from the personbeziehung elements of a partner message; Update_PersonBeziehung
    ''' reads the columns key_to, reltyp and end_date from them.
    ''' </summary>
    Dim PersonBeziehung As New DataTable
    ''' <summary>
    ''' Rows built from the adresse elements. Update_Adressbeziehungen and
    ''' Update_VVAdressbeziehungen read avqObjId and Typ from them. Only the partner, container,
    ''' account, loan and safe-deposit cases load it. In the document case it stays an empty table
    ''' with no rows.
    ''' </summary>
    Dim AddrBeziehung As New DataTable
    ''' <summary>
    ''' Suffix such as " insert" or " update" for the success log line. It is shared by all
    ''' routines, so a routine that does not set it logs the value left by the routine before it.
    ''' </summary>
    Dim sAction As String = ""
    ''' <summary>
    ''' The parsed message. Every helper reads its values from here, so it must be loaded before any
    ''' update routine runs.
    ''' </summary>
    Dim doc As New XmlDocument
    ''' <summary>
    ''' Partner number taken from avqObjKey in Update_Partner. Update_Angestelltenart, Update_VIP
    ''' and both relation routines use it in their queries and new rows, so Update_Partner has to
    ''' run before them.
    ''' </summary>
    Dim partnernr As Integer
    ''' <summary>
    ''' Verfuegungsrecht rows of a Verfuegungsrechte message, compared by Update_Verfuegungsrechte
    ''' against the rights already stored for pnr.
    ''' </summary>
    Dim vvr As DataTable = New DataTable
    Dim pnr As Integer = 0
    Dim Angestelltenart As String = ""
    Dim vipCode As String = ""
    Dim OriginalXml As String = ""

    Public Property Result() As Boolean
        Get
            Return m_result
        End Get
        Set(ByVal value As Boolean)
            m_result = value
        End Set
    End Property

    ''' <summary>
    ''' The whole dispatch runs inside one Try, so any exception thrown while parsing or inside a
    ''' handler that does not catch it is logged and turns Result into False. The label exithere
    ''' lies outside the Try and ends the constructor with Result as the failed step left it.
    ''' </summary>
    Sub New(ByVal strdata As String)
        Try
            Result = True
            OriginalXml = strdata
            Dim ds As New DataSet ' Ergebnis-Dataset

            If Me.Result Then
                ' LoadXml throws on malformed text. The outer Catch then logs a read error and
                ' sets Result to False.
                doc.LoadXml(strdata)

                Dim resultName As String = XmlHelper.GetItemValueByTagName(doc, "resultName")
                Select Case resultName

                    Case "Partner Stammdaten"
                        Partner_Typ = XmlHelper.GetItemValueByTagName(doc, "typ")
                        Partner_Art = XmlHelper.GetItemValueByTagName(doc, "art")
                        PersonBeziehung = XmlHelper.ConvertXmlNodeListToDataTable(doc, "personbeziehung")
                        AddrBeziehung = XmlHelper.ConvertXmlNodeListToDataTable(doc, "adresse")
                        Angestelltenart = XmlHelper.GetItemValueByTagName(doc, "angestelltenArt")
                        vipCode = XmlHelper.GetItemValueByTagName(doc, "vipCode")

                        ' Update_Partner must succeed first, because it sets partnernr, which the
                        ' employee-type and VIP routines use to find their rows.
                        Me.Result = Update_Partner()
                        If Me.Result = False Then
                            GoTo exithere
                        End If
                        Me.Result = Update_Angestelltenart(Angestelltenart)
                        If Me.Result = False Then
                            GoTo exithere
                        End If

                        ' The VIP step is the last one, so its return value becomes the final
                        ' Result of a partner message.
                        Me.Result = Update_VIP(vipCode)

                    Case "Adresse Stammdaten"
                        Dim medium As String = XmlHelper.GetItemValueByTagName(doc, "medium")
                        ' The medium element routes the message. The exact text "email" goes to
                        ' the e-mail table, and any other value, including a missing one, goes to
                        ' Partner_Adresse.
                        If medium = "email" Then
                            Me.Result = update_Email()
                        Else
                            Me.Result = update_Adresse()
                        End If

                    Case "Container Stammdaten"
                        AddrBeziehung = XmlHelper.ConvertXmlNodeListToDataTable(doc, "adresse")
                        Me.Result = update_vv()

                    Case "Document Stammdaten"
                        ' A document message without a partnerNummer jumps past all processing.
                        ' Result then stays True, so the message counts as handled although
                        ' nothing was written.
                        If XmlHelper.GetItemValueByTagName(doc, "partnerNummer") = "" Then
                            GoTo bearborte
                        End If
                        Me.Result = update_vv()

                    Case "Konto Stammdaten"
                        AddrBeziehung = XmlHelper.ConvertXmlNodeListToDataTable(doc, "adresse")
                        Me.Result = update_vv()

                    Case "Loan Stammdaten"
                        AddrBeziehung = XmlHelper.ConvertXmlNodeListToDataTable(doc, "adresse")
                        Me.Result = update_vv()

                    ' No statements are attached to this case, so such a message leaves Result at
                    ' True.
                    Case "Mitarbeiter Stammdaten"

                    Case "Verfuegungsrechte"
                        vvr = XmlHelper.ConvertXmlNodeListToDataTable(doc, "Verfuegungsrecht")
                        ' The BpKey text is converted implicitly to Integer. An empty or
                        ' non-numeric value throws, and the outer Catch sets Result to False.
                        pnr = XmlHelper.GetItemValueByTagName(doc, "BpKey")
                        Me.Result = Update_Verfuegungsrechte()

                    Case "Schrankfach Stammdaten"
                        AddrBeziehung = XmlHelper.ConvertXmlNodeListToDataTable(doc, "adresse")
                        Me.Result = update_vv()

                    Case "EDK-Dokument Referenz"
                        Dim DocID As String = XmlHelper.GetItemValueByTagName(doc, "objektRef")
                        Dim ref1 As String = XmlHelper.GetItemValueByTagName(doc, "externeNr")
                        Dim ref2 As String = XmlHelper.GetItemValueByTagName(doc, "formatierteNr")
                        ' The three values are passed on unchanged as the document id and the two
                        ' external references of sp_update_verfuegungsrecht_dokumentid.
                        Me.Result = Update_Dokumentreferenz(DocID, ref1, ref2)

                    Case "LSV Stammdaten"
                        Me.Result = update_lsv()

                    ' An unknown resultName is logged with its value and reported as failed.
                    Case Else
                        m_log.log("EDKB04: Error bei XML->Obj: xmltype:" & resultName, 3)
                        Me.Result = False
                End Select
            End If
bearborte:

        Catch ex As Exception
            m_log.log("EDKB04: Fehler beim Einlesen des XML", 3)
            Me.Result = False
        End Try
exithere:
    End Sub
    ''' <summary>
    ''' Hands the whole parsed document to LsvBe.CanceledDocuments, which does the work against the
    ''' EDOKA connection. Each of its results is written to the log with the result's own Type as
    ''' the log level. When Render returns False, a mail is sent before False is returned to the
    ''' constructor.
    ''' </summary>
    Private Function update_lsv() As Boolean
        Dim cd_edoka As Boolean = True
        Dim cancelDoc As New LsvBe.CanceledDocuments
        Dim r As Result
        cancelDoc.ConnectionString = sConnectionString_edoka
        cancelDoc.Contract = doc
        cd_edoka = cancelDoc.Render()
        For Each r In cancelDoc.Results
            m_log.log(String.Format("EDKB04: {0}", r.Text), r.Type)
        Next
        If cd_edoka = False Then LsvSendMail()
        Return cd_edoka
    End Function
    Sub LsvSendMail()
        ' Sends a fixed notice, with the complete original XML text attached as the third
        ' argument, so the cancelled LSV mandate can be checked by hand.
        Dim edoDb As New EdokaSqlDb(sConnectionString_edoka)
        edoDb.SendMail("zahlungsverkehr@bank.example", "Zur Abklärung: Für die aufgehobene LSV-Belastungsermächtigung wurde im Archiv kein zutreffendes Dokument für die Aufhebung gefunden.", OriginalXml)
    End Sub
#Region " DB-Handling "
    ''' <summary>
    ''' Wenn das XML den Element ElementName enthält, wird dessen Inhalt in die Col ColumnName
    ''' übernommen. Wenn nicht wird die Spalte auf DBNull gesetzt.
    ''' </summary>
    '''<param name="XmlElement">Der Name des XML-Elements (<![CDATA[<ElementName>String</ElementName>]]>)</param>
    ''' <param name="DbRow">Die DataRow in der die Col ColumnName enthalten ist.</param>
    Private Sub UpdateStringRow(ByVal XmlElement As String, ByRef DbRow As DataRow, ByVal ColumnName As String)
        Dim value As String = XmlHelper.GetItemValueByTagName(doc, XmlElement)
        If value <> "" Then
            DbRow(ColumnName) = CObj(value)
        Else
            DbRow(ColumnName) = DBNull.Value
        End If
    End Sub
    ''' <summary>
    ''' A non-numeric value such as "12a" makes Convert.ToInt32 throw. The exception reaches the
    ''' Catch of Update_Partner, so the partner row is not saved.
    ''' </summary>
    Private Sub UpdateIntRow(ByVal XmlElement As String, ByRef DbRow As DataRow, ByVal ColumnName As String)
        Dim value As String = XmlHelper.GetItemValueByTagName(doc, XmlElement)
        If value <> "" Then
            DbRow(ColumnName) = CObj(Convert.ToInt32(value))
        Else
            DbRow(ColumnName) = DBNull.Value
        End If
    End Sub
    ''' <summary>
    ''' The element must be exactly eight digits in yyyyMMdd order. A hyphenated value or a
    ''' different length makes ParseExact throw, which aborts Update_Partner in the same way as a
    ''' bad integer.
    ''' </summary>
    Private Sub UpdateDateRow(ByVal XmlElement As String, ByRef DbRow As DataRow, ByVal ColumnName As String)
        Dim value As String = XmlHelper.GetItemValueByTagName(doc, XmlElement)
        If value <> "" Then
            Dim CreditRatingDate As Date = Date.ParseExact(value, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
            DbRow(ColumnName) = CObj(CreditRatingDate)
        Else
            DbRow(ColumnName) = DBNull.Value
        End If

    End Sub
    Private Sub UpdatePartnerBoersenkotiert(ByRef DbRow As DataRow)
        ' The comparison ignores case, so "y" and "Y" give 1. Any other value, including a missing
        ' element, gives 0.
        If XmlHelper.GetItemValueByTagName(doc, "is_boeko").ToUpper() = "Y" Then
            DbRow("boersenkotiert") = 1
        Else
            DbRow("boersenkotiert") = 0
        End If
    End Sub
    ''' <summary>
    ''' Makes the stored list of authorised e-mail addresses for one partner match the
    ''' semicolon-separated berechtigteEmailAdressen element. It keeps matching rows, deletes stored
    ''' rows that the XML lacks, and inserts addresses that are new. Matching ignores case and
    ''' surrounding blanks. For example, XML " X ;y;;x" against stored "x" and "z" keeps x, deletes
    ''' z and inserts y.
    ''' </summary>
    Private Sub UpdatePartnerBerechtigteEmail(ByVal partnerNr As Integer)
        Try
            'Berech tigte E-Mail-Adressen anlassbezogen pflegen (ohne Aenderungskommando) und deshalb immer Update von partner_berechtigte_email_adresse («partner_nr», basierend auf aktueller Liste des Quellsystems)
            ' idealerweise: in update_partner() vor der if-Deklaration ein Element holen. Wenn nicht vorhanden, wird nichts geändert. Wenn es vorhanden ist, wird in partner_berechtigte_email_adresse kontrolliert ob vorhandene eMail-Adressen bereits in der Liste erfasst sind. Wenn ja keine Änderung, wenn nein, wird eine neue eMail-Adresse in partner_berechtigte_email_adresse  gespeichert. Alle eMail-Adressen die in partner_berechtigte_email_adresse vorhanden sind, aber im aktuellen EDK_Partner-XML fehlen, werden gelöscht.

            Dim tableName = "partner_berechtigte_email_adresse"
            Dim fldId = "id"
            Dim fldPartnerNr = "partner_nr"
            Dim fldEmail = "email_adresse"
            Dim sqlEmail = $"select {fldId}, {fldPartnerNr}, {fldEmail} from dbo.{tableName}"
            Dim sqlSelect = $"{sqlEmail} where {fldPartnerNr} = @{fldPartnerNr}"
            ' Reselects the row by scope_identity() right after the insert. The adapter copies
            ' this returned row back into the new DataRow, so the generated id is filled in.
            Dim sqlSelectInserted = $"{sqlEmail} where {fldId} = scope_identity()"
            Dim sqlInsert = $"insert into dbo.{tableName} ({fldPartnerNr}, {fldEmail}) values (@{fldPartnerNr}, @{fldEmail})"
            Dim sqlInsert_selectInserted = $"{sqlInsert}; {sqlSelectInserted};"
            Dim sqlDelete = $"delete {tableName} where {fldId} = @{fldId}"
            Dim connStr = sConnectionString_edoka
            Dim s = XmlHelper.GetItemValueByTagName(doc, "berechtigteEmailAdressen")
            Dim XmlEmailHash As New Dictionary(Of String, String)
            Dim RelevantDbRows As New List(Of DataRow)
            ' An empty element is split into a single empty entry, and the length check below
            ' drops it. The result is an empty dictionary, so every stored address for the partner
            ' is deleted.
            For Each email In If(String.IsNullOrEmpty(s), "".Split(), s.Split(";"c))
                Dim value = email.Trim()
                Dim key = value.ToLower()
                If value.Length > 0 Then
                    Dim found As String = ""
                    ' Keys are lower-cased, so the first spelling of an address wins and later
                    ' duplicates in the XML are ignored.
                    If XmlEmailHash.TryGetValue(key, found) = False Then
                        XmlEmailHash(key) = value
                    End If
                End If
            Next
            Using conn = New SqlConnection(connStr)
                Using dt = New DataTable()
                    Using adapter = New SqlDataAdapter(sqlSelect, conn)
                        Using insertCmd = New SqlCommand(sqlInsert_selectInserted, conn)
                            Using deleteCmd = New SqlCommand(sqlDelete, conn)
                                adapter.SelectCommand.Parameters.Add(New SqlParameter($"@{fldPartnerNr}", partnerNr))
                                adapter.InsertCommand = insertCmd
                                ' The parameters name their source columns, so during Update the
                                ' adapter fills them from each added or deleted row.
                                adapter.InsertCommand.Parameters.Add(New SqlParameter($"@{fldPartnerNr}", SqlDbType.Int, 4, fldPartnerNr))
                                adapter.InsertCommand.Parameters.Add(New SqlParameter($"@{fldEmail}", SqlDbType.NVarChar, 100, fldEmail))
                                adapter.DeleteCommand = deleteCmd
                                adapter.DeleteCommand.Parameters.Add(New SqlParameter($"@{fldId}", SqlDbType.Int, 4, fldId))
                                ' AddWithKey loads the table's key information together with the
                                ' data, giving the DataTable the schema the insert and delete rows
                                ' are built on.
                                adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                                adapter.Fill(dt)
                                For Each oRow As DataRow In dt.Rows
                                    Dim XmlEmail As String = ""
                                    Dim key = CStr(oRow(fldEmail)).ToLower()
                                    ' A stored address that is also in the XML is removed from the
                                    ' dictionary. That row is left unchanged, and what remains in
                                    ' the dictionary afterwards is exactly the set of addresses to
                                    ' insert.
                                    If XmlEmailHash.TryGetValue(key, XmlEmail) Then
                                        XmlEmailHash.Remove(key)
                                    Else
                                        RelevantDbRows.Add(oRow)
                                    End If
                                Next
                                ' Stored rows missing from the XML are only marked as deleted. The
                                ' single adapter.Update below sends these deletes together with
                                ' the inserts.
                                For Each DbRow As DataRow In RelevantDbRows
                                    DbRow.Delete()
                                Next
                                For Each dbEmail In XmlEmailHash.Values
                                    Dim dRow As DataRow = dt.NewRow()
                                    dRow(fldEmail) = dbEmail
                                    dRow(fldPartnerNr) = partnerNr
                                    dt.Rows.Add(dRow)
                                Next
                                ' Rows that were matched stay Unchanged and produce no statement.
                                ' Only the marked deletions and the added rows reach the database.
                                adapter.Update(dt)
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Dim msg = ex.Message()
            ' The exception is rethrown, so the Catch of Update_Partner logs it and the partner
            ' row is not written.
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Handles two cases. A closed partner is handed to sp_saldierter_partner and nothing else is
    ''' written. Otherwise the partner row is inserted or updated, the e-mail list is synchronised,
    ''' and bkpar00 gets the place of the first active address appended. Then the address and person
    ''' relations are refreshed. Any exception returns False, which stops the constructor before the
    ''' employee-type and VIP steps.
    ''' </summary>
    Private Function Update_Partner() As Boolean
        Try
            ' avqObjKey is converted implicitly to Integer. Non-numeric text throws into the Catch
            ' at the end, and partnernr keeps its earlier value for that log line.
            partnernr = XmlHelper.GetItemValueByTagName(doc, "avqObjKey")
            Dim newRow As Boolean
            Dim mRow As DataRow
            Dim dsPartner As New DataSet
            'SCHON VORHANDEN ??
            Dim sdsPartner As New SqlDataAdapter("select * from partner where nrpar00 = " & partnernr.ToString(), sConnectionString_edoka)
            sdsPartner.SelectCommand.CommandTimeout = Params.SqlTimeout
            'Abfragen ob Partner aufgehoben wurde ?
            'call function check_Saldo

            If hlp_Check_Saldierung(XmlHelper.GetItemValueByTagName(doc, "ablaufDatum"), XmlHelper.GetItemValueByTagName(doc, "status")) Then
                'Update saldierter Partner
                Dim ccmd As New SqlCommand
                Dim conn As New SqlConnection
                Try
                    ccmd.CommandText = "dbo.sp_saldierter_partner"
                    ccmd.CommandTimeout = Params.SqlTimeout
                    ccmd.Parameters.Add(New SqlParameter("@nrpar00", SqlDbType.Int, 36, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, partnernr))
                    ccmd.CommandType = CommandType.StoredProcedure
                    conn.ConnectionString = sConnectionString_edoka
                    conn.Open()
                    ccmd.Connection = conn
                    ccmd.ExecuteNonQuery()
                    conn.Close()
                    ccmd.Dispose()
                    conn.Dispose()
                    sAction = " Saldierung"
                    m_log.log("EDKB04: Partner : " & partnernr.ToString() + sAction + " erfolgreich", 1)
                Catch ex As Exception
                    ' The message uses Err.Description rather than ex.Message; in VB both refer to
                    ' the exception just caught.
                    m_log.log("EDKB04: Partner-Saldierung error (sp_saldierter_partner): PNR=" & partnernr.ToString & ", Msg:" & Err.Description, 3)
                    conn.Dispose()
                    Return False
                End Try

                Return True
            Else
                'Update unsaldierter Partner

                sdsPartner.Fill(dsPartner, "partner")
                Dim mPartner As DataTable = dsPartner.Tables(0)
                ' No stored row for the number means a new DataRow is built. It is only added to
                ' the table further down, after all its columns are set.
                If dsPartner.Tables(0).Rows.Count < 1 Then
                    newRow = True
                    sAction = " insert"
                    mRow = mPartner.NewRow()
                Else
                    newRow = False
                    sAction = " update"
                    mRow = dsPartner.Tables(0).Rows(0)

                End If
                ' IDMSG00 is written only for the segment WEBP; for any other segment the stored
                ' value of an existing row is kept.
                If XmlHelper.GetItemValueByTagName(doc, "kundenSegment") = "WEBP" Then
                    mRow("IDMSG00") = XmlHelper.GetItemValueByTagName(doc, "kundenSegment")
                    mRow("bkpar00") = XmlHelper.GetItemValueByTagName(doc, "vorname") & " " & XmlHelper.GetItemValueByTagName(doc, "name")
                End If

                'Strukturinfos setzen 
                mRow("nrpar00") = partnernr
                ' validto is reset to null before the check, so a message without ablaufDatum
                ' clears an expiry date that was stored earlier.
                mRow("validto") = DBNull.Value
                If XmlHelper.GetItemValueByTagName(doc, "ablaufDatum") <> "" Then
                    mRow("validto") = hlp_Transformdate(XmlHelper.GetItemValueByTagName(doc, "ablaufDatum"))
                End If
                ' This branch runs only after the same check returned False above, so the column
                ' is normally written as False here.
                mRow("saldiert") = hlp_Check_Saldierung(XmlHelper.GetItemValueByTagName(doc, "ablaufDatum"), XmlHelper.GetItemValueByTagName(doc, "status"))
                mRow("cdvsa00") = 0
                mRow("azepl00") = 1
                ' The partner number gets two leading zeros, for example 4711 becomes "004711".
                mRow("nrparad") = "00" + partnernr.ToString
                mRow("TXADZ012") = "" '? Fehlt in XML
                mRow("TXADZ022") = "" '? Fehlt in XML
                mRow("TXADZ032") = "" '? Fehlt in XML
                mRow("TXADZ042") = "" '? Fehlt in XML
                mRow("TXADZ052") = "" '? Fehlt in XML
                mRow("TXADZ062") = "" '? Fehlt in XML
                mRow("TXADZ072") = "" '? Fehlt in XML
                mRow("TXADZ011") = "" '? Fehlt in XML
                mRow("TXADZ021") = "" '? Fehlt in XML
                mRow("TXADZ031") = "" '? Fehlt in XML
                mRow("TXADZ041") = "" '? Fehlt in XML
                mRow("TXADZ051") = "" '? Fehlt in XML
                mRow("TXADZ061") = "" '? Fehlt in XML
                mRow("TXADZ071") = "" '? Fehlt in XML
                ' Format "1" of hlp_MutDatum gives the current time as year-MM-dd-HH.mm.ss.000000,
                ' for example ending in "-09.05.03.000000" at 09:05:03.
                mRow("TSMUT00") = hlp_MutDatum("1") '?? in XML Mutierdatum vom Kerntool ???
                mRow("VDMUTER") = Params.CDMuter
                ' Without a betreuerId, an existing row keeps its stored numeric value. A new row
                ' holds DBNull, which is not numeric, so it gets Params.DefaultBetreuerID.
                If XmlHelper.GetItemValueByTagName(doc, "betreuerId") <> "" Then
                    mRow("nrbeu01") = XmlHelper.GetItemValueByTagName(doc, "betreuerId")
                Else
                    If Not IsNumeric(mRow("nrbeu01")) Then
                        mRow("nrbeu01") = Params.DefaultBetreuerID
                    End If
                End If
                '-----------------------------------------Partner-----------------------------------

                Dim sName As String = ""
                sName = XmlHelper.GetItemValueByTagName(doc, "kurzName")
                ' sName ends up empty, so in each branch below the else part runs and bkpar00
                ' becomes vorname, a space and name, copied into kurzname_stamm.
                sName = ""
                '   Struktur Hauptsatz erstellen
                Select Case Partner_Art
                    Case "NAT"
                        '     Naturliche Person
                        mRow("cdpaw00") = "N"
                        ' Both country codes go through the stored-procedure lookup in
                        ' hlp_TransformLand, which returns "756" when the lookup fails.
                        mRow("nrnat01") = hlp_TransformLand(XmlHelper.GetItemValueByTagName(doc, "nationalitaet"))  '? Muss transformiert werden Code -> Bvdnr
                        mRow("nrdom00") = hlp_TransformLand(XmlHelper.GetItemValueByTagName(doc, "domizilCode"))    '? Muss transformiert werden Code -> Bvdnr
                        ' hlp_TransformDate gives an empty string for a missing or too short date
                        ' and for a date CDate rejects. In those cases GebGruendDat is left as it
                        ' was.
                        Dim GründungDat As String = hlp_Transformdate(XmlHelper.GetItemValueByTagName(doc, "geburtsDatum"))
                        If GründungDat <> "" Then
                            mRow("GebGruendDat") = GründungDat
                        End If
                        If sName <> "" Then
                            mRow("bkpar00") = sName
                            mRow("Kurzname_Stamm") = XmlHelper.GetItemValueByTagName(doc, "name")

                        Else
                            mRow("bkpar00") = XmlHelper.GetItemValueByTagName(doc, "vorname") & " " & XmlHelper.GetItemValueByTagName(doc, "name")
                            mRow("kurzname_stamm") = mRow("bkpar00")
                        End If
                    Case "JUR"
                        'Juristische Person
                        mRow("cdpaw00") = "J"
                        ' For legal persons nrnat01 is filled from domizilCode, since
                        ' nationalitaet is not read in this branch.
                        mRow("nrnat01") = hlp_TransformLand(XmlHelper.GetItemValueByTagName(doc, "domizilCode"))
                        If sName <> "" Then
                            mRow("bkpar00") = sName
                            mRow("Kurzname_Stamm") = XmlHelper.GetItemValueByTagName(doc, "name")

                        Else
                            mRow("bkpar00") = XmlHelper.GetItemValueByTagName(doc, "vorname") & " " & XmlHelper.GetItemValueByTagName(doc, "name")
                            mRow("kurzname_stamm") = mRow("bkpar00")
                        End If
                    Case Else
                        'Partner ist Unbekannt
                        mRow("cdpaw00") = "U"
                        mRow("nrnat01") = hlp_TransformLand(XmlHelper.GetItemValueByTagName(doc, "domizilCode"))    '? Nicht definierert Was
                        If sName <> "" Then
                            mRow("bkpar00") = sName
                            mRow("Kurzname_Stamm") = XmlHelper.GetItemValueByTagName(doc, "name")

                        Else
                            mRow("bkpar00") = XmlHelper.GetItemValueByTagName(doc, "vorname") & " " & XmlHelper.GetItemValueByTagName(doc, "name")
                            mRow("kurzname_stamm") = mRow("bkpar00")
                        End If
                End Select

                ' A missing element sets the column to null. A bad number or date throws and
                ' aborts the whole partner update.
                UpdateStringRow("nameFormatiert", mRow, "name_formated")
                UpdateStringRow("steuerIdentAHV", mRow, "steuerIdentAHV")
                UpdateStringRow("zivilstand", mRow, "zivilstand")
                UpdateStringRow("sex", mRow, "geschlecht")
                UpdateStringRow("bvg_versichert", mRow, "bvg_versichert")
                UpdateIntRow("sectorId", mRow, "sector_id")
                UpdateIntRow("rechtsFormId", mRow, "legal_form_id")
                UpdateIntRow("personRatingId", mRow, "rate_intl_id")
                UpdateDateRow("creditRatingDatum", mRow, "rate_intl_date")
                UpdatePartnerBoersenkotiert(mRow)
                ' The e-mail list is written on its own connection before the partner row is
                ' saved. If that step throws, the partner row is not saved.
                UpdatePartnerBerechtigteEmail(partnernr)

                If newRow Then
                    mPartner.Rows.Add(mRow)
                End If
                ' The command builder derives INSERT and UPDATE from "select * from partner",
                ' which needs the key column in the result.
                Dim sdcpartner As New SqlCommandBuilder(sdsPartner)

                sdsPartner.Update(dsPartner, "partner")
                'Updatefunktion aufrufen
                sName = ""

                ' The place comes from the address links as they are stored before
                ' Update_Adressbeziehungen runs below. An empty result or an error returns "" and
                ' leaves the name as it is.
                sName = Update_BKPAR00(mRow("Nrpar00"))
                If sName <> "" Then
                    ' Example: "Vorname Name" with place "Bern" becomes "Vorname Name, Bern". The
                    ' first Update accepted the row's changes, so this second Update writes only
                    ' these two columns.
                    mRow("BKPAR00") = Trim(mRow("BKPAR00")) & ", " & sName
                    mRow("kurzname_stamm") = mRow("BKPAR00")
                    sdsPartner.Update(dsPartner, "partner")
                End If
                sdsPartner.Dispose()
                dsPartner.Clear()

                'Adressbeziehungen updaten
                Update_Adressbeziehungen()
                'Personen Beziehung updaten
                Update_PersonBeziehung()

                m_log.log("EDKB04: Partner : " & partnernr.ToString() + sAction + " erfolgreich", 1)
                Return True
            End If
        Catch e As Exception
            m_log.log("EDKB04: DBHandling.Partner, Tabelle partner: " + partnernr.ToString + e.Message, 3)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns ORT of the first active address linked to the partner, ordered by adresstype, so the
    ''' link with the lowest type wins. With no linked address, or on any error, it returns an empty
    ''' string.
    ''' </summary>
    Private Function Update_BKPAR00(ByVal pnr As Integer) As String

        Dim ds As New DataSet
        Dim strtrans As String = ""

        Try
            Dim strsql As String = "SELECT dbo.PartnerAdresse.Partnernr, dbo.Partner_Adresse.ORT FROM dbo.Partner_Adresse INNER JOIN "
            strsql = strsql & "dbo.PartnerAdresse ON dbo.Partner_Adresse.ADDR_OBJ_ID = dbo.PartnerAdresse.ADDR_OBJ_ID "
            strsql = strsql & "WHERE (dbo.PartnerAdresse.Partnernr = " & pnr.ToString & ")"
            strsql = strsql & " and (dbo.PartnerAdresse.aktiv = 1) order by adresstype"

            Dim adp As New SqlDataAdapter(strsql, sConnectionString_edoka)
            adp.SelectCommand.CommandTimeout = Params.SqlTimeout
            adp.Fill(ds, "Adressen")

            If ds.Tables(0).Rows.Count > 0 Then
                strtrans = ds.Tables(0).Rows(0).Item("Ort").ToString
            End If
            Return strtrans
        Catch
            Return ""
        Finally
            ds.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Only whether aart is empty counts; its text is never stored. Empty with rows present changes
    ''' each row whose sarec00 is 2 to 7. Non-empty with rows present sets only the first row to 2.
    ''' Non-empty with no rows inserts a new row with 2. Empty with no rows changes nothing and logs
    ''' the sAction left by the previous routine.
    ''' </summary>
    Private Function Update_Angestelltenart(ByVal aart As String) As Boolean
        Dim ds As New DataSet
        Dim sdsEtmia As New SqlDataAdapter("select * from edoka_etmia0_data where nrpar00=" & partnernr.ToString, sConnectionString_edoka)
        Try
            sdsEtmia.SelectCommand.CommandTimeout = Params.SqlTimeout
            sdsEtmia.Fill(ds, "Mitarbeiter")

            If aart = "" And ds.Tables(0).Rows.Count > 0 Then
                For Each mRow As DataRow In ds.Tables(0).Rows
                    ' Only rows whose sarec00 is 2 are changed, so rows with other values keep
                    ' their status and timestamp.
                    If mRow("sarec00") = 2 Then
                        mRow("sarec00") = 7
                        mRow("tsmut00") = Now()
                    End If
                Next
                sAction = " Update "
            Else
                If ds.Tables(0).Rows.Count > 0 Then
                    'Update
                    ds.Tables(0).Rows(0).Item("sarec00") = 2
                    ds.Tables(0).Rows(0).Item("tsmut00") = Now()
                    sAction = " Update "
                Else 'Insert
                    If aart <> "" Then
                        Dim mRow As DataRow
                        mRow = ds.Tables(0).NewRow()
                        mRow("NRPAR00") = partnernr
                        mRow("NRVRN00") = 9999
                        mRow("CDIDF00") = "EDKB04"
                        mRow("NRSPA00") = 1
                        mRow("BKMIA00") = "EDKB04"
                        mRow("NRBTI00") = 0
                        mRow("NRTEL00") = ""
                        mRow("NRTFX00") = ""
                        mRow("SABEU00") = "N"
                        mRow("BEEML00") = ""
                        mRow("CDMUTER") = 1
                        mRow("TSMUT00") = Now()
                        mRow("DMERF00") = Now()
                        mRow("SAREC00") = "2"
                        ds.Tables(0).Rows.Add(mRow)
                        sAction = " Insert "
                    End If
                End If
            End If
            ' The builder generates the INSERT and UPDATE statements used by sdsEtmia.Update from
            ' the select * on edoka_etmia0_data.
            Dim scbetreuer As New SqlCommandBuilder(sdsEtmia)
            sdsEtmia.Update(ds, "Mitarbeiter")
            m_log.log("EDKB04: Mitarbeiter : " & partnernr.ToString & sAction & " erfolgreich", 1)
            Return True
        Catch e As Exception
            m_log.log("EDKB04: DBHandling.Mitarbeiter, Tabelle etmia0_data: " + partnernr.ToString + e.Message, 3)
            Return False
        Finally
            ds.Dispose()
            sdsEtmia.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as Update_Angestelltenart, with "N" as the off value. A missing vipCode is not
    ''' "N", so it sets the first stored row to 2 or inserts a new row.
    ''' </summary>
    Private Function Update_VIP(ByVal VIPCode As String) As Boolean
        Dim ds As New DataSet
        Dim sdsEtVip As New SqlDataAdapter("select * from edoka_ETVIP0_data where nrpar00=" & partnernr.ToString, sConnectionString_edoka)
        Try
            sdsEtVip.SelectCommand.CommandTimeout = Params.SqlTimeout
            sdsEtVip.Fill(ds, "VIP")

            If VIPCode = "N" And ds.Tables(0).Rows.Count > 0 Then
                For Each mRow As DataRow In ds.Tables(0).Rows
                    If mRow("sarec00") = 2 Then
                        mRow("sarec00") = 7
                        mRow("tsmut00") = Now()
                    End If
                Next
                sAction = " update "
            Else
                If ds.Tables(0).Rows.Count > 0 Then
                    'Update
                    ds.Tables(0).Rows(0).Item("sarec00") = 2
                    ds.Tables(0).Rows(0).Item("tsmut00") = Now()
                    sAction = " update "
                Else 'Insert
                    If VIPCode <> "N" Then
                        Dim mRow As DataRow
                        mRow = ds.Tables(0).NewRow()
                        mRow("NRPAR00") = partnernr
                        mRow("NRVRN00") = 9999
                        mRow("NRVIP00") = 1
                        mRow("DSMUT00") = Now()
                        mRow("SAREC00") = "2"
                        ds.Tables(0).Rows.Add(mRow)
                        sAction = " Insert "
                    End If
                End If
            End If
            Dim scbetreuer As New SqlCommandBuilder(sdsEtVip)
            sdsEtVip.Update(ds, "VIP")
            m_log.log("EDKB04: VIP : " & partnernr.ToString & sAction & " erfolgreich", 1)
            Return True
        Catch e As Exception
            m_log.log("EDKB04: DBHandling.Mitarbeiter, Tabelle etvip0_data: " + partnernr.ToString + e.Message, 3)
            Return False
        Finally
            ds.Dispose()
            sdsEtVip.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Matches each incoming address to an active partneradresse row by ADDR_Obj_ID and by type: D
    ''' to 1, H to 2, A to 9. A match is stamped with one shared timestamp, and anything else
    ''' becomes a new active row. Every loaded row left without that timestamp is then set inactive.
    ''' The id of a D address is passed to Update_Kurzname afterwards.
    ''' </summary>
    Public Function Update_Adressbeziehungen()
        ' Update der Adressbeziehungen
        ' Suche zu jedem Aufruf der Funktion alle Adressen
        Dim updated As Date = Now()
        Dim AdrUpdate As Integer = 0
        Dim veraltet As Boolean = False
        Dim ds As New DataSet
        Dim sdsAdresse As New SqlDataAdapter("select * from partneradresse where aktiv=1 and partnernr=" & partnernr.ToString, sConnectionString_edoka)
        sdsAdresse.SelectCommand.CommandTimeout = Params.SqlTimeout
        sdsAdresse.Fill(ds, "Adressen")
        For Each RowB As DataRow In AddrBeziehung.Rows

            'Durchsuchen, ob es die Adresse schon vorhanden ist
            For Each mrow As DataRow In ds.Tables(0).Rows
                ' The flag is reset for each stored row, so after the inner loop it is True only
                ' if the loop left through one of the Exit For statements on a match.
                veraltet = False
                If mrow("ADDR_Obj_ID") = RowB("avqObjId") Then
                    If mrow("Adresstype") = 1 And RowB("Typ") = "D" Then
                        AdrUpdate = mrow("Addr_obj_id")
                        mrow("mutiert_am") = updated
                        veraltet = True
                        Exit For
                    End If
                    If mrow("Adresstype") = 2 And RowB("Typ") = "H" Then
                        mrow("mutiert_am") = updated
                        veraltet = True
                        Exit For
                    End If
                    If mrow("Adresstype") = 9 And RowB("Typ") = "A" Then
                        mrow("mutiert_am") = updated
                        veraltet = True
                        Exit For
                    End If
                End If
            Next
            If veraltet = False Then
                Dim mrow As DataRow
                mrow = ds.Tables(0).NewRow
                mrow("Partnernr") = partnernr
                mrow("Addr_obj_id") = RowB("avqobjid")
                Select Case RowB("Typ")
                    Case "D"
                        mrow("Adresstype") = 1
                        AdrUpdate = mrow("Addr_obj_id")
                    Case "H"
                        mrow("Adresstype") = 2
                    ' Any Typ other than D or H is stored as type 9. Only rows with Typ "A" match
                    ' type 9 on later runs.
                    Case Else
                        mrow("Adresstype") = 9
                End Select
                mrow("erstellt_am") = updated
                mrow("mutiert_am") = updated
                mrow("aktiv") = 1
                mrow("mutierer") = 1
                ds.Tables(0).Rows.Add(mrow)
            End If
        Next
        For Each mrow As DataRow In ds.Tables(0).Rows
            ' Rows matched or added above carry exactly the timestamp in updated. Any other loaded
            ' row is missing from this message and is switched off.
            If mrow("mutiert_am") <> updated Then
                mrow("aktiv") = 0
                mrow("mutiert_am") = updated
                mrow("mutierer") = 1
            End If
        Next

        Dim scbAdresse As New SqlCommandBuilder(sdsAdresse)
        sdsAdresse.Update(ds, "Adressen")
        sdsAdresse.Dispose()
        ds.Dispose()
        ' AdrUpdate is an Integer used as a condition, so 0 (no D address) skips the call and any
        ' other id runs it.
        If AdrUpdate Then Update_Kurzname(AdrUpdate)
    End Function


    ''' <summary>
    ''' Upsert of one e-mail row in Partneremail_data, keyed by AvqObjId, with the address taken
    ''' from zeile1. On update erstellt_am and erstellt_von are overwritten as well. ablaufdatum is
    ''' an empty string unless ablaufDatumAdresse is given, in which case it becomes "yyyy-MM-dd".
    ''' </summary>
    Public Function Update_Email()

        Dim Addr_obj_id As Integer
        Try
            Addr_obj_id = XmlHelper.GetItemValueByTagName(doc, "AvqObjId")
            Dim SQL As String = "SELECT * FROM Partneremail_data where Addr_Obj_ID = " & Addr_obj_id.ToString

            Dim ds As New DataSet
            Dim Newrow As Boolean
            Dim mRow As DataRow
            Dim sdsAddr As New SqlDataAdapter(SQL, sConnectionString_edoka)
            sdsAddr.SelectCommand.CommandTimeout = Params.SqlTimeout
            sdsAddr.Fill(ds, "Addr")
            If ds.Tables(0).Rows.Count < 1 Then
                Newrow = True
                sAction = " insert"
                mRow = ds.Tables(0).NewRow()
                mRow("Addr_obj_id") = Addr_obj_id
            Else
                Newrow = False
                sAction = " update"
                mRow = ds.Tables(0).Rows(0)
            End If

            mRow("email") = XmlHelper.GetItemValueByTagName(doc, "zeile1")
            mRow("erstellt_am") = Now()
            mRow("erstellt_von") = 1
            mRow("mutiert_am") = Now()
            mRow("mutiert_von") = 1
            mRow("aktiv") = 1
            mRow("ablaufdatum") = ""

            If XmlHelper.GetItemValueByTagName(doc, "ablaufDatumAdresse") <> "" Then
                Dim adresshelp As String = XmlHelper.GetItemValueByTagName(doc, "ablaufDatumAdresse")
                mRow("ablaufdatum") = hlp_Convert_Date(adresshelp, 1)
            End If
            If Newrow Then
                ds.Tables(0).Rows.Add(mRow)
            End If

            Dim scomBuilder As New SqlCommandBuilder(sdsAddr)
            sdsAddr.Update(ds, "Addr")
            sdsAddr.Dispose()
            ds.Clear()
            m_log.log("EDKB04: E-Mail Adresse Addr_Obj_IDr: " + Addr_obj_id.ToString + sAction & " erfolgreich", 1)
            Return True
        Catch e As Exception
            m_log.log("EDKB04: E-Mail DBHandling.Adresse" + Addr_obj_id.ToString + " : " + e.Message, 3)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Synchronises partner_rel rows for the partner. For a BP, stored rows are matched by
    ''' Person_Nummer against key_to; otherwise they are matched by BP_Nr. Only the reltyp values
    ''' reg_owner (type 2) and acc_owner_lim (type 6) are matched or added. Every other active
    ''' stored row, including rows of other types, ends up with aktiv 0.
    ''' </summary>
    Public Function Update_PersonBeziehung()
        ' Update der PersonBeziehungen
        ' Suche zu jedem Aufruf der Funktion alle Personbeziehungen
        Dim sDS As String
        If Partner_Typ = "BP" Then
            sDS = "Select * from partner_rel where aktiv=1 and bp_nr=" & partnernr.ToString
        Else
            sDS = "Select * from partner_rel where aktiv=1 and person_nummer=" & partnernr.ToString
        End If

        Dim updated As Date = Now()
        Dim veraltet As Boolean = False
        Dim ds As New DataSet
        Dim sdsBeziehung As New SqlDataAdapter(sDS, sConnectionString_edoka)
        sdsBeziehung.SelectCommand.CommandTimeout = Params.SqlTimeout

        sdsBeziehung.Fill(ds, "Beziehung")

        '-----------------------------------------------KONSOLIDIERUNG ---------------------------------------
        If Partner_Typ = "BP" Then
            '-----------------------------------------------BP ---------------------------------------
            For Each RowB As DataRow In PersonBeziehung.Rows

                'Durchsuchen, ob es die Personbeziehung schon vorhanden ist
                For Each mrow As DataRow In ds.Tables(0).Rows
                    veraltet = False
                    If mrow("Person_Nummer").ToString = RowB("key_to").ToString Then
                        If RowB("reltyp") = "reg_owner" And mrow("BP_Person_Rel_Typ") = 2 Then
                            mrow("mutiert_am") = updated
                            veraltet = True
                            Exit For
                        End If
                        If RowB("reltyp") = "acc_owner_lim" And mrow("BP_Person_Rel_Typ") = 6 Then
                            mrow("mutiert_am") = updated
                            veraltet = True
                            Exit For
                        End If
                    End If
                Next
                If veraltet = False And (RowB("reltyp") = "reg_owner" Or RowB("reltyp") = "acc_owner_lim") Then
                    Dim mrow As DataRow
                    mrow = ds.Tables(0).NewRow
                    mrow("Person_Nummer") = RowB("key_to")
                    mrow("Person_Obj_ID") = 0
                    If RowB("reltyp") = "reg_owner" Then
                        mrow("BP_Person_Rel_Typ") = 2
                    End If
                    If RowB("reltyp") = "acc_owner_lim" Then
                        mrow("BP_Person_Rel_Typ") = 6
                    End If
                    If RowB("reltyp") = "acc_owner" Then
                        mrow("BP_Person_Rel_Typ") = 1
                    End If
                    mrow("bp_nr") = partnernr
                    mrow("erstellt_am") = updated
                    mrow("mutiert_am") = updated
                    mrow("Mutierer") = 1
                    ' An empty end_date becomes "2712-12-31" in hlp_Convert_Date, so the new row
                    ' stays active. A past date stores the row with Aktiv 0 at once.
                    mrow("Gueltig_bis") = hlp_Convert_Date(RowB("end_date"), 1)
                    If mrow("gueltig_bis") < Now() Then
                        mrow("Aktiv") = 0
                    Else
                        mrow("aktiv") = 1
                    End If

                    ds.Tables(0).Rows.Add(mrow)
                End If
            Next
            For Each mrow As DataRow In ds.Tables(0).Rows
                If mrow("mutiert_am") <> updated Then
                    mrow("aktiv") = 0
                    mrow("mutiert_am") = updated
                    mrow("mutierer") = 1
                End If
            Next

            Dim scbBeziehung As New SqlCommandBuilder(sdsBeziehung)
            sdsBeziehung.Update(ds, "Beziehung")
            sdsBeziehung.Dispose()
            sdsBeziehung.Dispose()
        Else
            '-----------------------------------------------PNR ---------------------------------------
            For Each RowB As DataRow In PersonBeziehung.Rows

                'Durchsuchen, ob es die Personbeziehung schon vorhanden ist
                For Each mrow As DataRow In ds.Tables(0).Rows
                    veraltet = False
                    If mrow("BP_Nr").ToString = RowB("key_to").ToString Then
                        If RowB("reltyp") = "reg_owner" And mrow("BP_Person_Rel_Typ") = 2 Then
                            mrow("mutiert_am") = updated
                            veraltet = True
                            Exit For
                        End If
                        If RowB("reltyp") = "acc_owner_lim" And mrow("BP_Person_Rel_Typ") = 6 Then
                            veraltet = True
                            mrow("mutiert_am") = updated
                            Exit For
                        End If
                    End If
                Next
                If veraltet = False And (RowB("reltyp") = "reg_owner" Or RowB("reltyp") = "acc_owner_lim") Then
                    Dim mrow As DataRow
                    mrow = ds.Tables(0).NewRow
                    ' In the person branch the roles are reversed: the message's own partner
                    ' number is Person_Nummer, and key_to becomes bp_nr.
                    mrow("Person_Nummer") = partnernr
                    mrow("Person_Obj_ID") = 0
                    If RowB("reltyp") = "reg_owner" Then
                        mrow("BP_Person_Rel_Typ") = 2
                    End If
                    If RowB("reltyp") = "acc_owner_lim" Then
                        mrow("BP_Person_Rel_Typ") = 6
                    End If
                    If RowB("reltyp") = "acc_owner" Then
                        mrow("BP_Person_Rel_Typ") = 1
                    End If
                    mrow("bp_nr") = RowB("key_to")
                    mrow("erstellt_am") = updated
                    mrow("mutiert_am") = updated
                    mrow("Mutierer") = 1
                    mrow("Gueltig_bis") = hlp_Convert_Date(RowB("end_date"), 1)
                    If mrow("gueltig_bis") < Now() Then
                        mrow("Aktiv") = 0
                    Else
                        mrow("aktiv") = 1
                    End If
                    ds.Tables(0).Rows.Add(mrow)
                End If
            Next
            For Each mrow As DataRow In ds.Tables(0).Rows
                If mrow("mutiert_am") <> updated Then
                    mrow("aktiv") = 0
                    mrow("mutiert_am") = updated
                    mrow("mutierer") = 1
                End If
            Next

            Dim scbBeziehung As New SqlCommandBuilder(sdsBeziehung)
            sdsBeziehung.Update(ds, "Beziehung")
            sdsBeziehung.Dispose()
            sdsBeziehung.Dispose()
        End If
    End Function
    ''' <summary>
    ''' Upsert of one Partner_Adresse row keyed by AvqObjId. Most elements are copied as read, so a
    ''' missing element becomes an empty string; only co becomes null through UpdateStringRow. After
    ''' saving, the stored procedure for short names runs for the same address id.
    ''' </summary>
    Public Function update_Adresse()

        Dim Addr_obj_id As Integer
        Try
            Addr_obj_id = XmlHelper.GetItemValueByTagName(doc, "AvqObjId")
            Dim SQL As String = "SELECT * FROM Partner_Adresse where Addr_Obj_ID = " & Addr_obj_id.ToString

            Dim ds As New DataSet
            Dim Newrow As Boolean
            Dim mRow As DataRow
            Dim sdsAddr As New SqlDataAdapter(SQL, sConnectionString_edoka)
            sdsAddr.SelectCommand.CommandTimeout = Params.SqlTimeout
            sdsAddr.Fill(ds, "Addr")
            If ds.Tables(0).Rows.Count < 1 Then
                Newrow = True
                sAction = " insert"
                mRow = ds.Tables(0).NewRow()
                mRow("Addr_obj_id") = Addr_obj_id
            Else
                Newrow = False
                sAction = " update"
                mRow = ds.Tables(0).Rows(0)
            End If

            mRow("Zeile1") = XmlHelper.GetItemValueByTagName(doc, "zeile1")
            mRow("Zeile2") = XmlHelper.GetItemValueByTagName(doc, "zeile2")
            mRow("Zeile3") = XmlHelper.GetItemValueByTagName(doc, "zeile3")
            mRow("Zeile4") = XmlHelper.GetItemValueByTagName(doc, "zeile4")
            mRow("Zeile5") = XmlHelper.GetItemValueByTagName(doc, "zeile5")
            mRow("Zeile6") = XmlHelper.GetItemValueByTagName(doc, "zeile6")
            mRow("Zeile7") = XmlHelper.GetItemValueByTagName(doc, "zeile7")
            mRow("Titel_Vorgestellt") = XmlHelper.GetItemValueByTagName(doc, "titelVorgestellt")
            mRow("Vorname_1") = XmlHelper.GetItemValueByTagName(doc, "vorname1")
            mRow("Vorname_2") = XmlHelper.GetItemValueByTagName(doc, "vorname2")
            mRow("Vorname_3") = XmlHelper.GetItemValueByTagName(doc, "vorname3")
            mRow("Vorname_4") = XmlHelper.GetItemValueByTagName(doc, "vorname4")
            mRow("Nachname") = XmlHelper.GetItemValueByTagName(doc, "nachname")
            mRow("Firma") = XmlHelper.GetItemValueByTagName(doc, "firma")
            mRow("namenzusatz") = XmlHelper.GetItemValueByTagName(doc, "namenZusatz")
            mRow("ortzusatz") = XmlHelper.GetItemValueByTagName(doc, "ortZusatz")
            UpdateStringRow("co", mRow, "co")
            mRow("Weiler") = XmlHelper.GetItemValueByTagName(doc, "weiler")
            mRow("strasse") = XmlHelper.GetItemValueByTagName(doc, "strasse")
            mRow("hausnr") = XmlHelper.GetItemValueByTagName(doc, "hausNr")
            mRow("briefanrede1code") = ""
            mRow("briefanrede1") = XmlHelper.GetItemValueByTagName(doc, "briefanrede1")
            mRow("briefanrede2zeile1") = XmlHelper.GetItemValueByTagName(doc, "briefanrede2Zeile1")
            mRow("briefanrede2zeile2") = XmlHelper.GetItemValueByTagName(doc, "briefanrede2Zeile2")
            mRow("plz") = XmlHelper.GetItemValueByTagName(doc, "plz")
            mRow("Ort") = XmlHelper.GetItemValueByTagName(doc, "ort")
            mRow("Land") = hlp_TransformLand(XmlHelper.GetItemValueByTagName(doc, "land"))
            mRow("Laendercode") = hlp_TransformLand(XmlHelper.GetItemValueByTagName(doc, "laenderCode"))
            mRow("banklagernd") = XmlHelper.GetItemValueByTagName(doc, "banklagernd")
            mRow("versandart") = XmlHelper.GetItemValueByTagName(doc, "versandart")
            ' beban01 holds the salutation without its German greeting prefix, while beban02
            ' copies the second line unchanged.
            mRow("beban01") = hlp_transform_Briefanrede(XmlHelper.GetItemValueByTagName(doc, "briefanrede2Zeile1"))
            mRow("beban02") = XmlHelper.GetItemValueByTagName(doc, "briefanrede2Zeile2")
            mRow("ablaufdatum") = ""

            If XmlHelper.GetItemValueByTagName(doc, "ablaufDatumAdresse") <> "" Then
                Dim adresshelp As String = XmlHelper.GetItemValueByTagName(doc, "ablaufDatumAdresse")
                mRow("ablaufdatum") = hlp_Convert_Date(adresshelp, 1)
            End If
            If Newrow Then
                ds.Tables(0).Rows.Add(mRow)
            End If

            Dim scomBuilder As New SqlCommandBuilder(sdsAddr)
            sdsAddr.Update(ds, "Addr")
            sdsAddr.Dispose()
            ds.Clear()
            ' Runs after the row is saved, so the stored procedure reads the new address values.
            Update_Kurzname(Addr_obj_id)
            m_log.log("EDKB04: Adresse Addr_Obj_IDr: " + Addr_obj_id.ToString + sAction + " erfolgreich", 1)
            Return True
        Catch e As Exception
            m_log.log("EDKB04: DBHandling.Adresse" + Addr_obj_id.ToString + " : " + e.Message, 3)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Calls sp_edkb04_update_kurzname on the shared conn_edoka connection and closes it
    ''' afterwards. A failure is only logged, so callers such as update_Adresse still report
    ''' success.
    ''' </summary>
    Private Sub Update_Kurzname(ByVal addrobjid As Integer)
        Dim ccmd As New SqlCommand
        Dim sda As New SqlDataAdapter(ccmd)

        ccmd.CommandText = "dbo.sp_edkb04_update_kurzname"
        ccmd.CommandType = CommandType.StoredProcedure
        ccmd.Connection = conn_edoka.scoDBConnection
        ccmd.Parameters.Add(New SqlParameter("@addrobjid", SqlDbType.VarChar, 16, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, addrobjid))
        Try

            conn_edoka.OpenConnection()
            ccmd.ExecuteNonQuery()
        Catch ex As Exception
            m_log.log("EDKB04: Update Kurzname  " & ex.Message & " - Addrobjid: " & addrobjid.ToString, 3)
        Finally
            conn_edoka.CloseConnection(True)
            ccmd.Dispose()
            sda.Dispose()
        End Try
    End Sub

    Public Function update_vv()
        Dim vvnavvg As String
        Try
            Dim SQL As String
            Dim sqlWert As String
            If XmlHelper.GetItemValueByTagName(doc, "externeNr") <> "" Then
                SQL = "SELECT * FROM vv WHERE NEVVG00 = @wert"
                sqlWert = hlp_vv_format("NEVVG00", XmlHelper.GetItemValueByTagName(doc, "externeNr"))
            Else
                SQL = "SELECT * FROM vv WHERE NAVVG00 = @wert"
                ' Here the raw formatierteNr is used for the lookup, while the value stored in
                ' NAVVG00 below passes through hlp_vv_format, which cuts it to 16 characters.
                sqlWert = XmlHelper.GetItemValueByTagName(doc, "formatierteNr")
            End If

            Dim ds As New DataSet
            Dim Newrow As Boolean
            Dim mRow As DataRow
            Dim veNr As String
            Dim sdsVV As New SqlDataAdapter(SQL, sConnectionString_edoka)
            sdsVV.SelectCommand.Parameters.AddWithValue("@wert", sqlWert)
            sdsVV.SelectCommand.CommandTimeout = Params.SqlTimeout
            sdsVV.Fill(ds, "VV")
            If ds.Tables(0).Rows.Count < 1 Then
                Newrow = True
                sAction = " insert"
                mRow = ds.Tables(0).NewRow()
                ' hlp_GetNewKey_vv gives the highest stored NRVVG00 plus one, or 0 if that query
                ' fails.
                mRow("nrvvg00") = hlp_GetNewKey_vv()
            Else
                Newrow = False
                sAction = " update"
                mRow = ds.Tables(0).Rows(0)
            End If

            mRow("validto") = DBNull.Value
            If XmlHelper.GetItemValueByTagName(doc, "ablaufDatum") <> "" Then
                mRow("validto") = hlp_Convert_Date(XmlHelper.GetItemValueByTagName(doc, "ablaufDatum"), 1)
            End If
            mRow("NAVVG00") = hlp_vv_format("NAVVG00", XmlHelper.GetItemValueByTagName(doc, "formatierteNr"))

            vvnavvg = mRow("NAVVG00")
            ' Without externeNr, NEVVG00 is built from the digits of NAVVG00. For example
            ' "12.345-6" gives "123456", padded to "000000123456".
            If XmlHelper.GetItemValueByTagName(doc, "externeNr") = "" Then
                veNr = hlp_TransformVVExtern(mRow("NAVVG00"))
                mRow("NEVVG00") = hlp_vv_format("NEVVG00", veNr)
            Else
                mRow("NEVVG00") = hlp_vv_format("NEVVG00", XmlHelper.GetItemValueByTagName(doc, "externeNr"))
            End If

            ' A non-numeric or missing produkt is stored as 0.
            If IsNumeric(XmlHelper.GetItemValueByTagName(doc, "produkt")) Then
                mRow("NRPRD00") = XmlHelper.GetItemValueByTagName(doc, "produkt")
            Else
                mRow("NRPRD00") = 0
            End If

            mRow("BEPRDLG") = XmlHelper.GetItemValueByTagName(doc, "kontoBezeichnung")
            mRow("SAREC00") = XmlHelper.GetItemValueByTagName(doc, "status")
            ' An expiry date in the past overrides the status from the message with 7.
            If XmlHelper.GetItemValueByTagName(doc, "ablaufDatum") <> "" Then
                If mRow("validto") < Now() Then
                    mRow("SAREC00") = 7
                End If
            End If
            mRow("TXRBK00") = hlp_vv_format("TXRBK00", XmlHelper.GetItemValueByTagName(doc, "rubrik"))
            mRow("NRPAR00") = XmlHelper.GetItemValueByTagName(doc, "partnerNummer")

            If Newrow Then
                ds.Tables(0).Rows.Add(mRow)
            End If
            'Sichern nrvvg00
            Dim nrvvg00 As Integer = mRow("nrvvg00")

            Dim scomBuilder As New SqlCommandBuilder(sdsVV)
            sdsVV.Update(ds, "VV")
            sdsVV.Dispose()
            ds.Clear()
            'Update der Beziehungen
            Update_VVAdressbeziehungen(nrvvg00)
            m_log.log("EDKB04: VV : " + vvnavvg.ToString + sAction + " erfolgreich", 1)
            Return True
        Catch e As Exception
            m_log.log("EDKB04: DBHandling.VV, Tabelle VV: " + e.Message, 3)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Truncates or pads a value to the column width. NAVVG00 and NEVVG00 are cut to 16 characters,
    ''' BEPRDLG to 35 and TXRBK00 to 255. NEVVG00 is also left-padded with zeros to 12 unless it
    ''' holds "EBANK.", e.g. "4711" gives "000000004711". Any other typ is returned unchanged.
    ''' </summary>
    Public Function hlp_vv_format(ByVal typ As String, ByVal istring As String) As String
        Dim outstring As String = istring

        Select Case typ
            Case "NAVVG00"
                If Len(outstring) > 16 Then
                    outstring = Left(outstring, 16)
                End If

            Case "NEVVG00"

                If Len(outstring) > 16 Then
                    outstring = Left(outstring, 16)
                End If
                ' The "EBANK." test ignores case. Padding runs after truncation, so values of 12
                ' to 16 characters are never padded.
                If InStr(outstring, "EBANK.", CompareMethod.Text) = 0 Then
                    Do While Len(outstring) < 12
                        outstring = "0" & outstring
                    Loop
                End If
            Case "BEPRDLG"
                If Len(outstring) > 35 Then
                    outstring = Left(outstring, 35)
                End If

            Case "TXRBK00"
                If Len(outstring) > 255 Then
                    outstring = Left(outstring, 255)
                End If

        End Select
        Return outstring
    End Function


    ''' <summary>
    ''' Same matching as Update_Adressbeziehungen, applied to vvadresse by nrvvg00, with the types D
    ''' to 1, H to 2 and A to 4. It does not call the short-name procedure.
    ''' </summary>
    Public Function Update_VVAdressbeziehungen(ByVal nrvvg00 As Integer)
        ' Update der VVAdressbeziehungen
        ' Suche zu jedem Aufruf der Funktion alle VVAdresse
        Dim updated As Date = Now()
        Dim veraltet As Boolean = False
        Dim ds As New DataSet
        Dim sdsVvAdresse As New SqlDataAdapter("select * from vvadresse where aktiv=1 and nrvvg00=" & nrvvg00.ToString, sConnectionString_edoka)
        sdsVvAdresse.SelectCommand.CommandTimeout = Params.SqlTimeout
        sdsVvAdresse.Fill(ds, "Adressen")
        For Each RowB As DataRow In AddrBeziehung.Rows

            'Durchsuchen, ob es die Adresse schon vorhanden ist
            For Each mrow As DataRow In ds.Tables(0).Rows
                veraltet = False
                If mrow("ADDR_Obj_ID") = RowB("avqObjId") Then
                    If mrow("Adresstype") = 4 And RowB("Typ") = "A" Then
                        mrow("mutiert_am") = updated
                        veraltet = True
                        Exit For
                    End If
                    If mrow("Adresstype") = 2 And RowB("Typ") = "H" Then
                        mrow("mutiert_am") = updated
                        veraltet = True
                        Exit For
                    End If
                    If mrow("Adresstype") = 1 And RowB("Typ") = "D" Then
                        mrow("mutiert_am") = updated
                        veraltet = True
                        Exit For
                    End If
                End If
            Next
            If veraltet = False Then
                Dim mrow As DataRow
                mrow = ds.Tables(0).NewRow
                mrow("nrvvg00") = nrvvg00
                mrow("Addr_obj_id") = RowB("avqobjid")
                Select Case RowB("Typ")
                    Case "D"
                        mrow("Adresstype") = 1
                    Case "H"
                        mrow("Adresstype") = 2
                    Case Else
                        mrow("Adresstype") = 4
                End Select
                mrow("erstellt_am") = updated
                mrow("mutiert_am") = updated
                mrow("aktiv") = 1
                mrow("mutierer") = 1
                ds.Tables(0).Rows.Add(mrow)
            End If
        Next
        For Each mrow As DataRow In ds.Tables(0).Rows
            If mrow("mutiert_am") <> updated Then
                mrow("aktiv") = 0
                mrow("mutiert_am") = updated
                mrow("mutierer") = 1
            End If
        Next

        Dim scbAdresse As New SqlCommandBuilder(sdsVvAdresse)
        sdsVvAdresse.Update(ds, "Adressen")
        sdsVvAdresse.Dispose()
        ds.Dispose()
    End Function
    Function Update_Verfuegungsrechte() As Boolean
        Dim bok As Boolean = True
        Dim vok As Boolean = False
        Dim dt As New DataTable
        Try

            Try
                Dim ccmd As New SqlCommand
                Dim sda As New SqlDataAdapter(ccmd)

                ccmd.CommandText = "dbo.sp_get_verfuegungsrechte_pro_partner"
                ccmd.CommandType = CommandType.StoredProcedure
                ccmd.Connection = conn_edoka.scoDBConnection
                ccmd.Parameters.Add(New SqlParameter("@nrpar00", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, pnr))
                sda.Fill(dt)

            Catch
                bok = False
            End Try
            If bok Then

                For Each oRow1 As DataRow In vvr.Rows
                    vok = False
                    For Each oRow2 As DataRow In dt.Rows

                        ' vok is reset for each stored row. It stays True only when the loop exits
                        ' through Exit For after a matching reference.
                        vok = False

                        If oRow1("avq_auth_extl_ref") = oRow2("avq_auth_extl_ref") Then
                            vok = True
                            Dim ccmduv As New SqlCommand
                            ccmduv.CommandText = "dbo.sp_update_verfuegungsrecht"
                            ccmduv.CommandType = CommandType.StoredProcedure
                            ccmduv.Connection = conn_edoka.scoDBConnection
                            conn_edoka.OpenConnection()
                            Try

                                ccmduv.Parameters.Add(New SqlParameter("@avq_auth_extl_ref", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, oRow2("avq_auth_extl_ref")))
                                ccmduv.Parameters.Add(New SqlParameter("@Gueltigbis", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, oRow1("end_date")))
                                ccmduv.Parameters.Add(New SqlParameter("@fnkt", SqlDbType.Int, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 0))
                                ccmduv.ExecuteNonQuery()
                                m_log.log("EDKB04: DBHandling.Verfuegungsrecht aktualisiert" & oRow2(1).ToString & " erfolgreich ", 1)
                            Catch ex As Exception
                                bok = False
                                m_log.log("EDKB04: DBHandling.Verfuegungsrecht aktualisiert" & oRow2(1).ToString & " nicht erfolgreich : " & ex.Message, 3)
                            Finally
                                ccmduv.Dispose()
                                conn_edoka.CloseConnection(True)
                            End Try

                            Exit For
                        End If
                    Next

                    If vok = False Then
                        Dim ccmduv As New SqlCommand
                        ccmduv.CommandText = "dbo.sp_update_verfuegungsrecht"
                        ccmduv.CommandType = CommandType.StoredProcedure
                        ccmduv.Connection = conn_edoka.scoDBConnection
                        conn_edoka.OpenConnection()
                        Try

                            ccmduv.Parameters.Add(New SqlParameter("@avq_auth_extl_ref", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, oRow1("avq_auth_extl_ref")))
                            ' ToShortDateString formats today's date with the current culture, so
                            ' the text sent as @Gueltigbis depends on the machine's settings.
                            ccmduv.Parameters.Add(New SqlParameter("@Gueltigbis", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, Now.ToShortDateString))
                            ccmduv.Parameters.Add(New SqlParameter("@fnkt", SqlDbType.Int, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 1))
                            ccmduv.ExecuteNonQuery()
                            m_log.log("EDKB04: DBHandling.Verfuegungsrecht Delete" & oRow1(1).ToString & " erfolgreich ", 1)
                        Catch ex As Exception
                            bok = False
                            m_log.log("EDKB04: DBHandling.Verfuegungsrecht Delete" & oRow1(1).ToString & " nicht erfolgreich : " & ex.Message, 3)
                        Finally
                            ccmduv.Dispose()
                            conn_edoka.CloseConnection(True)
                        End Try

                    End If
                Next
            End If
            Return bok


        Catch ex As Exception

            bok = False
            Return False

        End Try
    End Function


    ''' <summary>
    ''' Calls sp_update_verfuegungsrecht_dokumentid with the document id and both references. Only
    ''' the success path returns True. On an error the function ends without a Return, giving
    ''' Nothing, which Result takes as False.
    ''' </summary>
    Function Update_Dokumentreferenz(ByVal Docid As String, ByVal Ref1 As String, ByVal Ref2 As String)

        Try

            Dim ccmd As New SqlCommand


            ccmd.CommandText = "dbo.sp_update_verfuegungsrecht_dokumentid"
            ccmd.CommandType = CommandType.StoredProcedure
            ccmd.Connection = conn_edoka.scoDBConnection
            conn_edoka.OpenConnection()
            Try

                ccmd.Parameters.Add(New SqlParameter("@Dokumentid", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, CObj(Docid)))
                ccmd.Parameters.Add(New SqlParameter("@avq_auth_extl_ref", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, Ref1))
                ccmd.Parameters.Add(New SqlParameter("@avq_auth_extl_ref1", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, Ref2))
                ccmd.ExecuteNonQuery()
                m_log.log("EDKB04: DBHandling.Verfuegungsrecht Update EDOKA-Dokument" & Docid & " " & Ref1 & " " & Ref2 & " erfolgreich ", 1)
                Return True
            Catch ex As Exception
                m_log.log("EDKB04: DBHandling.Verfuegungsrecht Update EDOKA-Dokument" & Docid & " " & Ref1 & " " & Ref2 & " nicht erfolgreich : " & ex.Message, 3)
            Finally
                ccmd.Dispose()
                conn_edoka.CloseConnection(True)
            End Try
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Returns the highest NRVVG00 plus one, for example 120 when the largest key is 119. An empty
    ''' table or any error returns 0.
    ''' </summary>
    Private Function hlp_GetNewKey_vv() As Integer
        Dim strSql As String = _
              "SELECT TOP 1 NRVVG00 + 1 AS NewRow " & _
              "FROM vv Order By NRVVG00 DESC"

        Dim objDbConnection As New SqlConnection
        Dim objDataAdapter As New SqlDataAdapter(strSql, objDbConnection)
        Dim objDataSet As New DataSet


        Try
            objDbConnection.ConnectionString = sConnectionString_edoka
            objDbConnection.Open()
            objDataAdapter.Fill(objDataSet)
            Return CInt(objDataSet.Tables(0).Rows(0)(0))

        Catch ex As Exception
            Return 0

        Finally
            objDataSet = Nothing
            objDataAdapter = Nothing

            objDbConnection.Close()
            objDbConnection = Nothing
        End Try
    End Function


#End Region
#Region " Help-Modul "
    ''' <summary>
    ''' An empty input becomes "2712-12-31". With fnkt 1, "19690305" becomes "1969-03-05". Input
    ''' shorter than eight characters makes Substring throw, which returns "". Any fnkt other than 1
    ''' returns Nothing.
    ''' </summary>
    Public Function hlp_Convert_Date(ByVal iDatum As String, ByVal fnkt As Integer) As String
        Try
            If iDatum = "" Then
                Return "2712-12-31"
            End If
            Select Case fnkt
                Case 1
                    Return (iDatum.Substring(0, 4) & "-" & iDatum.Substring(4, 2) & "-" & iDatum.Substring(6, 2))

            End Select
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' True only when Status is "7" and the date is either missing or not later than now. For
    ''' example ("", "7") gives True, a future date with "7" gives False, and any other status gives
    ''' False. A date that does not parse also gives False.
    ''' </summary>
    Private Function hlp_Check_Saldierung(ByVal instr As String, ByVal Status As String) As Boolean
        Dim strA As String
        If Len(instr) = 0 AndAlso Status = "7" Then
            Return True
        Else
            If Len(instr) <> 0 Then
                strA = hlp_Transformdate(instr)
                If IsDate(strA) AndAlso CDate(strA) <= Now() And Status = "7" Then
                    Return True
                Else
                    If IsDate(strA) AndAlso CDate(strA) > Now() And Status = "7" Then
                        Return False
                    Else
                        Return False
                    End If
                End If
            Else
                Return False
            End If
        End If
    End Function
    ''' <summary>
    ''' Pads month, day, hour, minute and second to two digits. Format "1" gives
    ''' year-MM-dd-HH.mm.ss.000000, "2" gives dd.MM.yyyy HH:mm:ss and "3" gives dd.MM.yyyy. Any
    ''' other format returns an empty string.
    ''' </summary>
    Private Function hlp_MutDatum(ByVal sformat As String) As String
        Dim str As String = ""
        Dim mm As String = CStr(Month(Now))
        If Len(mm) = 1 Then mm = "0" & mm
        Dim dd As String = CStr(Day(Now))
        If Len(dd) = 1 Then dd = "0" & dd
        Dim hh As String = CStr(Hour(Now))
        If Len(hh) = 1 Then hh = "0" & hh
        Dim nn As String = CStr(Minute(Now))
        If Len(nn) = 1 Then nn = "0" & nn
        Dim ss As String = CStr(Second(Now))
        If Len(ss) = 1 Then ss = "0" & ss

        Select Case sformat
            Case "1"
                str = Year(Now) & "-" & mm & "-" & dd & "-" & hh & "." & nn & "." & ss & ".000000"
            Case "2"
                str = dd & "." & mm & "." & Year(Now) & " " & hh & ":" & nn & ":" & ss
            Case "3"
                str = dd & "." & mm & "." & Year(Now)

        End Select
        Return str
    End Function
    Public Function hlp_TransformLand(ByVal inland As String) As String
        'Transformationsfunktion Code 756 - > 20

        Dim ccmd As New SqlCommand
        Dim sda As New SqlDataAdapter(ccmd)

        ccmd.CommandText = "dbo.sp_edkb04_get_nationalitaet"
        ccmd.CommandType = CommandType.StoredProcedure
        ccmd.Connection = conn_edoka.scoDBConnection

        ccmd.Parameters.Add(New SqlParameter("@code", SqlDbType.VarChar, 16, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, inland))
        ccmd.Parameters.Add(New SqlParameter("@land", SqlDbType.VarChar, 16, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, 0))
        Try

            conn_edoka.OpenConnection()

            ccmd.ExecuteNonQuery()

            Return (ccmd.Parameters("@land").Value)

        Catch ex As Exception
            m_log.log("EDKB04: Fehler TransformLand " & ex.Message & " - Code: " & inland, 3)
            Return "756"
        Finally
            conn_edoka.CloseConnection(True)
            ccmd.Dispose()
            sda.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Inserts hyphens into an eight-digit value and checks it with CDate. A date CDate rejects
    ''' returns DBNull.Value.ToString, which is an empty string; input too short for Substring
    ''' returns "".
    ''' </summary>
    Public Function hlp_Transformdate(ByVal Datum As String) As String

        '19690305
        '1969-03-05
        Try
            Dim i As String = Datum.Substring(0, 4) & "-" & Datum.Substring(4, 2) & "-" & Datum.Substring(6, 2)
            Dim d As DateTime
            Try
                d = CDate(i)
            Catch
                i = DBNull.Value.ToString
            End Try

            Return i
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Returns NRBEU01 from edoka_etbez0 for the partner when a row exists and its value is not
    ''' "0". Otherwise it returns Params.DefaultBetreuerID. Every path writes a log entry, including
    ''' a failed query.
    ''' </summary>
    Private Function hlp_GetBetreuerID_Substitute(ByVal strPnr As String) As String
        ' Rückgabe des von einem eventuell aufgehobenen Partner verwendeten Betreuers
        ' respektive des Default-Betreuers, wenn dieser aufgehoben wurde oder nicht
        ' existiert
        ' Wird für "Zusatzpartner" gebraucht, die bisher vom Kernsystem nicht als
        ' Partner bekannt gemacht worden sind, aber verbucht werden
        Dim strBestr As String = Params.DefaultBetreuerID
        Dim strSql As String = _
              "SELECT TOP 1 NRBEU01 FROM edoka_etbez0 WHERE nrpar00 = @nrpar00"
        Dim objDbConn As New SqlConnection
        Dim objDataAdapter As New SqlDataAdapter(strSql, objDbConn)
        objDataAdapter.SelectCommand.Parameters.AddWithValue("@nrpar00", strPnr)
        Dim objDataSet As New DataSet
        ' Das Folgende wird kaum je gebraucht (entsprechende Errors
        ' "überdecken" schon vorher andere Errors). Wenn es doch
        ' eintrifft, wird aber ein Eintrag ins Logfile gemacht.
        Try
            objDbConn.ConnectionString = sConnectionString_edoka
            objDbConn.Open()
            objDataAdapter.Fill(objDataSet)
            If objDataSet.Tables(0).Rows.Count > 0 Then
                If CStr(objDataSet.Tables(0).Rows(0)(0)) <> "0" Then
                    strBestr = CStr(objDataSet.Tables(0).Rows(0)(0))
                    m_log.log("EDKB04: Fehler in Partner, keine BetreuerID es wird der vorhandene Betreuer weiterverwendet, PartnerNr: " & strPnr, 3)
                Else
                    m_log.log("EDKB04: Fehler in Partner, keine BetreuerID es wurde der Defaultbetreuer eingesetzt, PartnerNr: " & strPnr, 3)
                End If
            Else
                m_log.log("EDKB04: Fehler in Partner, keine BetreuerID es wurde der Defaultbetreuer eingesetzt, PartnerNr: " & strPnr, 3)
            End If
        Catch ex As Exception
            m_log.log("EDKB04: Fehler in hlp_GetBetreuerID_Substitute, PartnerNr: " & strPnr & _
                      ", Error" & ex.Message, 3)
        Finally
            objDataSet = Nothing
            objDataAdapter = Nothing

            objDbConn.Close()
            objDbConn = Nothing
        End Try
        Return strBestr
    End Function
    ''' <summary>
    ''' Keeps only the digits of the input, for example "12.345-6" gives "123456". Input without
    ''' digits gives an empty string.
    ''' </summary>
    Private Function hlp_TransformVVExtern(ByVal instr As String) As String
        hlp_TransformVVExtern = ""
        For i = 1 To Len(instr)
            If Char.IsDigit(CChar(Mid(instr, i, 1))) Then
                hlp_TransformVVExtern = hlp_TransformVVExtern & Mid(instr, i, 1)

            End If
        Next
        Return hlp_TransformVVExtern

    End Function
    Private Function hlp_transform_Briefanrede(ByVal Anrede As String) As String

        ' "Sehr geehrter " is removed before "Sehr geehrte ", because the shorter prefix would
        ' otherwise leave a stray "r ". For example "Sehr geehrter Herr Muster" becomes "Herr
        ' Muster".
        Dim returnstring As String = Anrede.Replace("Sehr geehrter ", "").Replace("Sehr geehrte ", "")

        Return returnstring
    End Function

#End Region
End Class
