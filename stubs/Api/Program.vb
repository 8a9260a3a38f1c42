' Stand-in for the message API that the page calls, GET api/selfdestruct/{id}, whose server is not part of this code.
' It answers the message from the SelfDestruct table (SelfDestruct.sql) of the page's SQLite database as a JSON array,
' and counts the view: NoViews goes down by one and the message is deleted once no view is left.
Imports System.Data
Imports System.Net
Imports System.Text
Imports Mono.Data.Sqlite
Imports Newtonsoft.Json

Module Program

    ' Arguments: the listener's prefix (http://127.0.0.1:<port>/api/) and the database file.
    Sub Main(ByVal args As String())
        Dim listener As New HttpListener()
        listener.Prefixes.Add(args(0))
        listener.Start()
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim segments As String() = context.Request.Url.Segments
            Dim id As Long
            Dim messages As New DataTable()
            If context.Request.HttpMethod = "GET" AndAlso Long.TryParse(segments(segments.Length - 1), id) Then
                messages = View(args(1), id)
            End If
            Dim body As Byte() = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(messages))
            context.Response.ContentType = "application/json; charset=utf-8"
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub

    Function View(ByVal database As String, ByVal id As Long) As DataTable
        Dim messages As New DataTable()
        Using connection As New SqliteConnection("Data Source=" & database)
            connection.Open()
            Using transaction As SqliteTransaction = connection.BeginTransaction()
                Dim query As New SqliteCommand("SELECT * FROM SelfDestruct WHERE SelfDestructID = @id", connection, transaction)
                query.Parameters.AddWithValue("@id", id)
                Using reader As SqliteDataReader = query.ExecuteReader()
                    messages.Load(reader)
                End Using
                Dim count As New SqliteCommand("UPDATE SelfDestruct SET NoViews = NoViews - 1 WHERE SelfDestructID = @id; " &
                                               "DELETE FROM SelfDestruct WHERE SelfDestructID = @id AND NoViews <= 0", connection, transaction)
                count.Parameters.AddWithValue("@id", id)
                count.ExecuteNonQuery()
                transaction.Commit()
            End Using
        End Using
        Return messages
    End Function

End Module
