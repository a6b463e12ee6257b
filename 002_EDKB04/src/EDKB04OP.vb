' Runs as a Windows service that receives XML messages from two sources: an IBM MQ queue polled by
' a one-shot timer, and .xml files created in a watch directory. Both paths hand raw text to
' HandleXmlContent. It splits the text at XML declarations, writes debug copies when DebugMode is
' on, and passes each message to XMLtoObj. XMLtoObj stores messages containing DokumentTypNr in
' the edk_data table and gives all other messages to xmlHandling. OnStart must load Params before
' the watcher, the timer, the database connection and myStopper use them. Globals.archiveFilename
' is reset by each path, and lastFormatNow keeps debug file names unique.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.ServiceProcess
Imports System.IO
Imports System.Xml
Imports System.Data.sqlclient
Imports IBM.WMQ
Imports IBM.WMQ.PCF

Public Class EDKB04OP
    Inherits System.ServiceProcess.ServiceBase

#Region "Init"

    ''' <summary>
    ''' AutoReset is set to False in OnStart, so each Elapsed fires once. OnTimedEvent restarts the
    ''' timer in its Finally, so polls never overlap. The 2000 ms interval is never changed;
    ''' TimerInterval is used as the MQ wait time instead.
    ''' </summary>
    Private WithEvents tmrQueuePolling As New System.Timers.Timer(2000)
    ''' <summary>
    ''' Gates repeated error logging: the MQ code logs an error only when myStopper.insert returns
    ''' True. It is initialised from nb_errors and nb_seconds.
    ''' </summary>
    Private myStopper As ErrorStopper
    Private fileWatch As New System.IO.FileSystemWatcher

    ''' <summary>
    ''' Last timestamp handed out by GetFormatNow. It is seeded at construction, so a first call
    ''' within the same tick still waits for a new value.
    ''' </summary>
    Private lastFormatNow As String = Format(Now, "yyyyMMddHHmmssffff")

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

#End Region

#Region "Start/Stop"

    ' Starten / Stoppen des Dienstes
    Protected Overrides Sub OnStart(ByVal args() As String)

        Try

            ' Logging is created first so that the Catch below can report failures from any later
            ' step.
            Globals.m_logOld = New bms.Logging(LogLevel:=Common.Common.LogLevel.LowLevelDebug, jobType:=Common.Common.JobType.Main)
            Globals.m_log = New Globals.LogAdapter()
            Globals.m_log.start()

            Globals.m_log.log("EDKB04: Start", 1)

            ' Wichtig: Dies immer als erstes ausführen, da hier die Verzeichnisse
            ' gecheckt und ggf. erstellt werden.
            Globals.Params.Loadparameters()
            Globals.m_log.log("EDKB04: Params.WaitForBrake= " & Globals.Params.WaitForBrake, 1)

            ' filewatcher
            fileWatch.Path = Globals.Params.Watchdir
            ' Only creations in the top-level directory raise events, but OnFileEvent then rescans
            ' and processes every .xml file there.
            fileWatch.IncludeSubdirectories = False
            fileWatch.Filter = "*.xml"
            AddHandler fileWatch.Created, AddressOf OnFileEvent
            fileWatch.EnableRaisingEvents = True

            Dim con As New DB_Connection ' benötigt um DB-Verbindung einzurichten

            ' When TimerInterval is zero or negative, MQ polling never starts and only the file
            ' watcher feeds messages in.
            tmrQueuePolling.AutoReset = False
            If CInt(Globals.Params.TimerInterval) > 0 Then
                tmrQueuePolling.Start()
                Globals.m_log.log("EDKB04: tmrQueuePolling.Started", 0)
            Else
                tmrQueuePolling.Enabled = False
            End If

            ' The timer is started before this line, but its first Elapsed comes only after 2000
            ' ms.
            myStopper = New ErrorStopper()
            myStopper.init(Globals.Params.nb_errors, Globals.Params.nb_seconds)


        Catch exp As Exception

            ' Start failures also go to Error.txt in appPath, through WriteLog, which ignores its
            ' own errors.
            WriteLog("BMS-Connection / XML: " & exp.Message, Globals.appPath & "Error.txt")
            Globals.m_log.log(exp.Message, 3)

        End Try

    End Sub

    Protected Overrides Sub OnStop()

        Globals.m_log.log("EDKB04 Stop", 1)

        Globals.m_log.ende()

    End Sub

    ''' <summary>
    ''' Appends one timestamped line. Any I/O error, such as a locked file, is swallowed, and that
    ''' line is lost.
    ''' </summary>
    Private Sub WriteLog(ByVal stext As String, ByVal sPfad As String)

        Try ' Fileeverarbeitung

            Dim fs As New FileStream(sPfad, FileMode.Append)
            Dim sr As New StreamWriter(fs)
            sr.WriteLine("Fehler: " & Now() & " Text:" & stext)
            sr.Close()

        Catch exp As Exception 'Pfad ist bereits in Benutzung, also sprinigen

        End Try

    End Sub


    ''' <summary>
    ''' Schreibt den Inhalt des Strings xmlstring in eine Datei.
    ''' </summary>
    ''' <param name="xmlstring">Beinhaltet den XML-Code, der in die Datei geschrieben wird.</param>
    ''' <returns>Liefert den Namen der Ausgabedatei zurück.</returns>
    Private Function writeDebug(ByVal xmlstring As String, Optional ByVal filenameSuffix As String = "", Optional ByVal filenameBase As String = "") As String
        ' Stays empty when writing fails. renameFromXmlToErr then does nothing, because an empty
        ' name does not end in .xml.
        Dim fname As String = ""

        Try

            Dim myBuf As String = GetFormatNow()

            ' Eigener Debugfilename
            If filenameBase <> "" Then
                myBuf = filenameBase
            End If

            ' For base order_T and suffix split00002 the path is DebugDir &
            ' "order_Tsplit00002.xml". AppendText adds to an existing file of the same name
            ' instead of replacing it.
            fname = Globals.Params.DebugDir & myBuf & filenameSuffix & ".xml"
            Dim fileWriter As System.IO.StreamWriter = System.IO.File.AppendText(fname)
            fileWriter.WriteLine(xmlstring)
            fileWriter.Close()

        Catch myException As Exception

            ' Wir machen einfach weiter, wenn es nicht klappt.
            Globals.m_log.log("EDKB04: Error beim Abspeichern der Debug .xml Daten", 0)

        End Try

        Return fname

    End Function
    Private Sub renameFromXmlToErr(ByVal filename As String)
        Try
            ' The check is case-sensitive, but every name built by writeDebug ends in lowercase
            ' .xml. If the .err target exists or the move fails, the error is only logged.
            If filename.EndsWith(".xml") Then
                filename = filename.Substring(0, filename.Length - 4)
                File.Move(filename & ".xml", filename & ".err")
            End If

        Catch myException As Exception
            Globals.m_log.log("EDKB04: Error in renameFromXmlToErr()", 0)
        End Try

    End Sub

