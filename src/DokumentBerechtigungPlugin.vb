' Entry point the host uses to open the permission grid: Show copies the user and connection
' string into the globals that DB reads, then opens FrmData as an MDI child of the host's form.
Imports PluginContracts
Public Class DokumentBerechtigungPlugin
    Implements IPlugin

    Public ReadOnly Property Name As String Implements IPlugin.Name
        Get
            Return "EDOKA_Dokument_Berechtigungen"

        End Get
    End Property

    Public Function Show(CurrentUser As String, Connectionstring As String, Parentform As Object) As Object Implements IPlugin.Show
            ' These must be set before FrmData is created, because its Load event queries with
            ' them straight away.
            Mitarbeiternr = CurrentUser
            sConnectionstring = Connectionstring
            Show = Nothing
            Dim frmd As New FrmData
            frmd.Text = Me.Name
            frmd.MdiParent = Parentform
            frmd.Show()

    End Function
End Class
