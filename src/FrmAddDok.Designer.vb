<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmAddDok
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LblMitarbeiter = New System.Windows.Forms.Label()
        Me.CboMitarbeiter = New System.Windows.Forms.ComboBox()
        Me.LblDokumentid = New System.Windows.Forms.Label()
        Me.TxtDokumentid = New System.Windows.Forms.TextBox()
        Me.LblBemerkung = New System.Windows.Forms.Label()
        Me.TxtBemerkung = New System.Windows.Forms.TextBox()
        Me.BtnSpeichern = New System.Windows.Forms.Button()
        Me.BtnSchliessen = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LblMitarbeiter
        '
        Me.LblMitarbeiter.Location = New System.Drawing.Point(12, 15)
        Me.LblMitarbeiter.Size = New System.Drawing.Size(90, 20)
        Me.LblMitarbeiter.Text = "Mitarbeiter"
        '
        'CboMitarbeiter
        '
        Me.CboMitarbeiter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CboMitarbeiter.Location = New System.Drawing.Point(108, 12)
        Me.CboMitarbeiter.Size = New System.Drawing.Size(300, 21)
        Me.CboMitarbeiter.TabIndex = 0
        '
        'LblDokumentid
        '
        Me.LblDokumentid.Location = New System.Drawing.Point(12, 45)
        Me.LblDokumentid.Size = New System.Drawing.Size(90, 20)
        Me.LblDokumentid.Text = "Dokument-ID"
        '
        'TxtDokumentid
        '
        Me.TxtDokumentid.Location = New System.Drawing.Point(108, 42)
        Me.TxtDokumentid.Size = New System.Drawing.Size(300, 20)
        Me.TxtDokumentid.TabIndex = 1
        '
        'LblBemerkung
        '
        Me.LblBemerkung.Location = New System.Drawing.Point(12, 75)
        Me.LblBemerkung.Size = New System.Drawing.Size(90, 20)
        Me.LblBemerkung.Text = "Bemerkung"
        '
        'TxtBemerkung
        '
        Me.TxtBemerkung.Location = New System.Drawing.Point(108, 72)
        Me.TxtBemerkung.Size = New System.Drawing.Size(300, 20)
        Me.TxtBemerkung.TabIndex = 2
        '
        'BtnSpeichern
        '
        Me.BtnSpeichern.Location = New System.Drawing.Point(227, 105)
        Me.BtnSpeichern.Size = New System.Drawing.Size(85, 23)
        Me.BtnSpeichern.TabIndex = 3
        Me.BtnSpeichern.Text = "Speichern"
        '
        'BtnSchliessen
        '
        Me.BtnSchliessen.Location = New System.Drawing.Point(323, 105)
        Me.BtnSchliessen.Size = New System.Drawing.Size(85, 23)
        Me.BtnSchliessen.TabIndex = 4
        Me.BtnSchliessen.Text = "Schliessen"
        '
        'FrmAddDok
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(420, 140)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.LblMitarbeiter, Me.CboMitarbeiter, Me.LblDokumentid, Me.TxtDokumentid, Me.LblBemerkung, Me.TxtBemerkung, Me.BtnSpeichern, Me.BtnSchliessen})
        Me.Name = "FrmAddDok"
        Me.Text = "Neuer Eintrag"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LblMitarbeiter As Label
    Friend WithEvents CboMitarbeiter As ComboBox
    Friend WithEvents LblDokumentid As Label
    Friend WithEvents TxtDokumentid As TextBox
    Friend WithEvents LblBemerkung As Label
    Friend WithEvents TxtBemerkung As TextBox
    Friend WithEvents BtnSpeichern As Button
    Friend WithEvents BtnSchliessen As Button
End Class
