Imports Xunit

''' <summary>Each message kind, through xmlHandling as the service hands a message to it.</summary>
<Collection("service")>
Public Class MessageTests
    ''' <summary>
    ''' The fixture has already run OnStart, so the connection settings in Globals are set before
    ''' any test here runs. Only WizardMessageGoesToEdkData uses the service object itself.
    ''' </summary>
    Private ReadOnly fixture As ServiceFixture

    ''' <summary>
    ''' xUnit hands every class in the "service" collection the same ServiceFixture, so these tests
    ''' share one started service and one database, and rows written by one test stay for the next.
    ''' </summary>
    Public Sub New(fixture As ServiceFixture)
        Me.fixture = fixture
    End Sub

    ''' <summary>
    ''' Wraps body in a message root behind an XML declaration and returns only xmlHandling's
    ''' Result. Everything else the tests check is read back from the database.
    ''' </summary>
    Private Shared Function Handle(body As String) As Boolean
        Return New xmlHandling("<?xml version=""1.0"" encoding=""UTF-8""?><message>" & body & "</message>").Result
    End Function

    ''' <summary>
    ''' Builds the fields every Partner Stammdaten message here carries: nr as avqObjKey, typ BP,
    ''' status 1 and vipCode N. more is appended at the end, so callers add child elements such as
    ''' adresse or personbeziehung. Callers change typ, status, vipCode or name with Replace on the
    ''' returned text.
    ''' </summary>
    Private Shared Function Partner(nr As Integer, Optional more As String = "") As String
        Return "<resultName>Partner Stammdaten</resultName><avqObjKey>" & nr & "</avqObjKey><typ>BP</typ><art>NAT</art><status>1</status>" &
            "<vorname>Anna</vorname><name>Muster</name><vipCode>N</vipCode>" & more
    End Function

    <Fact>
    Public Sub PartnerStammdatenInsertsThenUpdatesThePartnerWithItsLinks()
        ' One personbeziehung pointing at key 2001 with an empty end_date. The same text, with
        ' 2001 swapped for 1009, is reused below for the person's side.
        Dim relation As String = "<personbeziehung><key_to>2001</key_to><reltyp>reg_owner</reltyp><end_date></end_date></personbeziehung>"
        ' Partner 1001 with nationality, birth date, betreuerId, is_boeko, two addresses, the
        ' relation and two email addresses, the second in mixed case. vipCode is switched to V
        ' after building, since Partner always writes N.
        Dim first As String = Partner(1001, "<nationalitaet>756</nationalitaet><geburtsDatum>19690305</geburtsDatum>" &
            "<betreuerId>42</betreuerId><is_boeko>Y</is_boeko><angestelltenArt>MA</angestelltenArt><berechtigteEmailAdressen>a@x.ch;B@y.ch</berechtigteEmailAdressen>" &
            "<adresse><avqObjId>5001</avqObjId><Typ>D</Typ></adresse><adresse><avqObjId>5002</avqObjId><Typ>H</Typ></adresse>" & relation).Replace("<vipCode>N</vipCode>", "<vipCode>V</vipCode>")
        ' Each message is sent twice, and the partner_rel counts below must still be one, so a
        ' repeat has to update the relation rather than add a row.
        Assert.True(Handle(first))
        ' The same relation again keeps its row, from the partner's side and from the person's.
        Assert.True(Handle(first))
        ' A person (typ P) 2002 whose relation points to 1009. Sent twice, it must also leave a
        ' single row where person_nummer is 2002.
        Dim person As String = Partner(2002, relation.Replace("2001", "1009")).Replace("<typ>BP</typ>", "<typ>P</typ>")
        Assert.True(Handle(person))
        Assert.True(Handle(person))
        Assert.Equal(1L, ServiceFixture.Scalar("select count(*) from partner_rel where bp_nr = 1001"))
        Assert.Equal(1L, ServiceFixture.Scalar("select count(*) from partner_rel where person_nummer = 2002"))
        ' bkpar00 is expected as vorname and name joined by a space, nationality 756 as 20,
        ' is_boeko Y as True, and geburtsDatum in yyyyMMdd form as a date.
        Dim row As DataRow = ServiceFixture.Query("select * from partner where nrpar00 = 1001").Rows(0)
        Assert.Equal("Anna Muster", row("bkpar00"))
        Assert.Equal(20, row("nrnat01"))
        Assert.Equal(42, row("nrbeu01"))
        Assert.Equal(True, row("boersenkotiert"))
        Assert.Equal(New Date(1969, 3, 5), row("gebgruenddat"))
        ' After the first insert: both addresses are active, reltyp reg_owner is stored as 2, both
        ' email addresses are kept, and sarec00 is 2 in both edoka tables.
        Assert.Equal(2L, ServiceFixture.Scalar("select count(*) from partneradresse where partnernr = 1001 and aktiv = 1"))
        Assert.Equal(2, ServiceFixture.Scalar("select bp_person_rel_typ from partner_rel where bp_nr = 1001 and person_nummer = 2001 and aktiv = 1"))
        Assert.Equal(2L, ServiceFixture.Scalar("select count(*) from partner_berechtigte_email_adresse where partner_nr = 1001"))
        Assert.Equal(2, ServiceFixture.Scalar("select sarec00 from edoka_etmia0_data where nrpar00 = 1001"))
        Assert.Equal(2, ServiceFixture.Scalar("select sarec00 from edoka_etvip0_data where nrpar00 = 1001"))

        ' The update drops address 5002, the relation and betreuerId, and sends one upper-case
        ' email. The expected rows keep betreuer 42, leave only 5001 active, set the relation
        ' inactive, replace the email list with the lower-cased address, and set sarec00 to 7.
        Assert.True(Handle(Partner(1001, "<berechtigteEmailAdressen>A@X.ch</berechtigteEmailAdressen><adresse><avqObjId>5001</avqObjId><Typ>D</Typ></adresse>").Replace("Muster", "Meier")))
        row = ServiceFixture.Query("select * from partner where nrpar00 = 1001").Rows(0)
        Assert.Equal("Anna Meier", row("bkpar00"))
        Assert.Equal(42, row("nrbeu01"))
        Assert.Equal(1L, ServiceFixture.Scalar("select count(*) from partneradresse where partnernr = 1001 and aktiv = 1"))
        Assert.Equal(0, ServiceFixture.Scalar("select aktiv from partner_rel where bp_nr = 1001"))
        Assert.Equal("a@x.ch", ServiceFixture.Scalar("select email_adresse from partner_berechtigte_email_adresse where partner_nr = 1001"))
        Assert.Equal(7, ServiceFixture.Scalar("select sarec00 from edoka_etmia0_data where nrpar00 = 1001"))
        Assert.Equal(7, ServiceFixture.Scalar("select sarec00 from edoka_etvip0_data where nrpar00 = 1001"))
    End Sub

    <Fact>
    Public Sub SaldierterPartnerIsMarkedClosed()
        ' A status 1 partner is stored with saldiert False. Resending it with status 7 sets
        ' saldiert True on the same row.
        Assert.True(Handle(Partner(1002)))
        Assert.Equal(False, ServiceFixture.Scalar("select saldiert from partner where nrpar00 = 1002"))
        Assert.True(Handle(Partner(1002).Replace("<status>1</status>", "<status>7</status>")))
        Assert.Equal(True, ServiceFixture.Scalar("select saldiert from partner where nrpar00 = 1002"))
    End Sub

    <Fact>
    Public Sub AdresseStammdatenStoresPostalAndEmailAddresses()
        ' Address 6001 is linked to partner 1003 first, so the Adresse Stammdaten message for 6001
        ' has a partner whose short name it can rebuild.
        Assert.True(Handle(Partner(1003, "<adresse><avqObjId>6001</avqObjId><Typ>D</Typ></adresse>")))
        ' AvqObjId is capitalized here, unlike avqObjId inside adresse. XmlHelper compares names
        ' without case, so both spellings are found.
        Assert.True(Handle("<resultName>Adresse Stammdaten</resultName><medium>post</medium><AvqObjId>6001</AvqObjId><zeile1>Herr</zeile1>" &
            "<vorname1>Hans</vorname1><nachname>Beispiel</nachname><strasse>Gasse</strasse><plz>3000</plz><ort>Bern</ort><land>756</land>" &
            "<briefanrede2Zeile1>Sehr geehrter Herr Beispiel</briefanrede2Zeile1><ablaufDatumAdresse>20301231</ablaufDatumAdresse>"))
        ' land 756 is expected as the text "20", the letter salutation reduced to "Herr Beispiel",
        ' and ablaufDatumAdresse 20301231 as "2030-12-31". The partner's bkpar00 becomes first
        ' name, last name, a comma and the place.
        Dim row As DataRow = ServiceFixture.Query("select * from partner_adresse where addr_obj_id = 6001").Rows(0)
        Assert.Equal("Bern", row("ort"))
        Assert.Equal("20", row("land"))
        Assert.Equal("Herr Beispiel", row("beban01"))
        Assert.Equal("2030-12-31", row("ablaufdatum"))
        Assert.Equal("Hans Beispiel, Bern", ServiceFixture.Scalar("select bkpar00 from partner where nrpar00 = 1003"))

        ' With medium email, zeile1 is the address itself and is stored active in
        ' partneremail_data. The same kind of message without AvqObjId must return False.
        Assert.True(Handle("<resultName>Adresse Stammdaten</resultName><medium>email</medium><AvqObjId>6002</AvqObjId><zeile1>hans@example.ch</zeile1>"))
        Assert.Equal("hans@example.ch", ServiceFixture.Scalar("select email from partneremail_data where addr_obj_id = 6002 and aktiv = 1"))
        Assert.False(Handle("<resultName>Adresse Stammdaten</resultName><medium>email</medium><zeile1>ohne@example.ch</zeile1>"))
    End Sub

    <Fact>
    Public Sub ContractMessageStoresTheContractAndItsAddresses()
        ' A Konto Stammdaten message for externeNr 4711 on partner 1001, with one D and one A
        ' address.
        Dim konto As String = "<resultName>Konto Stammdaten</resultName><externeNr>4711</externeNr><formatierteNr>12.345-6</formatierteNr><produkt>10</produkt>" &
            "<kontoBezeichnung>Privatkonto</kontoBezeichnung><status>1</status><rubrik>R</rubrik><partnerNummer>1001</partnerNummer>" &
            "<adresse><avqObjId>7001</avqObjId><Typ>D</Typ></adresse><adresse><avqObjId>7002</avqObjId><Typ>A</Typ></adresse>"
        Assert.True(Handle(konto))
        ' nevvg00 holds the numeric externeNr left-padded with zeros to twelve characters, so 4711
        ' becomes 000000004711. Address Typ A is expected as adresstype 4.
        Dim row As DataRow = ServiceFixture.Query("select * from vv where nevvg00 = '000000004711'").Rows(0)
        Assert.Equal("12.345-6", row("navvg00"))
        Assert.Equal(10, row("nrprd00"))
        Assert.Equal(1001, row("nrpar00"))
        Assert.Equal(4, ServiceFixture.Scalar("select adresstype from vvadresse where addr_obj_id = 7002 and aktiv = 1"))

        ' With status 2 and address 7002 left out, the contract's sarec00 becomes 2, and 7002
        ' stays as a row but is set inactive.
        Assert.True(Handle(konto.Replace("<status>1</status>", "<status>2</status>").Replace("<adresse><avqObjId>7002</avqObjId><Typ>A</Typ></adresse>", "")))
        Assert.Equal(1L, ServiceFixture.Scalar("select count(*) from vv where nevvg00 = '000000004711' and sarec00 = 2"))
        Assert.Equal(0, ServiceFixture.Scalar("select aktiv from vvadresse where addr_obj_id = 7002"))

        ' A non-numeric externeNr such as EBANK.47 is stored unchanged, without padding.
        Assert.True(Handle(konto.Replace("4711", "EBANK.47")))
        Assert.Equal(1L, ServiceFixture.Scalar("select count(*) from vv where nevvg00 = 'EBANK.47'"))
    End Sub

    <Fact>
    Public Sub VerfuegungsrechteUpdateStoredRightsAndEndTheOthers()
        ' Rights V1 and V2 of partner 3001 exist before the message, both valid to 20251231.
        ServiceFixture.Execute("insert into verfuegungsrecht (avq_auth_extl_ref, nrpar00, gueltig_bis) values (@p0, 3001, '20251231'), (@p1, 3001, '20251231')", "V1", "V2")
        ' Naming only V1 moves V1's gueltig_bis to 20301231. V2 keeps 20251231 and stays active.
        Assert.True(Handle("<resultName>Verfuegungsrechte</resultName><BpKey>3001</BpKey>" &
            "<Verfuegungsrecht><avq_auth_extl_ref>V1</avq_auth_extl_ref><end_date>20301231</end_date></Verfuegungsrecht>"))
        Assert.Equal("20301231", ServiceFixture.Scalar("select gueltig_bis from verfuegungsrecht where avq_auth_extl_ref = 'V1' and aktiv = 1"))
        Assert.Equal("20251231", ServiceFixture.Scalar("select gueltig_bis from verfuegungsrecht where avq_auth_extl_ref = 'V2' and aktiv = 1"))

        ' Listing both rights, here in reverse order, leaves both active for 3001.
        Assert.True(Handle("<resultName>Verfuegungsrechte</resultName><BpKey>3001</BpKey>" &
            "<Verfuegungsrecht><avq_auth_extl_ref>V2</avq_auth_extl_ref><end_date>20301231</end_date></Verfuegungsrecht>" &
            "<Verfuegungsrecht><avq_auth_extl_ref>V1</avq_auth_extl_ref><end_date>20301231</end_date></Verfuegungsrecht>"))
        Assert.Equal(2L, ServiceFixture.Scalar("select count(*) from verfuegungsrecht where nrpar00 = 3001 and aktiv = 1"))
    End Sub

    <Fact>
    Public Sub DokumentReferenzLinksTheRightsToTheDocument()
        ' Two rights of partner 3002 with external refs E1 and E2 and no document yet.
        ServiceFixture.Execute("insert into verfuegungsrecht (avq_auth_extl_ref, nrpar00) values (@p0, 3002), (@p1, 3002)", "E1", "E2")
        ' E1 arrives in externeNr and E2 in formatierteNr, and both rights must get DOC9 from
        ' objektRef as dokumentid.
        Assert.True(Handle("<resultName>EDK-Dokument Referenz</resultName><objektRef>DOC9</objektRef><externeNr>E1</externeNr><formatierteNr>E2</formatierteNr>"))
        Assert.Equal(2L, ServiceFixture.Scalar("select count(*) from verfuegungsrecht where nrpar00 = 3002 and dokumentid = 'DOC9'"))
    End Sub

    <Fact>
    Public Sub LsvCancelsTheOneMatchingMandateDocumentElseMails()
        ' Sets up document LSV1 for partner 4001, a Paginatornummer info value of 12345 and a
        ' status 2 history entry dated a day back.
        ServiceFixture.Execute("insert into dokument values (@p0, 1176, 4001)", "LSV1")
        ServiceFixture.Execute("insert into dokumentinfo_wert (dokumentid, inhalt) values (@p0, @p1)", "LSV1", "Paginatornummer;12345")
        ServiceFixture.Execute("insert into statushistory (dokumentid, status, erstellt_am) values (@p0, 2, @p1)", "LSV1", Now.AddDays(-1))
        ' pagi_nr is sent as "123 45", with a space, and must still match the stored 12345.
        Dim lsv As String = "<resultName>LSV Stammdaten</resultName><partnerNummer>4001</partnerNummer><pagi_nr>123 45</pagi_nr>"
        ' With exactly one matching document, the handler cancels it, as read back through
        ' IsAufgehoben.
        Assert.True(Handle(lsv))
        Assert.True(New EdokaDokument With {.Id = "LSV1"}.IsAufgehoben())

        ' For partner 4002 no document matches. Handle returns False, and a mail row must carry
        ' the message text.
        Assert.False(Handle(lsv.Replace("4001", "4002")))
        Assert.Contains("<partnerNummer>4002</partnerNummer>", CStr(ServiceFixture.Scalar("select meldung from mail where email = 'zahlungsverkehr@bank.example'")))
    End Sub

    <Fact>
    Public Sub MitarbeiterIsAcceptedAndAnUnknownKindRejected()
        ' Mitarbeiter Stammdaten returns True. An unknown resultName, or a Partner message with a
        ' non-numeric avqObjKey, returns False.
        Assert.True(Handle("<resultName>Mitarbeiter Stammdaten</resultName><avqObjKey>9</avqObjKey>"))
        Assert.False(Handle("<resultName>Unbekannt</resultName>"))
        Assert.False(Handle("<resultName>Partner Stammdaten</resultName><avqObjKey>kein</avqObjKey>"))
    End Sub

    <Fact>
    Public Sub WizardMessageGoesToEdkData()
        ' The action message goes straight to InsertMessageIntoTableEdkData, not through
        ' xmlHandling. The row is found by the lower-cased creatorTg with status 0.
        fixture.Service.InsertMessageIntoTableEdkData("<?xml version=""1.0""?><action><actionId>7</actionId><DokumentTypNr>1</DokumentTypNr><creatorTg>TGW</creatorTg></action>")
        Dim data As Byte() = CType(ServiceFixture.Scalar("select xmldata from edk_data where tgnummer = 'tgw' and status = 0"), Byte())
        ' xmldata is read as ISO-8859-1 bytes. The stored XML must carry actionId 3, though 7 was
        ' sent.
        Assert.Contains("<actionId>3</actionId>", Text.Encoding.GetEncoding("iso-8859-1").GetString(data))
    End Sub
End Class
