Imports EDKB04.Logging
Imports System.IO



''' <summary>
''' Holds the settings read from parameter.cfg by Loadparameters. The properties only store and
''' return values and do no checks, so a caller can change a value after loading, and the next
''' Loadparameters call overwrites it.
''' </summary>
Public Class ClsParameter

    ''' <summary>
    ''' Ports, timeouts and intervals among these String fields are kept as raw text from the file,
    ''' so any code that uses them as numbers must convert them itself.
    ''' </summary>
    Private p_MQHostname As String
    Private p_MQPort As String
    Private p_MQChannel As String
    Private p_MQQueueName As String
    Private p_SqlTimeout As String
    Private p_CDMuter As String
    Private p_MuterNr As String
    Private p_Watchdir As String
    Private p_TimerInterval As String
    Private p_LoopQueue As String
    Private p_DebugMode As Boolean
    Private p_DebugDir As String
    Private p_DefaultBetreuerID As String
    Private p_nb_errors As Integer
    Private p_nb_seconds As Integer
    Private p_len_TXADZ As Integer
    Private p_WaitForBrake As Integer
    Private p_WriteUnsplittedFile As Integer
    ''' <summary>
    ''' Not tied to any line of parameter.cfg, and the only way to change it is the WriteEventLog
    ''' property.
    ''' </summary>
    Private m_writeeventlog As Boolean

    Public Property MQHostname() As String
        Get
            Return p_MQHostname
        End Get
        Set(ByVal Value As String)
            p_MQHostname = Value
        End Set
    End Property

    Public Property MQPort() As String
        Get
            Return p_MQPort
        End Get
        Set(ByVal Value As String)
            p_MQPort = Value
        End Set
    End Property

    Public Property MQChannel() As String
        Get
            Return p_MQChannel
        End Get
        Set(ByVal Value As String)
            p_MQChannel = Value
        End Set
    End Property

    Public Property MQQueueName() As String
        Get
            Return p_MQQueueName
        End Get
        Set(ByVal Value As String)
            p_MQQueueName = Value
        End Set
    End Property

    Public Property SqlTimeout() As String
        Get
            Return p_SqlTimeout
        End Get
        Set(ByVal Value As String)
            p_SqlTimeout = Value
        End Set
    End Property

    Public Property CDMuter() As String
        Get
            Return p_CDMuter
        End Get
        Set(ByVal Value As String)
            p_CDMuter = Value
        End Set
    End Property
    Public Property MuterNr() As String
        Get
            Return p_MuterNr
        End Get
        Set(ByVal Value As String)
            p_MuterNr = Value
        End Set
    End Property

    Public Property Watchdir() As String
        Get
            Return p_Watchdir
        End Get
        Set(ByVal Value As String)
            p_Watchdir = Value
        End Set
    End Property
 
    Public Property TimerInterval() As String
        Get
            Return p_TimerInterval
        End Get
        Set(ByVal Value As String)
            p_TimerInterval = Value
        End Set
    End Property

    Public Property LoopQueue() As String
        Get
            Return p_LoopQueue
        End Get
        Set(ByVal Value As String)
            p_LoopQueue = Value
        End Set
    End Property

    Public Property DebugMode() As Boolean
        Get
            Return p_DebugMode
        End Get
        Set(ByVal Value As Boolean)
            p_DebugMode = Value
        End Set
    End Property

    Public Property DebugDir() As String
        Get
            Return p_DebugDir
        End Get
        Set(ByVal Value As String)
            p_DebugDir = Value
        End Set
    End Property

    Public Property DefaultBetreuerID() As String
        Get
            Return p_DefaultBetreuerID
        End Get
        Set(ByVal Value As String)
            p_DefaultBetreuerID = Value
        End Set
    End Property

    Public Property nb_errors() As Integer
        Get
            Return p_nb_errors
        End Get
        Set(ByVal Value As Integer)
            p_nb_errors = Value
        End Set
    End Property

    Public Property nb_seconds() As Integer
        Get
            Return p_nb_seconds
        End Get
        Set(ByVal Value As Integer)
            p_nb_seconds = Value
        End Set
    End Property

    Public Property len_TXADZ() As Integer
        Get
            Return p_len_TXADZ
        End Get
        Set(ByVal Value As Integer)
            p_len_TXADZ = Value
        End Set
    End Property
    Public Property WaitForBrake() As Integer
        Get
            Return p_WaitForBrake
        End Get
        Set(ByVal Value As Integer)
            p_WaitForBrake = Value
        End Set
    End Property

    Public Property WriteUnsplittedFile() As Integer
        Get
            Return p_WriteUnsplittedFile
        End Get
        Set(ByVal Value As Integer)
            p_WriteUnsplittedFile = Value
        End Set
    End Property
    Public Property WriteEventLog() As Boolean
        Get
            Return m_writeeventlog
        End Get
        Set(ByVal Value As Boolean)
            m_writeeventlog = Value
        End Set
    End Property

    'Laden aller relevanten Parameter aus Parameter.cfg
    Public Function Loadparameters() As String

        ' Any exception before the optional section, including a missing file, jumps to the outer
        ' Catch, which logs it at level 3 and returns the message.
        Try
            ' Not read from the file; every load resets it to False.
            WriteEventLog = False
            'Datei öffnen
            m_log.log("EDKB04: Loading Parameters",1)
            ' appPath is joined without a separator, so it must end with one.
            oread = System.IO.File.OpenText(appPath & "parameter.cfg")
            ' Up to DefaultBetreuerID, a missing or malformed line aborts the whole load. Fields
            ' already read keep their new values and the rest keep their old ones.
            p_MQHostname = ParamValue(oread.ReadLine)
            p_MQPort = ParamValue(oread.ReadLine)
            p_MQChannel = ParamValue(oread.ReadLine)
            p_MQQueueName = ParamValue(oread.ReadLine)
            p_SqlTimeout = ParamValue(oread.ReadLine)
            p_CDMuter = ParamValue(oread.ReadLine)
            p_MuterNr = ParamValue(oread.ReadLine)
            p_Watchdir = ParamValue(oread.ReadLine)
            p_TimerInterval = ParamValue(oread.ReadLine)
            p_LoopQueue = ParamValue(oread.ReadLine)
            ' The text is converted to Boolean, so a value that does not convert throws and aborts
            ' the load like a malformed line.
            p_DebugMode = ParamValue(oread.ReadLine)
            p_DebugDir = ParamValue(oread.ReadLine)
            p_DefaultBetreuerID = ParamValue(oread.ReadLine)

            ' These five settings are optional. Each has its own handler, so a missing or bad line
            ' falls back to a default. Once the file ends, every remaining setting takes its
            ' default.
            Try
                ' The text is converted to Integer implicitly, so a value such as "abc" throws
                ' here and the Catch supplies the default.
                p_nb_errors = ParamValue(oread.ReadLine())
            Catch ex As Exception
                p_nb_errors = 999999
            End Try
            Try
                p_nb_seconds = ParamValue(oread.ReadLine())
            Catch ex As Exception
                p_nb_seconds = 1
            End Try
            Try
                p_len_TXADZ = ParamValue(oread.ReadLine())
            Catch ex As Exception
                p_len_TXADZ = 35
            End Try
            Try
                ' The property is assigned here rather than the field. The effect is the same,
                ' because the setter only stores the value.
                WaitForBrake = ParamValue(oread.ReadLine())
            Catch ex As Exception
                WaitForBrake = 0
            End Try
            Try
                WriteUnsplittedFile = ParamValue(oread.ReadLine())
            Catch ex As Exception
                WriteUnsplittedFile = 0
            End Try
            ' Closed here only on success. A failure in the required lines leaves this unreached
            ' and the Catch closes the reader instead, while the optional lines catch their own
            ' exceptions and never skip this close.
            oread.Close()

            m_log.log("EDKB04: Loading Parameters Ended",1)
            ' An empty result means success, and any other text is the error message from the
            ' Catch below.
            Loadparameters = ""

        Catch myerror As Exception
            m_log.log("EDKB04: Error Loading Params: " & myerror.Message,3)
            ' This guard avoids a second exception when the failure happened before a reader was
            ' assigned.
            If oread IsNot Nothing Then oread.Close()
            Loadparameters = myerror.Message
        End Try

    End Function

    ''' <summary>
    ''' Returns the text between the first and second '=', e.g. "Timer=500" gives "500" and "a=b=c"
    ''' gives "b". A line without '=' throws.
    ''' </summary>
    Private Function ParamValue(ByVal sinput As String) As String
        Dim sValue() As String
        sValue = Split(sinput, "=")
        ' Split does not trim, so "Timer = 500" yields " 500" with a leading space. At the end of
        ' the file ReadLine gives Nothing, and Split returns only one element, so index 1 throws,
        ' which is what sends the optional settings to their defaults.
        ParamValue = sValue(1)
    End Function

End Class
