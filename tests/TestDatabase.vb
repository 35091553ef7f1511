Imports System.Data.SqlServerCe
Imports System.IO

''' <summary>
''' A new application database in a folder of its own, made as the README says: an empty database
''' from SqlCeEngine, then the shipped schema (Data/ApplicationDatabase.sql).
''' </summary>
Friend Class TestDatabase
    Friend ReadOnly Folder As String
    Friend ReadOnly ConnectionString As String

    Friend Sub New()
        Folder = Path.Combine(Path.GetTempPath(), "sctests-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(Folder)
        ConnectionString = "Data Source=" & Folder & "Application.sdf"
        Dim engine As New SqlCeEngine()
        engine.LocalConnectionString = ConnectionString
        engine.CreateDatabase()
        Dim schema As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "ApplicationDatabase.sql"))
        Call New SqlCeDataAccess().ExecuteWithParameters(ConnectionString, schema, Nothing)
    End Sub
End Class
