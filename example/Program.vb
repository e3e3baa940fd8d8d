''' <summary>Creates a company database, writes a value into its SettingsTable and reads it back.
''' Arguments: the SQL Server (such as 127.0.0.1,1433) and the folder for the database files.</summary>
Module Program

    Sub Main(args As String())
        Dim database As New SqlDatabase
        Dim name As String = database.Create(args(0), args(1), "Exempelföretaget")

        Dim settings As New SqlTable(database.ConnectionString, "SettingsTable", "SELECT * FROM SettingsTable")
        settings.Rows(0)("CashWelcomeMessage") = "Välkommen till " & name
        settings.Save(False)

        Dim saved As New SqlTable(database.ConnectionString, "SettingsTable", "SELECT * FROM SettingsTable")
        Console.WriteLine("Database: " & name)
        Console.WriteLine("CashWelcomeMessage: " & saved.Rows(0)("CashWelcomeMessage").ToString())
    End Sub

End Module
