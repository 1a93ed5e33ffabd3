' Each test builds the stand-in host on its own in-memory database.
Imports Mellaria.SAF.SAFHost

Public MustInherit Class HostTest

    Protected ReadOnly mServer As New SAFServer
    Protected ReadOnly mConn As SAFConnect = mServer.Connect(1)

    ' The column R of every row, joined with ";".
    Protected Function Rows(SQL As String) As String
        Return CStr(mServer.Scalar("SELECT group_concat(R, ';') FROM (" & SQL & ") AS T"))
    End Function

End Class
