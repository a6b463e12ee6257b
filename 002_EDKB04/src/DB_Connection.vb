' Reads each connection string from the first line of its config file and passes it to a shared
' connection object.
Imports EDKB04.Logging
Imports System.IO


Public Class DB_Connection

    Shared Sub New()
        Try


            oread = File.OpenText(appPath & "edokaconn.cfg")
            sConnectionString_edoka = oread.ReadLine
            oread.Close()
            'journale connection 
            oread = File.OpenText(appPath & "journaleconn.cfg")
            sConnectionString_journale = oread.ReadLine
            oread.Close()
            conn_edoka.sConnectionString = sConnectionString_edoka
            conn_journale.sConnectionString = sConnectionString_journale
            m_log.log("EDKB04: DB-Connection OK",1)

        Catch ex As Exception
            m_log.log(ex.Message,3)
        End Try
    End Sub

End Class
