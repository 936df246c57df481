Public Class FrmAddDok
    Dim daten As New DB

    Private Sub FrmAddDok_Load(sender As Object, e As EventArgs) Handles Me.Load
        daten.Get_MA_Daten()
        CboMitarbeiter.DisplayMember = "Mitarbeiter"
        CboMitarbeiter.ValueMember = "mitarbeiternr"
        CboMitarbeiter.DataSource = daten.dsdatenma.Tables("MaData")
    End Sub

    ''' <summary>
    ''' An unknown document is refused and nothing is stored. Otherwise the entry is stored and
    ''' the chosen employee gets the subject and body that Check_Dok read.
    ''' </summary>
    Private Sub BtnSpeichern_Click(sender As Object, e As EventArgs) Handles BtnSpeichern.Click
        If Not daten.Check_Dok(TxtDokumentid.Text) Then
            MsgBox("Das Dokument " & TxtDokumentid.Text & " wurde nicht gefunden.", MsgBoxStyle.Exclamation)
            Return
        End If
        daten.Insert_Row(TxtDokumentid.Text, CboMitarbeiter.SelectedValue, TxtBemerkung.Text, Mitarbeiternr)
        daten.sendmail(CboMitarbeiter.SelectedValue, daten.subject, daten.body)
        Me.Close()
    End Sub

    Private Sub BtnSchliessen_Click(sender As Object, e As EventArgs) Handles BtnSchliessen.Click
        Me.Close()
    End Sub
End Class