#End Region

#Region "Queue Polling"

    ''' <summary>
    ''' Runs on a thread-pool thread. The Finally restarts the one-shot timer even after an
    ''' exception, so one failed poll does not stop polling.
    ''' </summary>
    Public Sub OnTimedEvent(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrQueuePolling.Elapsed


        Try
            Globals.m_log.log("EDKB04: OnTimedEvent called", 1)

            IO.File.AppendAllText(Globals.appPath & "\debug.log", System.Environment.NewLine & "ReadFromMQ: Start")
            ReadfromMQ()


        Catch myExeption As System.Exception
            IO.File.AppendAllText(Globals.appPath & "\debug.log", System.Environment.NewLine & "ReadFromMQ: Error: " & myExeption.Message)
            Globals.m_log.log("EDKB04: Exception catched in OnTimedEvent()", 0)

        Finally
            IO.File.AppendAllText(Globals.appPath & "\debug.log", System.Environment.NewLine & "ReadFromMQ: Finally")
            tmrQueuePolling.Start()
            Globals.m_log.log("EDKB04: tmrQueuePolling.Started", 0)
        End Try

    End Sub

#End Region

#Region "FileWatcher"
    ''' <summary>
    ''' A plain substring test: any message containing DokumentTypNr anywhere, in a tag, an
    ''' attribute or text, counts as a wizard message.
    ''' </summary>
    Function IsKreditantragWizardMessage(Message As String) As Boolean
        Dim isWizardMessage As Boolean
        isWizardMessage = False

        Dim objRegEx As New Regex("DokumentTypNr")

        If (objRegEx.Match(Message).Success) Then
            isWizardMessage = True
        End If

        Return isWizardMessage
    End Function

    ''' <summary>
    ''' Serialises the document with indentation. Returning inside the Using blocks still disposes
    ''' both writers.
    ''' </summary>
    Private Function GetXmlFromDoc(XmlDoc As XmlDocument) As String
        Using sw = New StringWriter()
            Using xw = New XmlTextWriter(sw)
                xw.Formatting = Formatting.Indented
                XmlDoc.WriteTo(xw)
                xw.Flush()
                Return sw.GetStringBuilder().ToString()
            End Using
        End Using
    End Function
    ''' <summary>
    ''' LoadXml errors and a missing /action/actionId throw before the Try and reach the caller.
    ''' Database errors are logged here and rethrown.
    ''' </summary>
    Public Sub InsertMessageIntoTableEdkData(Message As String)
        Dim queryString As String
        Dim XmlDoc As New XmlDocument()
        XmlDoc.LoadXml(Message)
        Dim nodeActionId = XmlDoc.SelectSingleNode("/action/actionId")
        ' Replaces every exact occurrence of the original element, so <actionId>1</actionId>
        ' becomes <actionId>3</actionId>, and appends CRLF. If the stored element has attributes
        ' or whitespace around its value, nothing is replaced.
        Message = Message.Replace("<actionId>" & nodeActionId.InnerText & "</actionId>", "<actionId>3</actionId>") & vbCrLf
        Dim BrokerId As String = XmlHelper.GetItemValueByTagName(XmlDoc, "creatorTg")
        ' The lowercased creatorTg value is stored as TGNummer.
        BrokerId = BrokerId.ToLower

        Using Adapter As New SqlClient.SqlDataAdapter
            Using con As New SqlClient.SqlConnection(Globals.sConnectionString_edoka)

                ' Each row is inserted with Status 0.
                queryString = "insert into edk_data (TGNummer, Status, xmldata) values(@tgNummer, 0, @data)"

                Try
                    con.Open()
                    Using cmd As New SqlClient.SqlCommand(queryString, con)
                        Adapter.InsertCommand = cmd
                        ' The message is stored as ISO-8859-1 bytes. Characters outside Latin-1
                        ' are written as '?' by the default encoder fallback.
                        Dim binaryContent = System.Text.Encoding.GetEncoding("iso-8859-1").GetBytes(Message)
                        Adapter.InsertCommand.Parameters.AddWithValue("@data", binaryContent)
                        Adapter.InsertCommand.Parameters.AddWithValue("@tgNummer", BrokerId)
                        Adapter.InsertCommand.ExecuteNonQuery()
                    End Using

                Catch myException As Exception

                    Globals.m_log.log("EDKB04: InsertMessageIntoTableXmlData Error: " & myException.ToString, 0)
                    ' The rethrow makes XMLtoObj return False for this message.
                    Throw

                End Try

            End Using
        End Using

    End Sub
    ''' <summary>
    ''' Every Created event rescans the whole directory, not only the file in e. Each file is read,
    ''' handled and deleted whether or not its messages succeeded. An exception, for example from a
    ''' file still being written, stops the loop, and the remaining files wait for the next event.
    ''' </summary>
    Private Sub OnFileEvent(ByVal source As Object, ByVal e As System.IO.FileSystemEventArgs)

        Globals.archiveFilename = ""
        Try

            ' Scanning Directory
            Dim di = New DirectoryInfo(Globals.Params.Watchdir)
            Dim fia() As FileInfo = di.GetFiles("*.xml")
            Dim fi As FileInfo
            Dim XMLString As String
            Dim nb As Integer = 0

            ' Searching for new files
            '----------------------------------------------------------------------------
            For Each fi In fia
                nb = nb + 1

                ' StreamReader defaults to UTF-8 and switches encoding only when the file starts
                ' with a byte order mark.
                Dim objReader As New System.IO.StreamReader(fi.FullName)
                XMLString = objReader.ReadToEnd()
                objReader.Close()

                ' Processing
                HandleXmlContent(XMLString, fi.Name)

                ' Deleting
                File.Delete(fi.FullName)

            Next
            '----------------------------------------------------------------------------

        Catch ex As Exception

            Globals.m_log.log("EDKB04: FileWatcher Error: " & ex.Message, 3)

        End Try

    End Sub

#End Region

#Region "main"

    ''' <summary>
    ''' Loops in 5 ms sleeps until the formatted time differs from the last value handed out, so two
    ''' debug files never share a timestamp. The value has ten-thousandths of a second, but Now
    ''' changes less often, so the loop can run several times.
    ''' </summary>
    Private Function GetFormatNow() As String
        Dim myBuf As String = Format(Now, "yyyyMMddHHmmssffff")

        While myBuf = lastFormatNow
            System.Threading.Thread.Sleep(5)
            myBuf = Format(Now, "yyyyMMddHHmmssffff")
        End While

        lastFormatNow = myBuf
        Return myBuf
    End Function

    Private Function GetFilenameIndex(ByVal indexCounter As Integer)

    End Function


    ''' <summary>
    ''' Builds the debug base name, splits the content into messages, and processes each one in
    ''' order. A failed message only gets its debug copy renamed to .err. The caller sees no result.
    ''' </summary>
    Private Sub HandleXmlContent(ByVal strXMLContent As String, Optional ByVal givenFilename As String = "")

        Dim debugfilename As String = ""
        Dim debugfilenameSource As String = ""

        ' Entweder den eigenen Namen verwenden, wenn es einen gibt, sonst den Timestamp.
        If Globals.Params.DebugMode Then

            ' For example, order.XML becomes order_ followed by a new timestamp; without a given
            ' name, the timestamp alone is used.
            If givenFilename <> "" Then

                If givenFilename.ToLower.EndsWith(".xml") Then
                    givenFilename = givenFilename.Substring(0, givenFilename.Length - 4)
                End If

                debugfilename = givenFilename & "_" & GetFormatNow()
            Else
                debugfilename = GetFormatNow()
            End If
        End If

        ' Stays empty when DebugMode is off.
        Globals.archiveFilename = debugfilename

        ' Testen, ob es mehr als eine Message in der Datei gibt ...
        Dim searchString1 As String = "<?xml version="
        Dim arrMessages() As String
        ' Splits case-insensitively at each "<?xml version=". Two declarations give three pieces,
        ' the first one empty, so nbMessages is 2. Text before the first declaration counts as a
        ' message if it is not blank.
        arrMessages = Split(strXMLContent, searchString1, , CompareMethod.Text)
        Dim nbMessages As Integer = 0
        For ii As Integer = 0 To arrMessages.Length - 1
            If arrMessages(ii).Trim <> "" Then
                nbMessages += 1
            End If
        Next

        ' With several messages the debug copies get suffixes split00001, split00002 and so on. A
        ' single message gets index 0 and no suffix.
        Dim debugIndex As Integer = 1

        ' Wir haben mehr als eine Message in der Datei ...
        If nbMessages > 1 Then
            If Globals.Params.WriteUnsplittedFile > 0 Then
                writeDebug(strXMLContent, "unsplitted", debugfilename)
            End If
        Else
            debugIndex = 0 ' Nicht splitten.
        End If


        For j As Integer = 0 To arrMessages.Length - 1

            Dim strObject As String = arrMessages(j)
            If strObject.Trim <> "" Then

                ' Compose a new
                strObject = searchString1 & arrMessages(j)

                ' logging
                If Globals.Params.DebugMode Then
                    Dim debugfilenameSplit As String = ""
                    If debugIndex > 0 Then
                        ' The format pads the index to five digits, so 3 gives split00003.
                        debugfilenameSplit = String.Format("split{0,5:D5}", debugIndex)
                    End If
                    ' The returned path is what renameFromXmlToErr renames if this message fails.
                    debugfilenameSource = writeDebug(strObject, debugfilenameSplit, debugfilename)
                    debugIndex += 1
                End If

                If XMLtoObj(strObject) = False Then
                    If Globals.Params.DebugMode Then
                        renameFromXmlToErr(debugfilenameSource)
                    End If
                End If

                ''''''''WARTE'''''''''
                If Globals.Params.WaitForBrake > 0 Then
                    Dim startTime = Date.Now

                    Threading.Thread.Sleep(Globals.Params.WaitForBrake)

                    Dim stoppTime = Date.Now
                    Dim elapsedTicks = stoppTime.Ticks - startTime.Ticks
                    Dim elapsedSpan = New TimeSpan(elapsedTicks)

                    Globals.m_log.log(String.Format("EDKB04: elapsedTicks = {0}", elapsedTicks), 0)
                End If

            End If

        Next


    End Sub

    ''' <summary>
    ''' Connects using the static MQEnvironment host, port and channel. If the connection or the
    ''' open fails, myQueue stays Nothing and the first Get ends in the general Catch below. Each
    ''' poll closes its queue and disconnects at its end.
    ''' </summary>
    Private Function ReadfromMQ() As Boolean
        Dim message_got_success As Boolean

        IO.File.AppendAllText(Globals.appPath & "\debug.log", System.Environment.NewLine & "ReadFromMQ: Globals")
        Globals.archiveFilename = ""

        IO.File.AppendAllText(Globals.appPath & "\debug.log", System.Environment.NewLine & "ReadFromMQ: Dim")
        Dim myQueue As MQQueue = Nothing
        Dim myQueueManager As MQQueueManager = Nothing
        Dim QueueName As String
        IO.File.AppendAllText(Globals.appPath & "\debug.log", System.Environment.NewLine & "ReadFromMQ: QueueName:" & Globals.Params.MQQueueName)
        QueueName = Globals.Params.MQQueueName
        Try
            ' Configure the connection factory
            IO.File.AppendAllText(Globals.appPath & "\debug.log", System.Environment.NewLine & "ReadFromMQ: MQEnv: Hostname" & Globals.Params.MQHostname)
            ' MQEnvironment is static, so these settings apply to every queue manager created
            ' later in the process.
            MQEnvironment.Hostname = Globals.Params.MQHostname
            IO.File.AppendAllText(Globals.appPath & "\debug.log", System.Environment.NewLine & "ReadFromMQ: MQEnv: Port" & Globals.Params.MQPort)
            MQEnvironment.Port = CInt(Globals.Params.MQPort)
            IO.File.AppendAllText(Globals.appPath & "\debug.log", System.Environment.NewLine & "ReadFromMQ: MQEnv: Channel" & Globals.Params.MQChannel)
            MQEnvironment.Channel = Globals.Params.MQChannel
            Try
                IO.File.AppendAllText(Globals.appPath & "\debug.log", System.Environment.NewLine & "ReadFromMQ: New MQQueueManager")
                myQueueManager = New MQQueueManager()

                ' access the queue
                IO.File.AppendAllText(Globals.appPath & "\debug.log", System.Environment.NewLine & "ReadFromMQ: AccessQueue")

                ' Opens the queue for input with the queue's default sharing, and fails if the
                ' queue manager is quiescing.
                myQueue = myQueueManager.AccessQueue(QueueName, MQC.MQOO_INPUT_AS_Q_DEF + MQC.MQOO_FAIL_IF_QUIESCING)
            Catch Exp As Exception
                IO.File.AppendAllText(Globals.appPath & "\debug.log", System.Environment.NewLine & "ReadFromMQ: Error: " & Exp.Message)
                Globals.m_log.log("EDKB04: MQ Error: " & Exp.Message, 3)
            End Try

        Catch mqe As MQException
            IO.File.AppendAllText(Globals.appPath & "\debug.log", System.Environment.NewLine & "ReadFromMQ: MQExeption: " & mqe.Message)
            Globals.m_log.log("EDKB04: Error: " & mqe.Message, 3)
            Globals.m_log.log("EDKB04: Errorcode: " & mqe.CompletionCode, 3)
            Globals.m_log.log("EDKB04: Reasoncode: " & mqe.ReasonCode, 3)

        End Try

        Try
            IO.File.AppendAllText(Globals.appPath & "\debug.log", System.Environment.NewLine & "ReadFromMQ: Verarbeitung")
            ' Keeps reading until the queue reports no message, another MQ error occurs, or
            ' LoopQueue is "false" (in any case), which limits each poll to one Get.
            Dim loop_get = True
            While loop_get
                'Testen ob noch Nachrichten in der queue sind

                Globals.archiveFilename = ""

                Dim XMLString As String

                ' Create new MQMessage object to hold the message
                '------------------------------------------------
                Dim msg As MQMessage = New MQMessage()
                Dim gmo As MQGetMessageOptions

                ' Options
                gmo = New MQGetMessageOptions()
                Try
                    ' A non-numeric TimerInterval falls into the Catch and gets 15000 ms as well.
                    ' With MQGMO_WAIT, Get blocks up to this long on an empty queue before raising
                    ' MQRC_NO_MSG_AVAILABLE.
                    If CInt(Globals.Params.TimerInterval) > 0 Then
                        gmo.WaitInterval = CInt(Globals.Params.TimerInterval)
                    Else
                        gmo.WaitInterval = 15000
                    End If
                Catch expError As Exception
                    gmo.WaitInterval = 15000
                End Try
                gmo.Options = MQC.MQGMO_WAIT
                ' Read next message from queue and save into mqmsg object

                Try
                    IO.File.AppendAllText(Globals.appPath & "\debug.log", System.Environment.NewLine & "ReadFromMQ: GetQueue:")
                    myQueue.Get(msg, gmo)
                    ' Only MQFMT_STRING messages are processed. Other formats are logged, subject
                    ' to myStopper, and the loop goes on.
                    If msg.Format.CompareTo(MQC.MQFMT_STRING) = 0 Then
                        XMLString = msg.ReadString(msg.MessageLength)
                        'Start die Bearbeitung der XML-Datei
                        HandleXmlContent(XMLString, "")
                        message_got_success = True                           ' erkennung ob nachricht erfolgreich gelesen wurde, wenn mehrere nachrichten gelesen werden


                    Else
                        If myStopper.insert Then
                            Globals.m_log.log("EDKB04: Non-text message", 3)
                        End If
                        message_got_success = False
                    End If
                Catch Exp As MQException
                    IO.File.AppendAllText(Globals.appPath & "\debug.log", System.Environment.NewLine & "ReadFromMQ: Error GetQueue: " & Exp.Message)
                    If Exp.Reason = MQC.MQRC_NO_MSG_AVAILABLE Then
                        Globals.m_log.log("EDKB04: no more messages", 1)
                        loop_get = False 'Es sind keine weiteren Nachrichten in der Queue
                    Else
                        IO.File.AppendAllText(Globals.appPath & "\debug.log", System.Environment.NewLine & "ReadFromMQ: Error: myStopper")
                        If myStopper.insert Then
                            Globals.m_log.log("EDKB04: MQQueue::Get ended with {0}: " & Exp.Message, 3)
                        End If
                        '---> do not take message into account
                        loop_get = False
                    End If
                    message_got_success = False
                End Try

                If LCase(Globals.Params.LoopQueue) = "false" Then
                    loop_get = False
                End If


            End While


        Catch er As Exception
            IO.File.AppendAllText(Globals.appPath & "\debug.log", System.Environment.NewLine & "ReadFromMQ: Error bei GET: " & er.Message)
            ' Catches failures outside the MQ-specific handler, including the call on a Nothing
            ' myQueue after a failed connect.
            If myStopper.insert Then
                Globals.m_log.log("EDKB04: Error bei GET: " & er.Message, 3)
            End If
            message_got_success = False
        Finally
            If CInt(Globals.Params.TimerInterval) > 0 Then
            End If
            ' The nested Try runs Disconnect even when Close throws.
            Try
                If myQueue IsNot Nothing Then myQueue.Close()
            Finally
                If myQueueManager IsNot Nothing Then myQueueManager.Disconnect()
            End Try
        End Try

        'If there was not errors we were done -> no more message
        ReadfromMQ = message_got_success

    End Function


    ''' <summary>
    ''' Nimmt den XML-Text als input, parsed ihn in ein Object, welcher in der Datenbank gespeichert wird.
    ''' </summary>
    ''' <param name="strXMLContent">xml-string</param>
    ''' <returns>true wenn ok, false wenn nok.</returns>
    Private Function XMLtoObj(ByVal strXMLContent As String) As Boolean
        ' Wizard messages go to edk_data and count as success unless the insert throws. All other
        ' messages succeed only if xmlHandling reports Result True.
        Dim returnValue As Boolean
        If IsKreditantragWizardMessage(strXMLContent) Then
            Try
                InsertMessageIntoTableEdkData(strXMLContent)
                returnValue = True
            Catch ex As Exception
                Globals.m_log.log("EDKB04: Error bei XML->Obj: " & ex.Message, 3)
                returnValue = False
            End Try
        Else

            'Start der Verarbeitung, wenn Datei eine XML ist
            '------------------------------------------------
            Try
                ' Constructing xmlHandling with the text does the processing; its Result decides
                ' success.
                Dim CurrentXMLDoc As New xmlHandling(strXMLContent)
                returnValue = CurrentXMLDoc.Result
            Catch ex As Exception
                Globals.m_log.log("EDKB04: Error bei XML->Obj: " & ex.Message, 3)
                returnValue = False
            End Try
        End If

        Return returnValue

    End Function

#End Region

End Class
