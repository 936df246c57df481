' Wraps the database work of the document-permission plugin. Each public method opens its own
' SqlConnection from the global sConnectionstring, runs one stored procedure or query, and closes
' the connection in Finally. Get_data fills dsDaten and keeps its adapter in dadaten, and
' Update_Daten reuses that adapter to write grid edits back, so Get_data must run first. Check_Dok
' leaves the document's mail subject and body in public fields for the caller. Most errors are
' shown in a message box instead of being passed up to the caller.
Imports System.Data.SqlClient
Imports System.Data

Public Class DB
    Public dsDaten As New System.Data.DataSet
    Public dsdaten1 As New System.Data.DataSet
    Public dsdatenma As New System.Data.DataSet
    Public dadaten As SqlDataAdapter

    Public dadatenma As SqlDataAdapter
    Public dadaten1 As SqlDataAdapter
    ''' <summary>
    ''' Holds the last query text set by Get_MA_Daten; Get_data also hands it to its adapter
    ''' constructor before replacing the select command.
    ''' </summary>
    Dim sql As String
    ''' <summary>
    ''' Filled by a successful Check_Dok from the result columns subject and Body.
    ''' </summary>
    Public subject As String
    Public body As String

    ''' <summary>
    ''' Returns False when the procedure's first cell is "NOK", otherwise stores subject and body
    ''' and returns True. On any exception the message is shown and the function falls through to
    ''' its default value False. An empty result also ends this way, because Rows(0) does not exist.
    ''' </summary>
    Public Function Check_Dok(Dokumentid As String) As Boolean
        Dim cmd1 As New SqlCommand    ' Create a command
        Dim conn As New SqlConnection
        ' The adapter starts with an empty query; cmd1 becomes its SelectCommand before Fill.
        Dim da_dok As New SqlClient.SqlDataAdapter("", conn)
        Dim ds_dok As New System.Data.DataSet
        ' Specify that this is a stored procedure
        cmd1.CommandText = "sp_plugin_berechtigung_checkdok"
        cmd1.Parameters.Add("@Dokumentid", SqlDbType.VarChar, 255)

        cmd1.Parameters(0).Value = Dokumentid

        cmd1.CommandType = CommandType.StoredProcedure


        ' Assign the connection to the command object
        cmd1.Connection = conn
        Try
            ' Open the connection
            conn.ConnectionString = sConnectionstring
            conn.Open()

            ' Execute the query 
            da_dok.SelectCommand = cmd1
            da_dok.Fill(ds_dok)

            If ds_dok.Tables(0).Rows(0).Item(0) = "NOK" Then
                Return False
            Else
                subject = ds_dok.Tables(0).Rows(0).Item("subject")
                body = ds_dok.Tables(0).Rows(0).Item("Body")
                Return True
            End If
        Catch MyException As System.Exception

            MsgBox(MyException.Message)
        Finally

            conn.Close()
            da_dok.Dispose()
            ds_dok.Dispose()
            cmd1.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Adds one permission row through the insert procedure. Failures are only shown in a message
    ''' box, so the caller cannot tell whether the row was written.
    ''' </summary>
    Public Sub Insert_Row(Dokumentid As String, Mitarbeiternr As String, bemerkung As String, usernr As Integer)

        Dim cmd1 As New SqlCommand    ' Create a command
        Dim conn As New SqlConnection
        ' Specify that this is a stored procedure
        cmd1.CommandText = "sp_plugin_berechtigung_insertrow"
        cmd1.Parameters.Add("@Dokumentid", SqlDbType.VarChar, 255)
        cmd1.Parameters.Add("@mitarbeiternr", SqlDbType.VarChar, 255)
        cmd1.Parameters.Add("@bemerkung", SqlDbType.VarChar, 255)
        cmd1.Parameters.Add("@usernr", SqlDbType.VarChar, 255)
        cmd1.Parameters(0).Value = Dokumentid

        cmd1.Parameters(1).Value = Mitarbeiternr

        cmd1.Parameters(2).Value = bemerkung

        cmd1.Parameters(3).Value = usernr

        cmd1.CommandType = CommandType.StoredProcedure


        ' Assign the connection to the command object
        cmd1.Connection = conn
        Try
            ' Open the connection
            conn.ConnectionString = sConnectionstring
            conn.Open()

            ' Execute the query 
            cmd1.ExecuteNonQuery()

        Catch MyException As System.Exception

            MsgBox(MyException.Message)
        Finally

            conn.Close()
            cmd1.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' The parameters subject and body shadow the fields of the same name, so the values passed in
    ''' are sent, not those left by Check_Dok.
    ''' </summary>
    Public Sub sendmail(empfaenger As String, subject As String, body As String)

        Dim cmd1 As New SqlCommand    ' Create a command
        Dim conn As New SqlConnection
        ' Specify that this is a stored procedure
        cmd1.CommandText = "sp_plugin_berechtigung_sendmail"
        cmd1.Parameters.Add("@empfaenger", SqlDbType.VarChar, 255)
        cmd1.Parameters.Add("@subject", SqlDbType.VarChar, 255)
        cmd1.Parameters.Add("@body", SqlDbType.VarChar, 255)
        cmd1.Parameters(0).Value = empfaenger

        cmd1.Parameters(1).Value = subject

        cmd1.Parameters(2).Value = body

        cmd1.CommandType = CommandType.StoredProcedure


        ' Assign the connection to the command object
        cmd1.Connection = conn
        Try
            ' Open the connection
            conn.ConnectionString = sConnectionstring
            conn.Open()

            ' Execute the query 
            cmd1.ExecuteNonQuery()

        Catch MyException As System.Exception

            MsgBox(MyException.Message)
        Finally

            conn.Close()
            cmd1.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Hands the editing user's number and the entry key to the delete procedure; FrmData calls it
    ''' to inactivate the selected row.
    ''' </summary>
    Public Sub deleteentry(mutierer As String, eintrag As String)

        Dim cmd1 As New SqlCommand    ' Create a command
        Dim conn As New SqlConnection
        ' Specify that this is a stored procedure
        cmd1.CommandText = "sp_plugin_berechtigung_deleteentry"
        cmd1.Parameters.Add("@mutierer", SqlDbType.VarChar, 255)
        cmd1.Parameters.Add("@eintrag", SqlDbType.VarChar, 255)

        cmd1.Parameters(0).Value = mutierer

        cmd1.Parameters(1).Value = eintrag


        cmd1.CommandType = CommandType.StoredProcedure


        ' Assign the connection to the command object
        cmd1.Connection = conn
        Try
            ' Open the connection
            conn.ConnectionString = sConnectionstring
            conn.Open()

            ' Execute the query 
            cmd1.ExecuteNonQuery()

        Catch MyException As System.Exception

            MsgBox(MyException.Message)
        Finally

            conn.Close()
            cmd1.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Reloads active employees with klassifizierung 1 into table MaData. Mitarbeiter is built as
    ''' name, space, first name, comma and tgnummer, so Muster, Hans and T123 give 'Muster Hans,
    ''' T123'. Fill opens and closes the connection itself, and errors are not caught here.
    ''' </summary>
    Sub Get_MA_Daten()
        dsdatenma.Clear()
        sql = "Select mitarbeiternr, name+' '+vorname+', '+tgnummer as Mitarbeiter from Mitarbeiter where klassifizierung=1 and aktiv=1 order by name, vorname"

        dadatenma = New SqlDataAdapter(sql, sConnectionstring)
        dadatenma.Fill(dsdatenma, "MaData")

    End Sub
    ''' <summary>
    ''' Clears dsDaten and refills table Dokumente with the rows the procedure returns for the
    ''' global Mitarbeiternr. The adapter is kept in dadaten so Update_Daten can write changes back
    ''' through it.
    ''' </summary>
    Sub Get_data()
        Try
            dsDaten.Clear()
            Dim cmd1 As New SqlCommand    ' Create a command
            Dim conn As New SqlConnection
            ' Specify that this is a stored procedure
            cmd1.CommandText = "sp_plugin_berechtigung_getdata"
            cmd1.Parameters.Add("@mitarbeiternr", SqlDbType.VarChar, 255)
            cmd1.Parameters(0).Value = Mitarbeiternr

            cmd1.CommandType = CommandType.StoredProcedure


            ' Assign the connection to the command object
            cmd1.Connection = conn
            Try
                ' Open the connection
                conn.ConnectionString = sConnectionstring
                conn.Open()
                dadaten = New SqlDataAdapter(sql, sConnectionstring)
                dadaten.SelectCommand = cmd1
                dadaten.Fill(dsDaten, "Dokumente")

            Catch MyException As System.Exception

                MsgBox(MyException.Message)
            Finally
                conn.Close()
                cmd1.Dispose()
            End Try
        Catch

        End Try

    End Sub
    ''' <summary>
    ''' The command builder derives insert, update and delete commands from dadaten's select
    ''' command, and Update then writes every added, changed or deleted row of the first table. If
    ''' Get_data never ran, dadaten is Nothing and the error goes to the message box.
    ''' </summary>
    Sub Update_Daten()
        Try
            Dim CB As New SqlClient.SqlCommandBuilder(dadaten)
            dadaten.Update(dsDaten, dsDaten.Tables(0).TableName)
            MsgBox("Änderungen wurden gespeichert")
        Catch ex As Exception
            MsgBox("Felher: " & ex.Message)


        End Try


    End Sub

End Class
