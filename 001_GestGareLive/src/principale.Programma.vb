Imports MySql.Data.MySqlClient

Partial Public Class principale
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Copies the race programme for the date window from the local Access database into the remote
    ''' MySQL tables programma, RigheCampo and programmaglobale. It then upserts a general
    ''' individual classification group for every race running today, and last refreshes the
    ''' schedule display. Every remote write is an insert with ON DUPLICATE KEY UPDATE, so running
    ''' the import again over the same programmes rewrites their rows instead of failing on the key.
    ''' </summary>
    Private Sub leggi_aggiorna_programma()
        elaborazione.Text = "Importazione programma di gara in corso..."
        ' DoEvents lets the form repaint the status label before the long synchronous work below
        ' blocks the UI thread.
        Application.DoEvents()


        Dim xconn2 As MySqlConnection
        Dim stringaconnessione As String
        ' The remote schema is chosen by generale.codicelicenza, so each licence writes into its
        ' own database. Pooling is off, so every Open below creates a new physical connection.
        stringaconnessione = "server=remote-db.example;database=" & generale.codicelicenza & ";user id=root;password=YOUR_DB_PASSWORD;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        xconn2 = New MySqlConnection(stringaconnessione)

        Dim xconn2impo As MySqlConnection
        Dim stringaconnessioneimpo As String
        ' This second connection points at the shared impostazioni schema and is used only for the
        ' programmaglobale rows, which carry the licence code as part of their key.
        stringaconnessioneimpo = "server=remote-db.example;database=" & "impostazioni" & ";user id=root;password=YOUR_DB_PASSWORD;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        xconn2impo = New MySqlConnection(stringaconnessioneimpo)

        Dim xsql As String
        Try

            Dim xStringaConnessione As String
            ' The Jet OLE DB provider reads the local file named by xDataBase.
            ' OleDbDataAdapter.Fill opens and closes this connection by itself when it finds it
            ' closed, which is why it is never opened explicitly in this method.
            xStringaConnessione = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
            Dim data As DateTime = Now
            Dim xConnessione As New OleDb.OleDbConnection(xStringaConnessione)

            'preparo lettura dati

            xsql = "Select Anno, Gara, Denominazione1, Denominazione2, Tipo_Competizione, TabSpecialita.Descrizione, "
            xsql = xsql & "Specialita, Nome_Societa, Localita, Provincia, Data_Inizio, Data_Fine, CampoAN, "
            xsql = xsql & "Gara_Scorrere, N_Campi, Campo1, Campo2, Campo3, Campo4, Campo5, Campo6, Campo7, Campo8, Campo9, Campo10,Campo11,Campo12, Campo13, 
                    Campo14, Campo15, Campo16, N_Serie_1, N_Serie_2, N_Serie_3, CodiceEvento,DoppiettoPC "
            xsql = xsql & "from TabSpecialita, Programma  "
            ' The rows are read back by position, so the select list fixes the indexes used below:
            ' 0 Anno, 1 Gara, 5 TabSpecialita.Descrizione, 10 and 11 the dates, 13 Gara_Scorrere,
            ' 14 N_Campi, 15 to 30 Campo1 to Campo16, 31 to 33 N_Serie_1 to 3. Reordering the list
            ' shifts all of them. The # marks build Jet date literals, keeping programmes whose
            ' Data_Inizio lies between datameno2 and data2.
            xsql = xsql & "where Codice = Specialita and (Data_Inizio >=#" & generale.prepara_data_now(datameno2) & "# and Data_Inizio <= #" & generale.prepara_data_now(data2) & "#) "

            Dim ds1 As New DataSet
            Dim da1 As New OleDb.OleDbDataAdapter
            Dim comandosql As New OleDb.OleDbCommand
            comandosql.Connection = xConnessione
            comandosql.CommandType = CommandType.Text
            comandosql.CommandText = xsql
            da1.SelectCommand = comandosql
            da1.Fill(ds1, "programma")
            If ds1.Tables(0).Rows.Count > 0 Then

                ' Both MySQL connections are opened only when at least one local programme row
                ' exists.
                xconn2.Open()
                xconn2impo.Open()

                ' The one-row read serves only to get the remote column names in table order. The
                ' insert column list is built from them, so the value list assembled per row must
                ' match that order and count exactly: 13 copied columns, Gara_Scorrere, three
                ' schedule values, N_Campi, the series total and DoppiettoPC, 20 in all.
                xsql = "Select * from programma limit 0,1"
                Dim XDAstruttura As New MySqlDataAdapter(xsql, xconn2)
                Dim DTstruttura As New DataTable
                XDAstruttura.Fill(DTstruttura)
                Dim xcampi As String
                xcampi = "Insert into Programma ( "
                For f As Integer = 0 To DTstruttura.Columns.Count - 1
                    ' With remote columns A, B and C this yields "Insert into Programma ( A ,B ,C
                    ' )". IIf puts the closing bracket after the last name only.
                    xcampi = xcampi + DTstruttura.Columns(f).ColumnName + IIf(f <> DTstruttura.Columns.Count - 1, " ,", " )")
                Next
                xcampi = xcampi & "VALUES ("
                For t As Integer = 0 To ds1.Tables(0).Rows.Count - 1
                    ' State 0 is ConnectionState.Closed. A connection found closed at the start of
                    ' a row is reopened before that row is written.
                    If xconn2.State = 0 Then
                        xconn2.Open()
                    End If
                    If xconn2impo.State = 0 Then
                        xconn2impo.Open()
                    End If
                    ' Each row has its own Try, so a failing programme is logged and the loop goes
                    ' on with the next one instead of ending the import.
                    Try
                        Dim xnp As Long
                        xnp = 0
                        ' xnp adds up N_Serie_1 to N_Serie_3, skipping fields whose text is blank,
                        ' as a null field is: 4, blank and 2 give 6. The sum becomes the value of
                        ' remote column 18.
                        If ds1.Tables(0).Rows(t)(31).ToString <> "" Then
                            xnp = ds1.Tables(0).Rows(t)(31)
                        End If
                        If ds1.Tables(0).Rows(t)(32).ToString <> "" Then
                            xnp = xnp + ds1.Tables(0).Rows(t)(32)
                        End If
                        If ds1.Tables(0).Rows(t)(33).ToString <> "" Then
                            xnp = xnp + ds1.Tables(0).Rows(t)(33)
                        End If
                        Dim xSetvalomod2 As String
                        xSetvalomod2 = ""
                        xsql = ""
                        ' Source columns 0 to 12 map one to one onto the first 13 remote columns,
                        ' skipping none. Columns 10 and 11, the start and end dates, go through
                        ' generale.convertidata. Column 5, the speciality description, is cut to
                        ' its first 20 characters, and all other text goes through
                        ' generale.prepara_sql. Each value is written twice: once into the VALUES
                        ' list and once as "column = value" for the update clause.
                        For j As Integer = 0 To 12
                            If Not j = 10 And Not j = 11 Then

                                xsql = xsql + " '" & generale.prepara_sql(IIf(j <> 5, ds1.Tables(0).Rows(t)(j).ToString, Microsoft.VisualBasic.Left(ds1.Tables(0).Rows(t)(j).ToString, 20))) & "' , "
                                xSetvalomod2 = xSetvalomod2 + " " + DTstruttura.Columns(j).ColumnName + " = '" & generale.prepara_sql(IIf(j <> 5, ds1.Tables(0).Rows(t)(j).ToString, Microsoft.VisualBasic.Left(ds1.Tables(0).Rows(t)(j).ToString, 20))) & "' , "

                            Else
                                xsql = xsql + " '" & generale.convertidata(ds1.Tables(0).Rows(t)(j).ToString) & "' , "

                                xSetvalomod2 = xSetvalomod2 + " " + DTstruttura.Columns(j).ColumnName + " = '" & generale.convertidata(ds1.Tables(0).Rows(t)(j).ToString) & "' , "
                            End If
                        Next
                        ' Gara_Scorrere (source column 13) is passed through generale.garascorrere
                        ' before landing in remote column 13.
                        xsql = xsql + " '" & generale.garascorrere(ds1.Tables(0).Rows(t)(13).ToString) & "' , "
                        xSetvalomod2 = xSetvalomod2 + " " + DTstruttura.Columns(13).ColumnName + " = '" & generale.garascorrere(ds1.Tables(0).Rows(t)(13).ToString) & "' , "


                        'orari gara

                        For i As Integer = 1 To 3
                            ' Remote columns 14 to 16 get the three results of
                            ' leggi_orari_programma for this Anno and Gara with index 1, 2 and 3.
                            ' Each result is requested twice, once for each clause.
                            xsql = xsql + " '" & leggi_orari_programma(ds1.Tables(0).Rows(t)(0).ToString, ds1.Tables(0).Rows(t)(1).ToString, i.ToString) & "' , "

                            xSetvalomod2 = xSetvalomod2 + " " + DTstruttura.Columns(13 + i).ColumnName + " = '" & leggi_orari_programma(ds1.Tables(0).Rows(t)(0).ToString, ds1.Tables(0).Rows(t)(1).ToString, i.ToString) & "' , "

                        Next


                        ' The loop runs a single time, copying source column 14 (N_Campi) into
                        ' remote column 17 for both clauses.
                        For i As Integer = 14 To 14
                            xsql = xsql + " '" & generale.prepara_sql(ds1.Tables(0).Rows(t)(i).ToString) & "' , "
                            xSetvalomod2 = xSetvalomod2 + " " + DTstruttura.Columns(17).ColumnName + " = '" & generale.prepara_sql(ds1.Tables(0).Rows(t)(i).ToString) & "' , "

                        Next
                        ' The last two values are xnp and DoppiettoPC, written without quotes,
                        ' with a null DoppiettoPC sent as 0. The update clause ends at column 18,
                        ' so a programme already present remotely keeps its stored DoppiettoPC.
                        xsql = xsql + " " + xnp.ToString + ", " + IIf(IsDBNull(ds1.Tables(0).Rows(t).Item("DoppiettoPC")), "0", ds1.Tables(0).Rows(t).Item("DoppiettoPC").ToString) + " )"
                        xSetvalomod2 = xSetvalomod2 + " " + DTstruttura.Columns(18).ColumnName + " = '" & xnp.ToString & "'"
                        ' The column list is only prefixed now, because the value list had to be
                        ' built first from the per-column rules above.
                        xsql = xcampi + xsql

                        xsql = xsql + " ON DUPLICATE KEY UPDATE " + xSetvalomod2
                        Dim mySqlComm2 As New MySqlCommand(xsql, xconn2)
                        mySqlComm2.ExecuteNonQuery()
                        mySqlComm2 = Nothing


                        ' Campo1 to Campo16 sit at source columns 15 to 30 (i + 14) and are stored
                        ' as field numbers 1 to 16. A field whose text is "0" is skipped. A null
                        ' field reads as "" and is still written, with an empty value.
                        For i As Integer = 1 To 16
                            If ds1.Tables(0).Rows(t)(i + 14).ToString <> "0" Then
                                xsql = "Insert Into RigheCampo (Anno, Gara, Campo, ValoreCampo) Values"
                                xsql = xsql & "(@Anno, @Gara, @Campo, @ValoreCampo )  "

                                xSetvalomod2 = " ON DUPLICATE KEY UPDATE "
                                xSetvalomod2 = xSetvalomod2 & " Anno = @Anno, Gara = @Gara, Campo = @Campo, ValoreCampo = @ValoreCampo  "

                                Dim mySqlComm5 As New MySqlCommand(xsql + xSetvalomod2, xconn2)
                                mySqlComm5.Parameters.AddWithValue("@Anno", ds1.Tables(0).Rows(t)(0))
                                mySqlComm5.Parameters.AddWithValue("@Gara", ds1.Tables(0).Rows(t)(1))
                                mySqlComm5.Parameters.AddWithValue("@Campo", i)
                                mySqlComm5.Parameters.AddWithValue("@ValoreCampo", ds1.Tables(0).Rows(t)(i + 14).ToString)
                                mySqlComm5.ExecuteNonQuery()
                                mySqlComm5 = Nothing
                            End If
                        Next

                        ' The impostazioni.programmaglobale table lists each race under the
                        ' licence code. Its dates are converted the same way as in the programma
                        ' row, while the event code and speciality are read by column name rather
                        ' than position.
                        xsql = "Insert into programmaglobale (CodiceSocieta, Anno, Gara,DataInizio,DataFine, EventCode, Specialita) values "
                        xsql = xsql & "(@CodiceSocieta, @Anno , @Gara , "
                        xsql = xsql & "@DataInizio , @DataFine , @EventCode, @Specialita)"
                        xsql = xsql + " ON DUPLICATE KEY UPDATE DataInizio = @DataInizio , DataFine = @DataFine, EventCode = @EventCode, Specialita = @Specialita"
                        Dim mySqlcommimpo1 As New MySqlCommand(xsql, xconn2impo)
                        mySqlcommimpo1.Parameters.AddWithValue("@CodiceSocieta", generale.codicelicenza)
                        mySqlcommimpo1.Parameters.AddWithValue("@Anno", ds1.Tables(0).Rows(t)(0))
                        mySqlcommimpo1.Parameters.AddWithValue("@Gara", ds1.Tables(0).Rows(t)(1))
                        mySqlcommimpo1.Parameters.AddWithValue("@DataInizio", generale.convertidata(ds1.Tables(0).Rows(t)(10).ToString))
                        mySqlcommimpo1.Parameters.AddWithValue("@DataFine", generale.convertidata(ds1.Tables(0).Rows(t)(11).ToString))
                        mySqlcommimpo1.Parameters.AddWithValue("@EventCode", ds1.Tables(0).Rows(t)("CodiceEvento").ToString)
                        mySqlcommimpo1.Parameters.AddWithValue("@Specialita", ds1.Tables(0).Rows(t)("Specialita").ToString)
                        mySqlcommimpo1.ExecuteNonQuery()
                        mySqlcommimpo1 = Nothing
                    Catch ex As Exception
                        ' The failed row is shown in the elaborazioni list with the statement that
                        ' was being built in xsql, and the same four texts are passed to
                        ' scrivilogerrori.
                        Dim elemento As New ListViewItem()
                        elemento.Text = "Tabella Programma"
                        elemento.SubItems.Add(Now.ToString)
                        elemento.SubItems.Add("Allineamento gare")
                        elemento.SubItems.Add(xsql)
                        elaborazioni.Items.Add(elemento)
                        scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(3).Text)
                        Dim oFs As IO.FileStream
                        ' The CSV name joins year, month, day, hour, minute and second without
                        ' zero padding. It is opened in append mode, so failures within the same
                        ' second land in one file, each adding a "sql" line and the statement
                        ' text.
                        oFs = New IO.FileStream(Application.StartupPath + "\Report Log GG Live - " + CStr(Today.Year).Trim + CStr(Today.Month).Trim + CStr(Today.Day).Trim + CStr(Hour(Now)).Trim + CStr(Minute(Now)).Trim + CStr(Second(Now)).Trim + ".csv", IO.FileMode.Append)
                        Dim Temp As Byte()
                        Temp = New System.Text.UTF8Encoding(True).GetBytes("sql" + ";" + System.Environment.NewLine)
                        oFs.Write(Temp, 0, Temp.Length)

                        Temp = New System.Text.UTF8Encoding(True).GetBytes(xsql + ";" + System.Environment.NewLine)
                        oFs.Write(Temp, 0, Temp.Length)
                        oFs.Close()
                    End Try
                Next
            End If
            ' Second pass: programmes whose start and end dates enclose the current moment. They
            ' are filled into a new table "programma1" of the same dataset, so Tables(0) still
            ' holds the first result.
            xsql = "select * from programma where  programma.data_inizio <= #" & generale.prepara_data_now(Now) & "# and programma.data_fine >= #" & generale.prepara_data_now(Now) & "# "
            comandosql.Connection = xConnessione
            comandosql.CommandType = CommandType.Text
            comandosql.CommandText = xsql
            da1.SelectCommand = comandosql
            da1.Fill(ds1, "programma1")
            If ds1.Tables("programma1").Rows.Count > 0 Then
                ' When the first query found nothing, xconn2 was never opened, so it is opened
                ' here before the group inserts.
                If xconn2.State = 0 Then
                    xconn2.Open()
                End If
                For t As Integer = 0 To ds1.Tables("programma1").Rows.Count - 1
                    ' Group 0, named GENERALE INDIVIDUALE, is upserted for each running race. On a
                    ' duplicate key only Descrizione is reset, so the TipoFinale of an existing
                    ' group is kept.
                    xsql = "Insert into gruppiclassifiche (Anno, Gara, Gruppo, Descrizione,TipoFinale) VALUES ("
                    xsql = xsql & "@Anno , @Gara , 0 , "
                    xsql = xsql & "'GENERALE INDIVIDUALE', '') ON DUPLICATE KEY UPDATE Descrizione = 'GENERALE INDIVIDUALE'"
                    Dim mySqlComm As New MySqlCommand(xsql, xconn2)
                    mySqlComm.Parameters.AddWithValue("@Anno", ds1.Tables("programma1").Rows(t)(0))
                    mySqlComm.Parameters.AddWithValue("@Gara", ds1.Tables("programma1").Rows(t)(1))
                    mySqlComm.ExecuteNonQuery()
                    mySqlComm = Nothing
                Next

            End If

            xConnessione.Close()

            ' The schedule display is refreshed only when the whole import ran without reaching
            ' the outer Catch.
            leggi_aggiorna_visualizzazione_orari()

        Catch ex As Exception

            ' The outer Catch takes failures outside the per-row handling, such as the local read,
            ' opening a MySQL connection or the second pass. It logs the message together with the
            ' last statement text and ends the import.
            Dim elemento As New ListViewItem()
            elemento.Text = "Tabella Programma"
            elemento.SubItems.Add(Now.ToString)
            elemento.SubItems.Add("Allineamento gare in corso")
            elemento.SubItems.Add("ERROR - " & ex.Message & " " & xsql)
            elaborazioni.Items.Add(elemento)
            scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(3).Text)
        End Try



        ' With no Finally block, these checks close whichever MySQL connections are still open
        ' after both success and failure.
        If xconn2.State = ConnectionState.Open Then xconn2.Close()
        If xconn2impo.State = ConnectionState.Open Then xconn2impo.Close()

    End Sub


    'la modifica successiva è stata introdotta per la gestione di cartucce e fucili in live 24/04/2013

    Private Sub leggi_cartucce()
        ' Copies the local TabCartucce code table into the remote cartucce table. The first two
        ' columns of the select are taken as code and description, both trimmed, and each row is
        ' upserted on Codice so that only Descrizione changes for codes already present.
        elaborazione.Text = "Importazione cartucce in corso..."
        Application.DoEvents()

        Dim xStringaConnessione As String
        xStringaConnessione = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        Dim data As DateTime = Now
        Dim xConnessione As New OleDb.OleDbConnection(xStringaConnessione)
        Dim data2 As Date
        data2 = Now

        Dim xconn2 As MySqlConnection
        Dim stringaconnessione As String
        stringaconnessione = "server=remote-db.example;database=" & generale.codicelicenza & ";user id=root;password=YOUR_DB_PASSWORD;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        xconn2 = New MySqlConnection(stringaconnessione)
        Dim xsql As String

        Try
            ' The remote connection is opened before the local read, so it is opened even when
            ' TabCartucce has no rows.
            xconn2.Open()
            'preparo lettura dati

            xsql = "Select * from TabCartucce order by Codice"

            Dim ds1 As New DataSet
            Dim da1 As New OleDb.OleDbDataAdapter
            Dim comandosql As New OleDb.OleDbCommand
            comandosql.Connection = xConnessione
            comandosql.CommandType = CommandType.Text
            comandosql.CommandText = xsql
            da1.SelectCommand = comandosql
            da1.Fill(ds1, "programma")
            If ds1.Tables(0).Rows.Count > 0 Then

                For t As Integer = 0 To ds1.Tables(0).Rows.Count - 1
                    xsql = "Insert into cartucce (Codice, Descrizione) Values (@Codice , @Descrizione) "
                    xsql = xsql + " ON DUPLICATE KEY UPDATE Descrizione = @Descrizione"
                    Dim mySqlComm As New MySqlCommand(xsql, xconn2)
                    ' Trimming drops padding around the local text, so the same code read twice
                    ' maps to the same remote key.
                    mySqlComm.Parameters.AddWithValue("@Codice", ds1.Tables(0).Rows(t)(0).ToString.Trim)
                    mySqlComm.Parameters.AddWithValue("@Descrizione", ds1.Tables(0).Rows(t)(1).ToString.Trim)
                    mySqlComm.ExecuteNonQuery()
                    mySqlComm = Nothing
                Next
            End If
            xConnessione.Close()

        Catch ex As Exception
            Dim elemento As New ListViewItem()
            elemento.Text = "Cartucce"
            elemento.SubItems.Add(Now.ToString)
            elemento.SubItems.Add("Allineamento tabella 'cartucce'")
            elemento.SubItems.Add("ERROR - " & ex.Message)
            elaborazioni.Items.Add(elemento)
            scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(3).Text)
        End Try

        If xconn2.State = ConnectionState.Open Then xconn2.Close()


    End Sub

    Private Sub leggi_fucili()
        ' Copies the local TabFucili table into the remote fucili table, with the same column
        ' order, trimming and upsert on Codice as leggi_cartucce.
        elaborazione.Text = "Importazione fucili in corso..."
        Application.DoEvents()

        Dim xStringaConnessione As String
        xStringaConnessione = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        Dim data As DateTime = Now
        Dim xConnessione As New OleDb.OleDbConnection(xStringaConnessione)

        Dim xconn2 As MySqlConnection
        Dim stringaconnessione As String
        stringaconnessione = "server=remote-db.example;database=" & generale.codicelicenza & ";user id=root;password=YOUR_DB_PASSWORD;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        xconn2 = New MySqlConnection(stringaconnessione)
        Dim xsql As String

        Try

            'preparo lettura dati

            xsql = "Select * from TabFucili order by Codice"

            Dim ds1 As New DataSet
            Dim da1 As New OleDb.OleDbDataAdapter
            Dim comandosql As New OleDb.OleDbCommand
            comandosql.Connection = xConnessione
            comandosql.CommandType = CommandType.Text
            comandosql.CommandText = xsql
            da1.SelectCommand = comandosql
            da1.Fill(ds1, "programma")
            If ds1.Tables(0).Rows.Count > 0 Then

                ' Here the remote connection is opened only when the local table has rows, so an
                ' empty TabFucili never contacts the server.
                xconn2.Open()
                For t As Integer = 0 To ds1.Tables(0).Rows.Count - 1
                    xsql = "Insert into fucili (Codice, Descrizione) Values (@Codice , @Descrizione)"
                    xsql = xsql + " ON DUPLICATE KEY UPDATE Descrizione = @Descrizione"
                    Dim mySqlComm As New MySqlCommand(xsql, xconn2)
                    mySqlComm.Parameters.AddWithValue("@Codice", ds1.Tables(0).Rows(t)(0).ToString.Trim)
                    mySqlComm.Parameters.AddWithValue("@Descrizione", ds1.Tables(0).Rows(t)(1).ToString.Trim)
                    mySqlComm.ExecuteNonQuery()
                    mySqlComm = Nothing
                Next


            End If
            xConnessione.Close()

        Catch ex As Exception
            Dim elemento As New ListViewItem()
            elemento.Text = "Fucili"
            elemento.SubItems.Add(Now.ToString)
            elemento.SubItems.Add("Allineamento tabella 'fucili'")
            elemento.SubItems.Add("ERROR - " & ex.Message)
            elaborazioni.Items.Add(elemento)
            scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(3).Text)
        End Try

        ' xConnessione is not closed on this path after an error, while the remote connection is
        ' always closed if it is open.
        If xconn2.State = ConnectionState.Open Then xconn2.Close()


    End Sub
End Class
