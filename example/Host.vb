' The shortest host: an MDI main form that opens the plug-in through IPlugin.
' Arguments: the user number (1 if none) and the connection string (the SQL Server stand-in on
' 127.0.0.1,1433 if none).
Module Host
    Sub Main(args As String())
        Dim main As New Form With {.IsMdiContainer = True, .Text = "Dokumentverwaltung", .Size = New Drawing.Size(1000, 600)}
        Dim plugin As PluginContracts.IPlugin = New Plugin_Dokument_Berechtigung.DokumentBerechtigungPlugin
        AddHandler main.Load, Sub() plugin.Show(If(args.Length > 0, args(0), "1"), If(args.Length > 1, args(1), "Data Source=127.0.0.1,1433;User ID=sa;Password=sa"), main)
        Application.Run(main)
    End Sub
End Module
