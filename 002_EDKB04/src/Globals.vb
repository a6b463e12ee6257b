' Holds state shared across the program: command-line arguments, parameters, connection providers
' and strings, the current document and key numbers, an input reader, and error and warning
' counters. LogAdapter forwards every call to m_logOld, so m_logOld must be assigned before
' logging.
Imports System.IO

Imports EDKB04.edokadb
Imports Common

Module Globals
    Public args As String() = Environment.GetCommandLineArgs()

    Public Params As New ClsParameter

    Public conn_edoka As New clsConnectionProvider
    Public conn_journale As New clsConnectionProvider
    Public conn_tgdata As New clsConnectionProvider
    Public Applikationsdaten As DataTable
    Public AppldataRow As Integer

    ''' <summary>
    ''' Ends with a backslash, so file names can be appended directly.
    ''' </summary>
    Public appPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly().Location) & "\"
    Public archiveFilename As String = ""

    ''' <summary>
    ''' Suffix added to each log message: " [name]" with the current archive file name, or empty
    ''' when none is set.
    ''' </summary>
    Public ReadOnly Property LogId As String
        Get
            Dim result As String = ""

            If archiveFilename <> "" Then
                result = " [" + archiveFilename + "]"
            End If

            Return result
        End Get
    End Property

    Public sConnectionString_edoka As String
    Public sConnectionString_journale As String
    Public sConnectionString_tgdata As String

    Public DokumentID As String
    Public ColdDokumentID As String
    Public KeyNr As Long
    Public oread As StreamReader

    Public Fehler As Integer = 0
    Public Warning As Integer = 0

    Public m_logOld As bms.Logging
    Public Class LogAdapter
        Public Sub New()
        End Sub
        Public Sub log(ByVal msg As String, Optional ByVal type As Integer = 0)
            m_logOld.Log(msg + LogId, type)
        End Sub
        Public Sub start()
            m_logOld.Start()
        End Sub

        Public Sub ende()
            m_logOld.Ende()
        End Sub
    End Class
    Public m_log As LogAdapter

End Module
