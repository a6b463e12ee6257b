Imports System.Data.SqlClient

Namespace edokadb
    ''' <summary>
    ''' Holds one SqlConnection for the object's life, so commands can bind to it before it is
    ''' opened.
    ''' </summary>
    Public Class clsConnectionProvider
        Public ReadOnly scoDBConnection As New SqlConnection()

        Public Property sConnectionString() As String
            Get
                Return scoDBConnection.ConnectionString
            End Get
            Set(ByVal Value As String)
                scoDBConnection.ConnectionString = Value
            End Set
        End Property

        Public Sub OpenConnection()
            If scoDBConnection.State = ConnectionState.Closed Then
                scoDBConnection.Open()
            End If
        End Sub

        ''' <summary>
        ''' Closes the connection; the connection string stays for the next open.
        ''' </summary>
        Public Sub CloseConnection(ByVal keepConnectionString As Boolean)
            scoDBConnection.Close()
        End Sub
    End Class
End Namespace
