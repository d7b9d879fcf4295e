Namespace GalaxyTrack_Server
''' <summary>
''' Connections for database work outside DBManager.
''' </summary>
Friend Module SQLHelper
    ''' <summary>
    ''' A new connection to the primary database, not yet open.
    ''' </summary>
    Friend Function GetConnection() As IDbConnection
        Return DBManager.Instance.GetConnection()
    End Function
End Module
End Namespace
