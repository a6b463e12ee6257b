Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports Xunit

''' <summary>
''' Starts the service as mono-service would (OnStart, with parameter.cfg and edokaconn.cfg beside
''' the tests) against the queue manager and SQL Server stand-ins, and stops it at the end.
''' </summary>
Public Class ServiceFixture
    Implements IDisposable

    Public ReadOnly Service As New EDKB04OP()
    Public Shared ReadOnly Folder As String = Path.GetDirectoryName(GetType(ServiceFixture).Assembly.Location)

    Public Sub New()
        Directory.SetCurrentDirectory(Folder)
        Directory.CreateDirectory("watch")
        Directory.CreateDirectory("debug")
        Globals.appPath = Folder & "/"
        Invoke("OnStart", New Object() {New String() {}})
    End Sub

    Public Function Invoke(name As String, arguments As Object()) As Object
        Return GetType(EDKB04OP).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(Service, arguments)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Invoke("OnStop", New Object() {})
    End Sub

    ''' <summary>Runs sql through the SQL Server stand-in and returns its rows.</summary>
    Public Shared Function Query(sql As String) As DataTable
        Dim table As New DataTable()
        Using adapter As New SqlDataAdapter(sql, Globals.sConnectionString_edoka)
            adapter.Fill(table)
        End Using
        Return table
    End Function

    ''' <summary>Runs sql with its values as parameters @p0, @p1, ...</summary>
    Public Shared Sub Execute(sql As String, ParamArray values As Object())
        Using connection As New SqlConnection(Globals.sConnectionString_edoka)
            connection.Open()
            Using command As New SqlCommand(sql, connection)
                For i As Integer = 0 To values.Length - 1
                    command.Parameters.AddWithValue("@p" & i, values(i))
                Next
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Shared Function Scalar(sql As String) As Object
        Dim table As DataTable = Query(sql)
        Return If(table.Rows.Count = 0, Nothing, table.Rows(0)(0))
    End Function

    ''' <summary>Waits up to ten seconds for condition.</summary>
    Public Shared Function WaitFor(condition As Func(Of Boolean)) As Boolean
        For i As Integer = 1 To 100
            If condition() Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return condition()
    End Function
End Class

<CollectionDefinition("service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class
