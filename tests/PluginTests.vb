Imports PluginContracts
Imports Plugin_Dokument_Berechtigung

' Runs against the SQL Server stand-in that run.sh starts on 127.0.0.1,1433.
Public Class PluginTests
    ''' <summary>
    ''' The string the host falls back to when given none, so the tests reach the same server as the
    ''' host.
    ''' </summary>
    Const Connection = "Data Source=127.0.0.1,1433;User ID=sa;Password=sa"

    ' Runs a batch through the stand-in and returns its result.
    Private Shared Function Query(sql As String) As DataTable
        Dim table As New DataTable
        Using adapter As New SqlDataAdapter(sql, Connection)
            adapter.Fill(table)
        End Using
        Return table
    End Function

    ' A new employee as the user, with a document and two active entries and an inactive one.
    Private Shared Function NewUser() As Integer
        ' The PostgreSQL batch passes through unchanged: for employee 42 it adds document DOK-42
        ' and three entries with mandantnr 42, and returns 42; a fresh employee per call keeps
        ' each test's entries apart.
        Return Query("WITH m AS (INSERT INTO Mitarbeiter (name, vorname, tgnummer) VALUES ('Test', 'Tina', 'TG') RETURNING mitarbeiternr),
            d AS (INSERT INTO Dokument SELECT 'DOK-' || mitarbeiternr, 'Testdokument' FROM m),
            b AS (INSERT INTO Berechtigung (dokumentid, mitarbeiternr, bemerkung, mandantnr, aktiv)
                  SELECT 'DOK-' || mitarbeiternr, mitarbeiternr, x.bemerkung, mitarbeiternr, x.aktiv FROM m, (VALUES ('eins', true), ('zwei', true), ('alt', false)) x (bemerkung, aktiv))
            SELECT mitarbeiternr FROM m").Rows(0)(0)
    End Function

    ' Opens the plug-in as the host does.
    Private Shared Function Open(user As Integer) As FrmData
        Dim host As New Form With {.IsMdiContainer = True}
        Dim plugin As IPlugin = New DokumentBerechtigungPlugin
        plugin.Show(user, Connection, host)
        host.Show()
        Dim form = DirectCast(host.MdiChildren(0), FrmData)
        Assert.Equal(plugin.Name, form.Text)
        Return form
    End Function

    Private Shared Function Shown(form As FrmData, column As String) As String()
        ' Leaves out the grid's new-row line, so only rows the grid shows from the table are
        ' counted, in display order.
        Return (From row As DataGridViewRow In DirectCast(form.C1Daten, DataGridView).Rows Where Not row.IsNewRow Select CStr(row.Cells(column).Value)).ToArray()
    End Function

    <Fact>
    Sub Show_ListsTheUsersActiveEntries()
        Dim form = Open(NewUser())
        Assert.Equal({"eins", "zwei"}, Shown(form, "bemerkung"))
        ' Width 0 means the first column is hidden.
        Assert.Equal(0, form.C1Daten.Splits(0).DisplayColumns(0).Width)
        form.MdiParent.Close()
    End Sub

    <Fact>
    Sub CellEdit_StampsTheRow()
        Dim user = NewUser()
        Dim grid As DataGridView = Open(user).C1Daten
        Edit(grid, 1, "geändert")
        Dim row = DirectCast(grid.Rows(1).DataBoundItem, DataRowView)
        ' Row 1 is zwei: editing a stored row stamps mutierer and mutiert_am and leaves
        ' erstellt_am as the insert left it, null.
        Assert.Equal({"geändert", user, DBNull.Value}, {row("bemerkung"), row("mutierer"), row("erstellt_am")})
        Assert.IsType(Of Date)(row("mutiert_am"))
        ' Typing into the new-row line adds a row, stamped with the user as mutierer and
        ' mandantnr, aktiv True and an erstellt_am date.
        Edit(grid, grid.NewRowIndex, "neu")
        row = DirectCast(grid.CurrentRow.DataBoundItem, DataRowView)
        Assert.Equal({"neu", user, user, True}, {row("bemerkung"), row("mutierer"), row("mandantnr"), row("aktiv")})
        Assert.IsType(Of Date)(row("erstellt_am"))
        grid.FindForm().MdiParent.Close()
    End Sub

    ' Types the text into the bemerkung cell of that row, as a user does.
    Private Shared Sub Edit(grid As DataGridView, row As Integer, text As String)
        ' Editing through BeginEdit keeps the cell in edit mode as its value changes, which the
        ' grid requires before it raises AfterColUpdate.
        grid.CurrentCell = grid.Rows(row).Cells("bemerkung")
        grid.BeginEdit(True)
        grid.EditingControl.Text = text
        grid.EndEdit()
    End Sub

    <Fact>
    Sub RightClickThenEintragLoeschen_InactivatesThatRow()
        Dim user = NewUser()
        Dim form = Open(user)
        Dim grid As DataGridView = form.C1Daten
        ' x 60 and 2 pixels below the top of row 1 put the click inside row 1, the zwei entry.
        Dim rightClick As New MouseEventArgs(MouseButtons.Right, 1, 60, grid.GetRowDisplayRectangle(1, False).Top + 2, 0)
        ' OnMouseDown is protected, so it is called by reflection; the call still dispatches to
        ' the grid's override.
        GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(grid, {rightClick})
        Assert.Equal(1, Click(form.EintragLöschenToolStripMenuItem))
        Assert.Equal({"eins"}, Shown(form, "bemerkung"))
        ' Select searches all rows of the table, including those the grid no longer shows.
        Dim zwei = DirectCast(grid.DataSource, DataTable).Select("bemerkung = 'zwei'")(0)
        Assert.Equal({False, user}, {zwei("aktiv"), zwei("mutierer")})
        ' A row typed into the grid is not stored and has no entry id: that failure is shown too.
        Edit(grid, grid.NewRowIndex, "neu")
        Assert.Equal(2, Click(form.EintragLöschenToolStripMenuItem))
        form.MdiParent.Close()
    End Sub

    <Fact>
    Sub Schliessen_ClosesTheWindow()
        Dim form = Open(NewUser())
        Dim host = form.MdiParent
        form.SchliessenToolStripMenuItem.PerformClick()
        Assert.True(form.IsDisposed)
        host.Close()
    End Sub

    <Fact>
    Sub NeuerEintrag_StoresTheEntryAndQueuesItsMail()
        Dim user = NewUser()
        Dim form = Open(user)
        ' No message box means the save went through; DOK-<user> exists because NewUser created
        ' it.
        Assert.Equal(0, Click(form.NeuerEintragToolStripMenuItem, "DOK-" & user))
        Assert.Equal({"eins", "zwei", "neu"}, Shown(form, "bemerkung"))
        Dim mail = Query("SELECT empfaenger, subject FROM Mailqueue ORDER BY mailnr DESC LIMIT 1").Rows(0)
        Assert.Equal({user, "Berechtigung für Dokument DOK-" & user}, {mail(0), mail(1)})
        form.MdiParent.Close()
    End Sub

    <Fact>
    Sub NeuerEintrag_RefusesAnUnknownDocument()
        Dim form = Open(NewUser())
        ' The queue size before the click; an unchanged count afterwards shows that no mail was
        ' queued.
        Dim mails = Query("SELECT count(*) FROM Mailqueue").Rows(0)(0)
        ' The one box is the not-found message; the dialog stays open and Click closes it.
        Assert.Equal(1, Click(form.NeuerEintragToolStripMenuItem, "UNBEKANNT"))
        Assert.Equal({"eins", "zwei"}, Shown(form, "bemerkung"))
        Assert.Equal(mails, Query("SELECT count(*) FROM Mailqueue").Rows(0)(0))
        form.MdiParent.Close()
    End Sub

    ' Clicks the menu item; in the dialog that Neuer Eintrag opens, picks the user as the employee,
    ' enters the document id and saves. Answers each message box that comes up with Yes, and closes
    ' the dialog if the save left it open; returns how many message boxes there were.
    Private Shared Function Click(item As ToolStripMenuItem, Optional dokumentid As String = Nothing) As Integer
        Dim boxes = 0
        ' A Windows Forms timer ticks on the UI thread, so its handler runs only while
        ' PerformClick below waits in the modal loop of the dialog or a message box.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                ' A message box is recognised by its form class being nested in MessageBox.
                Dim box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(open) open.GetType().DeclaringType Is GetType(MessageBox))
                Dim dialog = Application.OpenForms.OfType(Of FrmAddDok).FirstOrDefault()
                If box IsNot Nothing Then
                    boxes += 1
                    box.DialogResult = DialogResult.Yes
                ElseIf dialog IsNot Nothing AndAlso dialog.Tag IsNot Nothing Then
                    ' A Tag shows the dialog was already filled and saved, so if it is still open
                    ' the save was refused and left it open.
                    dialog.Close()
                ElseIf dialog IsNot Nothing Then
                    dialog.Tag = dokumentid
                    dialog.CboMitarbeiter.SelectedValue = Mitarbeiternr
                    dialog.TxtDokumentid.Text = dokumentid
                    dialog.TxtBemerkung.Text = "neu"
                    ' Posted rather than called, so this tick returns before the save runs and its
                    ' message box, if any, comes up.
                    dialog.BeginInvoke(New Action(AddressOf dialog.BtnSpeichern.PerformClick))
                End If
            End Sub
        timer.Start()
        item.PerformClick()
        timer.Dispose()
        Return boxes
    End Function
End Class
