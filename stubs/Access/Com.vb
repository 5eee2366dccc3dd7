' Stand-ins, off Windows, for the two COM classes that OHCompare asks CreateObject for:
' the Access engine's ADOX.Catalog and Windows' Scripting.FileSystemObject.
Imports System.Runtime.InteropServices
Imports Mono.Data.Sqlite

Namespace Global.ADOX

    <ComVisible(True), ProgId("ADOX.Catalog")>
    Public Class Catalog
        ' Makes a new, empty database file of the Access stand-in: an SQLite file.
        Public Sub Create(ConnectString As String)
            Using con As New SqliteConnection("Data Source=" & New OleDb.OleDbConnection(ConnectString).DataSource)
                con.Open()
            End Using
        End Sub
    End Class

End Namespace

Namespace Global.Scripting

    <ComVisible(True), ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject
        Public Function GetBaseName(Path As String) As String
            Return IO.Path.GetFileNameWithoutExtension(Path)
        End Function
    End Class

End Namespace
