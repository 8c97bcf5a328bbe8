' Watches the races whose date range includes the current moment in a local Access database and
' records each race's close and reopen events in a central MySQL table named lucchetti, running
' the classification and registration imports when those events call for it. It also deletes a
' whole race from the society's MySQL database on request, rereads registrations on a timer tick,
' and creates a log folder when logging is switched on. controllo_lucchetto reads the race list
' through xDataBase and then the latest end-of-race event for each race. It compares that event
' with the lucchetti rows keyed by codicelicenza, year and race number. Both database routines
' report failures as a row in the elaborazioni list and pass the same texts to scrivilogerrori.
Partial Public Class principale
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Checks each active race once per call. With no end-of-race event, the imports run. With a
    ''' closed state ("1"), the imports run and a lock row is written only the first time that event
    ''' is seen. With a reopened state ("0"), a lock row is added when the state changes, and the
    ''' imports run on every call.
    ''' </summary>
    Private Sub controllo_lucchetto()
        elaborazione.Text = "Controllo iscrizioni gara in corso..."
        ' The central connection is opened only if at least one race is active, and it is closed
        ' after the Try in every case.
        Dim conn_str_centrale As String = "server=dbserver.example;database=impostazioni;user id=root;password=<DB_PASSWORD>;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        Dim conn_centrale = New MySql.Data.MySqlClient.MySqlConnection(conn_str_centrale)
        Try

            Dim strProvider As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase


            Dim myConn As OleDb.OleDbConnection = New OleDb.OleDbConnection(strProvider)
            Dim sql As String = "Select Anno, Gara, Specialita, Nome_Societa, Denominazione1 "
            sql = sql & "from  Programma  "
            ' Jet date literals are wrapped in # marks, and prepara_data_now supplies their text.
            ' Both bounds are inclusive.
            sql += "where (Data_Inizio <=#" & prepara_data_now(Now) & "# and Data_Fine >= #" & prepara_data_now(Now) & "#) "

            Dim ds As DataSet = New DataSet()
            Dim da As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter()
            Dim cmd As New OleDb.OleDbCommand
            cmd.Connection = myConn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sql
            da.SelectCommand = cmd
            ' Fill opens and closes the Access connection on its own because it is closed here.
            ' The result becomes ds.Tables(0), and the later Fill calls add new named tables
            ' instead of replacing it.
            da.Fill(ds, "programma")
            If ds.Tables(0).Rows.Count > 0 Then
                conn_centrale.Open()
                For i = 0 To ds.Tables(0).Rows.Count - 1

                    ' Reopens the central connection if it was closed during an earlier iteration.
                    If conn_centrale.State = ConnectionState.Closed Then conn_centrale.Open()

                    ' The same OleDb command is reused on the Access connection. Anno is compared
                    ' as quoted text and gara as a number. TOP 1 with OraEvento DESC keeps only
                    ' the latest event, and each race's result goes to its own table, finegara0,
                    ' finegara1 and so on.
                    sql = "select TOP 1 * from programma_finegara where Anno = """ & ds.Tables(0).Rows(i)(0).ToString & """ and gara = " & ds.Tables(0).Rows(i)(1).ToString & " order by OraEvento DESC"
                    cmd.CommandText = sql
                    da.SelectCommand = cmd
                    da.Fill(ds, "finegara" & i.ToString.Trim)
                    ' A race with no end-of-race event yet has its imports rerun on every call.
                    If ds.Tables("finegara" & i.ToString.Trim).Rows.Count = 0 Then
                        importa_classifiche()
                        importa_classifiche_squadra()
                        controlla_iscrizioni()
                    End If

                    If ds.Tables("finegara" & i.ToString.Trim).Rows.Count > 0 Then

                        ' Column 2 of the event holds the state, which is compared as text.
                        If ds.Tables("finegara" & i.ToString.Trim).Rows(0)(2) = "1" Then 'Gara terminata 

                            ' Matching on all five fields means each distinct closure event is
                            ' recorded once. If a race is closed, reopened and closed again, the
                            ' second closure has a new DataOra, so it counts as new.
                            sql = "Select * From lucchetti where CodiceSocieta = @codice 
                        and Anno =  @anno and
                        gara = @gara and DataOra = @dataora and 
                        Tipo = @tipo"

                            Dim da_programma_centrale As New MySql.Data.MySqlClient.MySqlDataAdapter
                            da_programma_centrale.SelectCommand = New MySql.Data.MySqlClient.MySqlCommand(sql, conn_centrale)
                            da_programma_centrale.SelectCommand.Parameters.AddWithValue("@codice", codicelicenza)
                            da_programma_centrale.SelectCommand.Parameters.AddWithValue("@anno", ds.Tables(0).Rows(i)(0).ToString)
                            da_programma_centrale.SelectCommand.Parameters.AddWithValue("@gara", ds.Tables(0).Rows(i)(1).ToString)
                            ' The time is formatted as a MySQL datetime literal so that it
                            ' compares equal to the DataOra stored by the insert below.
                            da_programma_centrale.SelectCommand.Parameters.AddWithValue("@dataora", Format(ds.Tables("finegara" & i.ToString.Trim).Rows(0)(3), "yyyy-MM-dd HH:mm:ss"))
                            da_programma_centrale.SelectCommand.Parameters.AddWithValue("@tipo", ds.Tables("finegara" & i.ToString.Trim).Rows(0)(2))
                            Dim tabella_lucchetti As New DataTable
                            da_programma_centrale.Fill(tabella_lucchetti)
                            ' Runs the imports only the first time this closure is seen. The
                            ' insert comes after them, so if an import throws, the Catch skips the
                            ' insert and the next call tries again.
                            If tabella_lucchetti.Rows.Count <= 0 Then

                                importa_classifiche()
                                importa_classifiche_squadra()
                                controlla_iscrizioni()

                                ' The insert is positional, so it depends on lucchetti's column
                                ' order: code, year, race, type, time, description. The check
                                ' further down reads column 3 as the type for the same reason.
                                sql = "insert into lucchetti values (@codice, @anno , 
                                       @gara , @tipo, @dataora , 
                                       @descrizione)"
                                Dim cmd_insert As New MySql.Data.MySqlClient.MySqlCommand(sql, conn_centrale)
                                cmd_insert.Parameters.AddWithValue("@codice", codicelicenza)
                                cmd_insert.Parameters.AddWithValue("@anno", ds.Tables(0).Rows(i)(0).ToString)
                                cmd_insert.Parameters.AddWithValue("@gara", ds.Tables(0).Rows(i)(1).ToString)
                                cmd_insert.Parameters.AddWithValue("@tipo", ds.Tables("finegara" & i.ToString.Trim).Rows(0)(2))
                                cmd_insert.Parameters.AddWithValue("@dataora", Format(ds.Tables("finegara" & i.ToString.Trim).Rows(0)(3), "yyyy-MM-dd HH:mm:ss"))
                                cmd_insert.Parameters.AddWithValue("@descrizione", ds.Tables("finegara" & i.ToString.Trim).Rows(0)(4).ToString)
                                cmd_insert.ExecuteNonQuery()

                            End If

                        End If

                        ' State "0" is a reopened race. It is checked separately from "1", and an
                        ' event with any other state does nothing.
                        If ds.Tables("finegara" & i.ToString.Trim).Rows(0)(2) = "0" Then 'riaperta


                            ' Only the most recent lock row for this race is read, ordered by
                            ' DataOra.
                            sql = "select * from lucchetti where CodiceSocieta = @codice and Anno =  @anno and
                                    gara = @gara order By DataOra DESC limit 0,1"

                            Dim da_programma_centrale As New MySql.Data.MySqlClient.MySqlDataAdapter
                            da_programma_centrale.SelectCommand = New MySql.Data.MySqlClient.MySqlCommand(sql, conn_centrale)
                            da_programma_centrale.SelectCommand.Parameters.AddWithValue("@codice", codicelicenza)
                            da_programma_centrale.SelectCommand.Parameters.AddWithValue("@anno", ds.Tables(0).Rows(i)(0).ToString)
                            da_programma_centrale.SelectCommand.Parameters.AddWithValue("@gara", ds.Tables(0).Rows(i)(1).ToString)
                            Dim tabella_lucchetti As New DataTable
                            da_programma_centrale.Fill(tabella_lucchetti)
                            ' With no lock history, the reopen is recorded as the first row.
                            If tabella_lucchetti.Rows.Count = 0 Then

                                sql = "insert into lucchetti values (@codice, @anno , 
                                       @gara , @tipo, @dataora , 
                                       @descrizione)"
                                Dim cmd_insert As New MySql.Data.MySqlClient.MySqlCommand(sql, conn_centrale)
                                cmd_insert.Parameters.AddWithValue("@codice", codicelicenza)
                                cmd_insert.Parameters.AddWithValue("@anno", ds.Tables(0).Rows(i)(0).ToString)
                                cmd_insert.Parameters.AddWithValue("@gara", ds.Tables(0).Rows(i)(1).ToString)
                                cmd_insert.Parameters.AddWithValue("@tipo", ds.Tables("finegara" & i.ToString.Trim).Rows(0)(2))
                                cmd_insert.Parameters.AddWithValue("@dataora", Format(ds.Tables("finegara" & i.ToString.Trim).Rows(0)(3), "yyyy-MM-dd HH:mm:ss"))
                                cmd_insert.Parameters.AddWithValue("@descrizione", ds.Tables("finegara" & i.ToString.Trim).Rows(0)(4).ToString)
                                cmd_insert.ExecuteNonQuery()

                            Else

                                ' A row is added only when the state changes. For example, if the
                                ' last lock row has type "1" and the event says "0", a "0" row is
                                ' inserted. On the next call both are "0" and nothing is added.
                                If tabella_lucchetti.Rows(0)(3).ToString.Trim <> ds.Tables("finegara" & i.ToString.Trim).Rows(0)(2) Then
                                    sql = "insert into lucchetti values (@codice, @anno , 
                                       @gara , @tipo, @dataora , 
                                       @descrizione)"
                                    Dim cmd_insert As New MySql.Data.MySqlClient.MySqlCommand(sql, conn_centrale)
                                    cmd_insert.Parameters.AddWithValue("@codice", codicelicenza)
                                    cmd_insert.Parameters.AddWithValue("@anno", ds.Tables(0).Rows(i)(0).ToString)
                                    cmd_insert.Parameters.AddWithValue("@gara", ds.Tables(0).Rows(i)(1).ToString)
                                    cmd_insert.Parameters.AddWithValue("@tipo", ds.Tables("finegara" & i.ToString.Trim).Rows(0)(2))
                                    cmd_insert.Parameters.AddWithValue("@dataora", Format(ds.Tables("finegara" & i.ToString.Trim).Rows(0)(3), "yyyy-MM-dd HH:mm:ss"))
                                    cmd_insert.Parameters.AddWithValue("@descrizione", ds.Tables("finegara" & i.ToString.Trim).Rows(0)(4).ToString)
                                    cmd_insert.ExecuteNonQuery()
                                End If

                            End If

                            ' These run on every call while the race stays reopened, whether or
                            ' not a row was inserted.
                            importa_classifiche()
                            importa_classifiche_squadra()
                            controlla_iscrizioni()

                        End If

                    End If

                Next
            End If
            ' This is reached only on success. The adapter has already closed the Access
            ' connection after each Fill.
            myConn.Close()

        Catch ex As Exception
            ' Builds a four-column row: operation, time, phase, and the message prefixed with
            ' ERROR.
            Dim item As New ListViewItem

            item.Text = "Chiusura gara"
            item.SubItems.Add(Now().ToString)
            item.SubItems.Add("Controllo")
            item.SubItems.Add("ERROR" & " - " & ex.Message)

            elaborazioni.Items.Add(item)
            ' Reads the four texts back from the row just added and passes them to the error log.
            scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems.Item(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems.Item(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems.Item(3).Text)

        End Try
        ' Runs after both the normal path and the Catch, so the central connection is never left
        ' open.
        If conn_centrale.State = ConnectionState.Open Then conn_centrale.Close()

    End Sub

    ''' <summary>
    ''' Each tick rereads the registrations through leggi_iscrizioni.
    ''' </summary>
    Private Sub timerisrizioni_Tick(sender As Object, e As EventArgs) Handles timerisrizioni.Tick
        leggi_iscrizioni()
    End Sub

    ''' <summary>
    ''' After a warning, stops the five live timers, asks for the race year and number, and after
    ''' confirmation deletes that race from every listed table of the society's database. It then
    ''' mails a notice. Every exit path turns the timers back on.
    ''' </summary>
    Private Sub Button7_Click(sender As Object, e As EventArgs)

        MsgBox("ATTENZIONE. IL LIVE VERRA STOPPATO PER PERMETTERE LA CANCELLAZIONE DELLA GARA")
        Dim conn_locale As MySql.Data.MySqlClient.MySqlConnection = Nothing
        Try
            ' With the timers off, their handlers cannot run while the input dialogs are open or
            ' the deletes are in progress.
            temporizzatore.Enabled = False

            timerclassifiche.Enabled = False
            timerprogrammaiscrizioni.Enabled = False
            timerfast.Enabled = False
            timerisrizioni.Enabled = False

            ' Pressing Cancel returns an empty string, which IsNumeric rejects, so cancelling
            ' either box ends up in the "wrong values" branch.
            Dim anno As String = InputBox("Inserire l'anno gara", "ANNO GARA")
            Dim gara As String = InputBox("Inserire numero gara", "NUMERO GARA")
            If (Not IsNumeric(anno)) Or (Not IsNumeric(gara)) Then
                MsgBox("Valori inseriti errati")
                temporizzatore.Enabled = True

                timerclassifiche.Enabled = True
                timerprogrammaiscrizioni.Enabled = True
                timerfast.Enabled = True
                timerisrizioni.Enabled = True
                Exit Sub
            End If

            ' Choosing No turns the timers back on, as the success path does.
            If MsgBox("ATTENZIONE - PROCESSO IRREVERSIBILE! Sei sicuro di voler continuare? Anno Gara: " & anno & ", Numero Gara: " & gara, MsgBoxStyle.YesNo, "ATTENZIONE") = MsgBoxResult.Yes Then

                ' The database name is the society's licence code, so only that society's data is
                ' touched.
                Dim conn_str_locale As String = "server=dbserver.example;database=" & generale.codicelicenza & ";user id=root;password=<DB_PASSWORD>;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
                conn_locale = New MySql.Data.MySqlClient.MySqlConnection(conn_str_locale)

                conn_locale.Open()
                Dim sql As String = ""


                ' The deletes run in one transaction, which the Catch rolls back by closing the
                ' connection; it also turns the timers back on.
                Dim transazione = conn_locale.BeginTransaction()
                ' Each delete removes every row with this year and race number. Tables with no
                ' such rows are simply unaffected.
                sql = "delete from classificasquadraserie where anno =  @anno and Gara = @gara"
                Dim cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, conn_locale)
                cmd.Parameters.AddWithValue("@anno", anno)
                cmd.Parameters.AddWithValue("@gara", gara)
                cmd.ExecuteNonQuery()

                sql = "delete from classificheriga where anno = @anno and Gara = @gara"
                cmd = New MySql.Data.MySqlClient.MySqlCommand(sql, conn_locale)
                cmd.Parameters.AddWithValue("@anno", anno)
                cmd.Parameters.AddWithValue("@gara", gara)
                cmd.ExecuteNonQuery()

                sql = "delete from classificherigasquadra where anno = @anno and Gara = @gara"
                cmd = New MySql.Data.MySqlClient.MySqlCommand(sql, conn_locale)
                cmd.Parameters.AddWithValue("@anno", anno)
                cmd.Parameters.AddWithValue("@gara", gara)
                cmd.ExecuteNonQuery()

                sql = "delete from classifichetestata where anno = @anno and Gara = @gara"
                cmd = New MySql.Data.MySqlClient.MySqlCommand(sql, conn_locale)
                cmd.Parameters.AddWithValue("@anno", anno)
                cmd.Parameters.AddWithValue("@gara", gara)
                cmd.ExecuteNonQuery()

                sql = "delete from classifichetestatasquadra where anno = @anno and Gara = @gara"
                cmd = New MySql.Data.MySqlClient.MySqlCommand(sql, conn_locale)
                cmd.Parameters.AddWithValue("@anno", anno)
                cmd.Parameters.AddWithValue("@gara", gara)
                cmd.ExecuteNonQuery()

                sql = "delete from gruppiclassifiche where anno = @anno and Gara = @gara"
                cmd = New MySql.Data.MySqlClient.MySqlCommand(sql, conn_locale)
                cmd.Parameters.AddWithValue("@anno", anno)
                cmd.Parameters.AddWithValue("@gara", gara)
                cmd.ExecuteNonQuery()

                sql = "delete from gruppiclassificheriga where anno = @anno and Gara = @gara"
                cmd = New MySql.Data.MySqlClient.MySqlCommand(sql, conn_locale)
                cmd.Parameters.AddWithValue("@anno", anno)
                cmd.Parameters.AddWithValue("@gara", gara)
                cmd.ExecuteNonQuery()

                sql = "delete from gruppiclassifichesquadra where anno = @anno and Gara = @gara"
                cmd = New MySql.Data.MySqlClient.MySqlCommand(sql, conn_locale)
                cmd.Parameters.AddWithValue("@anno", anno)
                cmd.Parameters.AddWithValue("@gara", gara)
                cmd.ExecuteNonQuery()

                sql = "delete from gruppiclassifichesquadrariga where anno = @anno and Gara = @gara"
                cmd = New MySql.Data.MySqlClient.MySqlCommand(sql, conn_locale)
                cmd.Parameters.AddWithValue("@anno", anno)
                cmd.Parameters.AddWithValue("@gara", gara)
                cmd.ExecuteNonQuery()

                sql = "delete from iscrizioni where anno = @anno and Gara = @gara"
                cmd = New MySql.Data.MySqlClient.MySqlCommand(sql, conn_locale)
                cmd.Parameters.AddWithValue("@anno", anno)
                cmd.Parameters.AddWithValue("@gara", gara)
                cmd.ExecuteNonQuery()

                sql = "delete from iscrizioniclassspec where anno = @anno and Gara = @gara"
                cmd = New MySql.Data.MySqlClient.MySqlCommand(sql, conn_locale)
                cmd.Parameters.AddWithValue("@anno", anno)
                cmd.Parameters.AddWithValue("@gara", gara)
                cmd.ExecuteNonQuery()

                sql = "delete from premi where anno = @anno and Gara = @gara"
                cmd = New MySql.Data.MySqlClient.MySqlCommand(sql, conn_locale)
                cmd.Parameters.AddWithValue("@anno", anno)
                cmd.Parameters.AddWithValue("@gara", gara)
                cmd.ExecuteNonQuery()

                sql = "delete from programma where anno = @anno and Gara = @gara"
                cmd = New MySql.Data.MySqlClient.MySqlCommand(sql, conn_locale)
                cmd.Parameters.AddWithValue("@anno", anno)
                cmd.Parameters.AddWithValue("@gara", gara)
                cmd.ExecuteNonQuery()

                sql = "delete from righecampo where anno = @anno and Gara = @gara"
                cmd = New MySql.Data.MySqlClient.MySqlCommand(sql, conn_locale)
                cmd.Parameters.AddWithValue("@anno", anno)
                cmd.Parameters.AddWithValue("@gara", gara)
                cmd.ExecuteNonQuery()

                ' The multi-table delete removes results rows and their headers together. Only
                ' pairs joined by Progressivo are removed, and the join takes the year and race
                ' filter from the columns it sees.
                sql = "delete risultatiriga, risultatitestata from risultatiriga INNER JOIN
                  risultatitestata ON risultatiriga.Progressivo = risultatitestata.Progressivo where anno = @anno and Gara = @gara"
                cmd = New MySql.Data.MySqlClient.MySqlCommand(sql, conn_locale)
                cmd.Parameters.AddWithValue("@anno", anno)
                cmd.Parameters.AddWithValue("@gara", gara)
                cmd.ExecuteNonQuery()

                ' The commit happens only after every delete succeeded. An exception before this
                ' point leaves the transaction uncommitted.
                transazione.Commit()
                conn_locale.Close()
                MsgBox("Cancellazione effettuata!")
                temporizzatore.Enabled = True

                timerclassifiche.Enabled = True
                timerprogrammaiscrizioni.Enabled = True
                timerfast.Enabled = True
                timerisrizioni.Enabled = True

                ' The mail is sent after the commit and after the timers restart. If sending
                ' fails, the Catch logs a Cancellazione Gara error even though the deletion is
                ' already stored.
                Dim miaemail As New System.Net.Mail.SmtpClient
                miaemail.UseDefaultCredentials = True
                miaemail.Credentials = New System.Net.NetworkCredential("info@mailer.example", "<SMTP_PASSWORD>")
                miaemail.Port = 587
                miaemail.EnableSsl = True
                miaemail.Host = "smtps.aruba.it"
                miaemail.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network

                Dim putonemail As System.Net.Mail.MailMessage

                putonemail = New System.Net.Mail.MailMessage

                putonemail.From = New System.Net.Mail.MailAddress("info@mailer.example")
                putonemail.To.Add("utente1@mailer.example")
                putonemail.To.Add("utente2@mailer.example")
                putonemail.To.Add("utente3@mailer.example")
                putonemail.Subject = "Cancellazione gara da GestGare Live Results - Codice Societa " + generale.codicelicenza

                putonemail.IsBodyHtml = True
                ' The HTML body repeats the year, race number and society code entered above.
                putonemail.Body = "<body><p><h4>Cancellata Gara Anno " + anno + ", Numero Gara: " + gara + ", Società:" + generale.codicelicenza + "</h4><br>Cordiali saluti.<br>mailer.example</body>"
                miaemail.Send(putonemail)
                putonemail.Dispose()
                miaemail.Dispose()

            Else
                temporizzatore.Enabled = True

                timerclassifiche.Enabled = True
                timerprogrammaiscrizioni.Enabled = True
                timerfast.Enabled = True
                timerisrizioni.Enabled = True
            End If

        Catch ex As Exception
            Dim item As New ListViewItem

            item.Text = "Cancellazione Gara"
            item.SubItems.Add(Now().ToString)
            item.SubItems.Add("Controllo")
            item.SubItems.Add("ERROR" & " - " & ex.Message)

            elaborazioni.Items.Add(item)
            scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems.Item(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems.Item(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems.Item(3).Text)
            ' conn_locale is still Nothing if the failure happened before the connection was
            ' created.
            If conn_locale IsNot Nothing Then conn_locale.Close()
            temporizzatore.Enabled = True

            timerclassifiche.Enabled = True
            timerprogrammaiscrizioni.Enabled = True
            timerfast.Enabled = True
            timerisrizioni.Enabled = True
        End Try
    End Sub

    Private Sub attivalog_CheckedChanged(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' When the box is checked, ensures the log folder exists under the application's start path.
    ''' Unchecking it leaves any existing folder in place.
    ''' </summary>
    Private Sub attivalog_Click(sender As Object, e As EventArgs)
        If attivalog.Checked = True Then
            If Not System.IO.Directory.Exists(Application.StartupPath & "/LogElvanix") Then
                System.IO.Directory.CreateDirectory(Application.StartupPath & "/LogElvanix")
            End If
        End If
    End Sub
End Class
