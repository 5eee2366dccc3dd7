' Stand-in, off Windows, for the Access engine's DAO DBEngine (Microsoft.Office.Interop.Access.Dao).
' The files of this project's Access stand-in are SQLite files; SQLite's VACUUM INTO writes the
' compacted copy.
Imports Mono.Data.Sqlite

Namespace Global.Microsoft.Office.Interop.Access.Dao

    Public Class DBEngine
        Public Sub CompactDatabase(SrcName As String, DstName As String)
            Using con As New SqliteConnection("Data Source=" & SrcName & ";FailIfMissing=True")
                con.Open()
                Using cmd As New SqliteCommand("VACUUM INTO ?", con)
                    cmd.Parameters.Add(New SqliteParameter With {.Value = DstName})
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub
    End Class

End Namespace
