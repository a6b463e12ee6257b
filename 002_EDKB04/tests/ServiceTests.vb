Imports System.IO
Imports IBM.WMQ
Imports Xunit

''' <summary>The service's intakes, as OnStart sets them up, and the rules they rest on.</summary>
<Collection("service")>
Public Class ServiceTests
    Private ReadOnly fixture As ServiceFixture

    Public Sub New(fixture As ServiceFixture)
        Me.fixture = fixture
    End Sub

    ''' <summary>
    ''' A minimal wizard action. Each test passes its own tg as creatorTg, so it can count just its
    ''' own edk_data row.
    ''' </summary>
    Private Shared Function Wizard(tg As String) As String
        Return "<?xml version=""1.0""?><action><actionId>1</actionId><DokumentTypNr>1</DokumentTypNr><creatorTg>" & tg & "</creatorTg></action>"
    End Function

    <Fact>
    Public Sub DroppedFileIsSplitProcessedAndDeleted()
        ' Deletes drop_* copies left by earlier runs, so the counts below see only this file's
        ' parts.
        For Each copy As String In Directory.GetFiles("debug", "drop_*")
            IO.File.Delete(copy)
        Next
        ' DebugMode is global and shared with the other tests, hence the reset in Finally.
        Globals.Params.DebugMode = True
        Try
            Dim file As String = Path.Combine("watch", "drop.xml")
            ' Three XML documents in one file: a valid action, a message with an unknown
            ' resultName, and an action without actionId.
            IO.File.WriteAllText(file, Wizard("TGFILE") & vbCrLf & "<?xml version=""1.0""?><message><resultName>Unbekannt</resultName></message>" &
                "<?xml version=""1.0""?><action><DokumentTypNr>1</DokumentTypNr></action>")
            ' The watcher deletes the file. In debug mode each part is copied to debug with its
            ' split number, and only part 1 ends as .xml while the two failing parts end as .err.
            Assert.True(ServiceFixture.WaitFor(Function() Not IO.File.Exists(file)))
            Assert.True(ServiceFixture.WaitFor(Function() Directory.GetFiles("debug", "drop_*.err").Length = 2))
            Assert.Single(Directory.GetFiles("debug", "drop_*split00003.err"))
            Assert.Single(Directory.GetFiles("debug", "drop_*split00001.xml"))
            Assert.Equal(1L, ServiceFixture.Scalar("select count(*) from edk_data where tgnummer = 'tgfile'"))
        Finally
            Globals.Params.DebugMode = False
        End Try
    End Sub

    <Fact>
    Public Sub MessageOnTheQueueIsTakenByThePoll()
        ' Uses the host, port and channel the service read from parameter.cfg, and puts one string
        ' message in character set 819.
        MQEnvironment.Hostname = Globals.Params.MQHostname
        MQEnvironment.Port = CInt(Globals.Params.MQPort)
        MQEnvironment.Channel = Globals.Params.MQChannel
        Dim qm As New MQQueueManager("QM1")
        Dim message As New MQMessage()
        message.Format = MQC.MQFMT_STRING
        message.CharacterSet = 819
        message.WriteString(Wizard("TGQUEUE"))
        qm.AccessQueue("EDKB04.QUEUE", MQC.MQOO_OUTPUT).Put(message, New MQPutMessageOptions())
        qm.Disconnect()
        ' The poll runs in the background, so WaitFor retries for up to ten seconds.
        Assert.True(ServiceFixture.WaitFor(Function() CLng(ServiceFixture.Scalar("select count(*) from edk_data where tgnummer = 'tgqueue'")) = 1))
        ' Each poll closes its queue and disconnects: one getter at most holds the queue open.
        Threading.Thread.Sleep(4000)
        qm = New MQQueueManager("QM1")
        Dim count As Integer() = {0}
        ' The check uses a fresh connection opened for inquiry only, so that handle does not count
        ' as an input opener.
        qm.AccessQueue("EDKB04.QUEUE", MQC.MQOO_INQUIRE).Inquire(New Integer() {MQC.MQIA_OPEN_INPUT_COUNT}, count, Nothing)
        qm.Disconnect()
        Assert.InRange(count(0), 0, 1)
    End Sub

    <Fact>
    Public Sub ErrorStopperRefusesWithinItsWindowOnly()
        Dim stopper As New ErrorStopper()
        ' With init(2, 1), a second insert within one second is refused, and it is accepted again
        ' once the second has passed.
        stopper.init(2, 1)
        Assert.True(stopper.insert())
        Assert.False(stopper.insert())
        Threading.Thread.Sleep(1100)
        Assert.True(stopper.insert())
    End Sub

    <Fact>
    Public Sub ParametersLoadWithTheOptionalLinesMissing()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "edkb04params")
        Directory.CreateDirectory(folder)
        Dim lines As String() = IO.File.ReadAllLines(Path.Combine(ServiceFixture.Folder, "parameter.cfg"))
        ' Loadparameters reads from appPath, which is global, so it is restored in Finally.
        Dim saved As String = Globals.appPath
        Try
            Globals.appPath = folder & "/"
            ' With the first 13 lines only, Loadparameters returns "" and fills the defaults
            ' asserted below.
            IO.File.WriteAllLines(Path.Combine(folder, "parameter.cfg"), lines.Take(13))
            Dim parameters As New ClsParameter()
            Assert.Equal("", parameters.Loadparameters())
            Assert.Equal("EDKB04.QUEUE", parameters.MQQueueName)
            Assert.Equal(999999, parameters.nb_errors)
            Assert.Equal(1, parameters.nb_seconds)
            Assert.Equal(35, parameters.len_TXADZ)
            Assert.Equal(0, parameters.WriteUnsplittedFile)

            ' With only five lines, it must return a non-empty message.
            IO.File.WriteAllLines(Path.Combine(folder, "parameter.cfg"), lines.Take(5))
            Assert.NotEqual("", parameters.Loadparameters())
        Finally
            Globals.appPath = saved
        End Try
    End Sub
End Class
