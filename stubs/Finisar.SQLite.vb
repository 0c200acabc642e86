' Stand-in for Finisar.SQLite (the SQLite ADO.NET provider), which is not served here.
' DMSDatabase only creates a connection, so the class has nothing else.
Namespace Global.Finisar.SQLite
    Public Class SQLiteConnection
    End Class
End Namespace
