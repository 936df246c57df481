' Shows the current user's permission entries in a grid bound to DB.dsDaten, stamps audit columns
' on edits, and saves, adds or inactivates entries through DB. refresh_data reloads the grid after
' each add or delete so that the bound table matches the database.
Imports System.Data.SqlClient
Public Class FrmData
    Dim daten As New DB
    Dim dbco As New DB_Connection
    ''' <summary>
    ''' After each column edit, sets mutiert_am and mutierer on the row. A row whose first column is
    ''' still DBNull counts as new and also gets mandantnr, erstellt_am and aktiv = 1. Columns are
    ''' matched by their lower-cased DataField, and any error is ignored.
    ''' </summary>
    Private Sub C1Daten_AfterColUpdate(sender As Object, e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles C1Daten.AfterColUpdate
        Try
            For zaehler = 0 To C1Daten.Columns.Count - 1
                If LCase(C1Daten.Columns(zaehler).DataField) = "mutiert_am" Then
                    C1Daten.Columns(zaehler).Value = Now
                End If
                If LCase(C1Daten.Columns(zaehler).DataField) = "mutierer" Then
                    C1Daten.Columns(zaehler).Value = Mitarbeiternr

                End If
            Next
            If C1Daten.Columns(0).Value Is DBNull.Value Then
                For zaehler = 0 To C1Daten.Columns.Count - 1
                    If LCase(C1Daten.Columns(zaehler).DataField) = "mandantnr" Then
                        C1Daten.Columns(zaehler).Value = Mitarbeiternr

                    End If
                    If LCase(C1Daten.Columns(zaehler).DataField) = "erstellt_am" Then
                        C1Daten.Columns(zaehler).Value = Now
                    End If

                    If LCase(C1Daten.Columns(zaehler).DataField) = "aktiv" Then
                        C1Daten.Columns(zaehler).Value = 1
                    End If

                Next

            End If
        Catch

        End Try
    End Sub

    Private Sub FrmData_Load(sender As Object, e As EventArgs) Handles Me.Load
        refresh_data()


    End Sub
    Sub refresh_data()
        daten.Get_data()
        Me.C1Daten.DataSource = daten.dsDaten.Tables(0)
        Me.C1Daten.DataMember = daten.dsDaten.Tables(0).TableName
        Try
            ' Shows only rows whose aktiv is true, hides the first column by giving it zero width,
            ' and sizes the other columns to their content; errors in these display steps are
            ' ignored.
            C1Daten.Columns.Item("aktiv").FilterText = True
            C1Daten.Splits(0).DisplayColumns(0).Width = 0

            For zaehler = 1 To C1Daten.Splits(0).DisplayColumns.Count - 1
                C1Daten.Splits(0).DisplayColumns(zaehler).AutoSize()
            Next
        Catch

        End Try
    End Sub

    Private Sub SpeichernToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SpeichernToolStripMenuItem.Click
        daten.Update_Daten()
    End Sub

    Private Sub SchliessenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SchliessenToolStripMenuItem.Click
        Me.Close()
    End Sub


    Private Sub NeuerEintragToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NeuerEintragToolStripMenuItem.Click
        ' The dialog is modal, so the reload runs only after it closes, and the grid then shows
        ' any entry it added.
        Dim FrmAdd As New FrmAddDok
        FrmAdd.ShowDialog()
        refresh_data()
    End Sub

    Private Sub MarkierterEintragInaktivierenToolStripMenuItem_Click(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Moves the current row to the row under the pointer, so a context-menu action acts on the
    ''' clicked row rather than on the one selected before.
    ''' </summary>
    Private Sub C1Daten_MouseDown(sender As Object, e As MouseEventArgs) Handles C1Daten.MouseDown
        C1Daten.Bookmark = C1Daten.RowContaining(e.Y)


        C1Daten.Bookmark = C1Daten.RowBookmark(C1Daten.RowContaining(e.Y))

    End Sub


    Private Sub EintragLöschenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EintragLöschenToolStripMenuItem.Click

        If MsgBox("Eintrag inaktivieren?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then


            Try
                ' Column 0 holds the entry key, which is passed with the current user's number;
                ' the grid reloads afterwards.
                daten.deleteentry(Mitarbeiternr, C1Daten.Columns(0).Value)
                refresh_data()


            Catch MyException As System.Exception

                MsgBox(MyException.Message)
            End Try


        End If
    End Sub


End Class
