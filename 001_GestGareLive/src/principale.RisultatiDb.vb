Imports System.Collections.Generic
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient

Partial Public Class principale
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Pushes the shot results of competitions running today from the local Access database to the
    ''' MySQL results server, then updates each batteria's Flag_Risultati in Access. Each qualifying
    ''' Access row gets a risultatitestata header, looked up or inserted at once, and one tuple in a
    ''' single batched risultatiriga insert. The Access flag updates are queued and run only after
    ''' that batch succeeds. Any exception is logged to the elaborazioni list and ends the run with
    ''' both connections closed.
    ''' </summary>
    Private Sub leggi_risultati_db()

        Dim xConn2 As String

        xConn2 = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        Dim connection As New OleDbConnection(xConn2)
        Dim dsRisultati As DataSet
        Dim adapter As OleDbDataAdapter
        Dim Command As OleDbCommand
        Dim sSQL As String
        ' Header key for the current row's risultatitestata record. It is declared outside the
        ' loop, so if LAST_INSERT_ID returns no row the value from the previous row is used.
        Dim ultimo_codice As Long

        ' Taken once at the start and shown as the transmission time in the error log entry.
        Dim data_trasmissione As Date
        data_trasmissione = Now

        elaborazione.Text = "Importazione risultati ..."
        ' Lets the form repaint so the status label shows before the blocking database work
        ' begins.
        System.Windows.Forms.Application.DoEvents()

        ' The database name is the licence code. With pooling disabled, every Open in this method
        ' creates a new physical connection.
        Dim conn As String = "server=results-db.example;database=" & codicelicenza & ";user id=root;password=YOUR_DB_PASSWORD;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        Dim connMysql As New MySqlConnection(conn)

        Try

            ' Columns are read later by ordinal: 0 anno, 1 gara, 2 DataG, 3 Giorno, 4 Campo, 5
            ' batteria, 6 BatteriaInternet, 7 Serie, 8 Orario, 9 Squadra, 10 MatPom, 11
            ' GruppoFinaleISSF, 12-13 Progressivo and reiscrizione, 14-17 positions, 18-21 bibs,
            ' 22-45 four fields per series 1-6, 46-51 three per series 7-8, and the last two
            ' specialita and DoppiettoPC. Adding or reordering a column shifts every index below.
            ' DataG is data_inizio + giorno - 1, so giorno 3 of a competition starting on the 10th
            ' is the 12th. Only batterie with flag_risultati = 1 and series "1" to "8" are read.
            sSQL = "select programma.anno, programma.gara, ((programma.data_inizio) + batterie.giorno - 1) as DataG, batterie.Giorno, " &
                        " batterie.Campo, Batterie.batteria, Batterie.BatteriaInternet," & vbCrLf &
                        "batterie.Serie, batterie.Orario, batterie.Squadra, batterie.MatPom, batterie.GruppoFinaleISSF, " &
                        "iscrizioni.Progressivo, iscrizioni.reiscrizione, iscrizioni.N_Posizione1, " & vbCrLf &
                        "iscrizioni.N_Posizione2, iscrizioni.N_Posizione3, iscrizioni.N_PosizioneF, iscrizioni.Pettorale1, iscrizioni.Pettorale2, iscrizioni.Pettorale3, iscrizioni.PettoraleF, " & vbCrLf &
                        "risultati.Serie1_1, risultati.Buoni1,batterie.BuoniPrec1, risultati.Zeri1, risultati.Serie2_1, risultati.Buoni2,batterie.BuoniPrec2, risultati.Zeri2," &
                        "risultati.Serie3_1, risultati.Buoni3, batterie.BuoniPrec3," & vbCrLf &
                        "risultati.Zeri3,risultati.Serie4_1, risultati.Buoni4,batterie.BuoniPrec4, risultati.Zeri4,risultati.Serie5_1, risultati.Buoni5,batterie.BuoniPrec5, risultati.Zeri5,risultati.Serie6_1, " & vbCrLf &
                        "risultati.Buoni6,batterie.BuoniPrec6, risultati.Zeri6,risultati.Serie7_1, risultati.Buoni7," &
                        " risultati.Zeri7,risultati.Serie8_1, risultati.Buoni8, risultati.Zeri8," & vbCrLf &
                        "programma.piattelliserie, batterie.flag_stato,risultati.SerieF_1,risultati.SerieF_2," &
                        " risultati.BuoniF, risultati.ZeriF, risultati.Serie1_2,risultati.Serie2_2," & vbCrLf &
                        "risultati.Serie3_2,risultati.Serie4_2,risultati.Serie5_2,risultati.Serie6_2,risultati.Serie7_2,risultati.Serie8_2, programma.specialita, DoppiettoPC" & vbCrLf &
                        "From programma, batterie, iscrizioni, risultati Where" & vbCrLf &
                        "programma.Anno = batterie.anno And programma.Gara = batterie.gara And" & vbCrLf &
                        "programma.Anno = iscrizioni.anno And programma.Gara = iscrizioni.gara And" & vbCrLf &
                        "programma.Anno = risultati.anno And programma.Gara = risultati.gara And" & vbCrLf &
                        "risultati.progressivo =  iscrizioni.progressivo and risultati.reiscrizione = iscrizioni.reiscrizione and   " & vbCrLf &
                        "((batterie.progressivo1 = iscrizioni.progressivo And batterie.reiscrizione1 = iscrizioni.reiscrizione) Or" & vbCrLf &
                        "(batterie.progressivo2 = iscrizioni.progressivo And batterie.reiscrizione2 = iscrizioni.reiscrizione) Or" & vbCrLf &
                        "(batterie.progressivo3 = iscrizioni.progressivo And batterie.reiscrizione3 = iscrizioni.reiscrizione) Or" & vbCrLf &
                        "(batterie.progressivo4 = iscrizioni.progressivo And batterie.reiscrizione4 = iscrizioni.reiscrizione) Or" & vbCrLf &
                        "(batterie.progressivo5 = iscrizioni.progressivo And batterie.reiscrizione5 = iscrizioni.reiscrizione) Or" & vbCrLf &
                        "(batterie.progressivo6 = iscrizioni.progressivo And batterie.reiscrizione6 = iscrizioni.reiscrizione))" & vbCrLf &
                        "And batterie.flag_risultati = 1 And                                                                                                       " & vbCrLf &
                        "programma.data_inizio <= #" & prepara_data_now(Now) & "# and programma.data_fine >= #" & prepara_data_now(Now) & "# and (batterie.serie = ""1"" or" & vbCrLf &
                        "batterie.serie = ""2"" or batterie.serie = ""3"" or batterie.serie = ""4"" or batterie.serie = ""5"" or batterie.serie = ""6"" or" & vbCrLf &
                        "batterie.serie = ""7"" or batterie.serie = ""8"")" & vbCrLf &
                        "order by programma.anno, programma.gara, batterie.giorno,batterie.campo,batterie.batteria, batterie.serie"

            dsRisultati = New DataSet
            adapter = New OleDbDataAdapter

            Command = New OleDbCommand
            Command.Connection = connection
            Command.CommandType = CommandType.Text
            Command.CommandText = sSQL
            adapter.SelectCommand = Command

            ' Fill opens the closed Access connection and closes it again, so the flag updates
            ' later have to reopen it.
            adapter.Fill(dsRisultati, "programma")

            If dsRisultati.Tables(0).Rows.Count > 0 Then

                ' Called only when at least one result row is pending, before the MySQL connection
                ' is opened.
                leggi_risultati_new()

                connMysql.Open()
                Dim sqlInsert As String = ""
                Dim ValuesFieldsUpdate As String = ""
                Dim updateQuery As String = ""
                ' Parameters for the one batched risultatiriga insert, shared by every row's
                ' tuple. parametro_riga names them in order.
                Dim parametriRighe As New List(Of MySqlParameter)
                ' Access flag updates collected during the loop, bound to the Access connection
                ' and executed at the end.
                Dim aggiornamenti As New List(Of OleDbCommand)

                Dim nIscrizione As Integer = 0


                ' Fallback start time for new headers whose Orario is empty.
                Dim hh As String = "00"
                Dim mm As String = "00"
                Dim orario As String = hh & "." & mm
                ' Prefixing "00" and keeping the last two characters zero-pads the hour and
                ' minute, so 9:05 becomes "09.05".
                hh = Microsoft.VisualBasic.Right(hh & Now.TimeOfDay.Hours.ToString, 2)
                mm = Microsoft.VisualBasic.Right(mm & Now.TimeOfDay.Minutes.ToString, 2)
                orario = hh & "." & mm

                For i = 0 To dsRisultati.Tables(0).Rows.Count - 1

                    ' Reopens the MySQL connection if it has dropped between rows.
                    If connMysql.State = ConnectionState.Closed Then
                        connMysql.Open()
                    End If

                    elaborazione.Text = "Importazione risultati " & i.ToString & " di " & dsRisultati.Tables(0).Rows.Count.ToString
                    ' A row is skipped entirely, with no header, line or flag update, when its
                    ' current series string is blank.
                    Dim isValid As Boolean = True
                    Dim startField As Integer
                    ' Series 1-6 take four columns each (string, Buoni, BuoniPrec, Zeri) starting
                    ' at 22. Series 7-8 take three (no BuoniPrec) starting at 46.
                    If dsRisultati.Tables(0).Rows(i)(7) < 7 Then
                        ' For series 3: 22 + 2 * 4 = 30, which is Serie3_1.
                        startField = 22 + (Val(dsRisultati.Tables(0).Rows(i)(7)) - 1) * 4
                        If dsRisultati.Tables(0).Rows(i)(startField).ToString.Trim = "" Then
                            isValid = False
                        End If
                    Else
                        ' For series 8: 46 + 1 * 3 = 49, which is Serie8_1.
                        startField = 46 + (Val(dsRisultati.Tables(0).Rows(i)(7)) - 7) * 3
                        If dsRisultati.Tables(0).Rows(i)(startField).ToString.Trim = "" Then
                            isValid = False
                        End If
                    End If
                    If isValid Then

                        ' The header is identified by competition, date, day, field, batteria and
                        ' series, so all shooters of one series share a single header progressivo.
                        sSQL = "select progressivo from risultatitestata where Anno = @Anno and "
                        sSQL = sSQL & " Gara = @Gara and "
                        sSQL = sSQL & " DataG = @DataG and "
                        sSQL = sSQL & " Giorno = @Giorno and "
                        sSQL = sSQL & " Campo = @Campo and "
                        sSQL = sSQL & " Batteria = @Batteria and "
                        sSQL = sSQL & " Serie = @Serie"

                        Dim adp2 As New MySqlDataAdapter
                        adp2.SelectCommand = New MySqlCommand(sSQL, connMysql)
                        adp2.SelectCommand.Parameters.AddWithValue("@Anno", dsRisultati.Tables(0).Rows(i)(0))
                        adp2.SelectCommand.Parameters.AddWithValue("@Gara", dsRisultati.Tables(0).Rows(i)(1))
                        adp2.SelectCommand.Parameters.AddWithValue("@DataG", convertidata(dsRisultati.Tables(0).Rows(i)(2).ToString))
                        adp2.SelectCommand.Parameters.AddWithValue("@Giorno", dsRisultati.Tables(0).Rows(i)(3))
                        adp2.SelectCommand.Parameters.AddWithValue("@Campo", dsRisultati.Tables(0).Rows(i)(4))
                        adp2.SelectCommand.Parameters.AddWithValue("@Batteria", dsRisultati.Tables(0).Rows(i)(5))
                        adp2.SelectCommand.Parameters.AddWithValue("@Serie", dsRisultati.Tables(0).Rows(i)(7).ToString)
                        Dim tabella2 As New DataTable
                        adp2.Fill(tabella2)

                        ' No header yet: insert one built from row columns 0-11, in the same order
                        ' as the column list.
                        If tabella2.Rows.Count = 0 Then
                            sSQL = "insert into risultatitestata " &
                             "(Anno, Gara, DataG, Giorno, Campo, Batteria, BatteriaInternet, Serie, Orario, Squadra, MattinaPomeriggio, GruppoFinaleISSF) VALUES ("
                            Dim cmd = New MySqlCommand()
                            ' Each value is bound as @v0 to @v11, with commas after all but the
                            ' last, and the list is closed after the loop.
                            For j = 0 To 11
                                Dim valore As Object
                                ' An empty GruppoFinaleISSF is stored as 0.
                                If j = 11 Then
                                    If dsRisultati.Tables(0).Rows(i)(j).ToString = "" Then
                                        valore = 0
                                    Else
                                        valore = dsRisultati.Tables(0).Rows(i)(j)
                                    End If
                                ElseIf j = 2 Then
                                    ' The computed date is passed through convertidata, the same
                                    ' as in the lookup, so a later lookup can find this header.
                                    valore = convertidata(dsRisultati.Tables(0).Rows(i)(j).ToString)
                                Else
                                    ' An empty Orario is replaced by the current time prepared
                                    ' above.
                                    If j = 8 Then
                                        If dsRisultati.Tables(0).Rows(i)(j).ToString = "" Then
                                            valore = orario
                                        Else
                                            valore = dsRisultati.Tables(0).Rows(i)(j).ToString
                                        End If
                                    ElseIf j = 6 Then
                                        ' BatteriaInternet is filled from column 5, the Batteria
                                        ' value, not from column 6.
                                        valore = dsRisultati.Tables(0).Rows(i)(5).ToString
                                    Else
                                        valore = dsRisultati.Tables(0).Rows(i)(j).ToString
                                    End If
                                End If

                                sSQL = sSQL & "@v" & j.ToString & " "
                                cmd.Parameters.AddWithValue("@v" & j.ToString, valore)

                                If j <> 11 Then
                                    sSQL = sSQL & " , "
                                End If
                            Next
                            sSQL = sSQL & ")"
                            cmd.CommandText = sSQL
                            cmd.Connection = connMysql
                            cmd.ExecuteNonQuery()

                            ' LAST_INSERT_ID refers to this connection's last insert, so it
                            ' returns the header just added.
                            sSQL = "Select LAST_INSERT_ID()"
                            Dim ad As New MySqlDataAdapter
                            ad.SelectCommand = New MySqlCommand(sSQL, connMysql)

                            Dim tabella As New DataTable
                            ad.Fill(tabella)
                            If tabella.Rows.Count > 0 Then
                                ultimo_codice = tabella.Rows(0).Item(0)
                            End If
                            ad.Dispose()
                        Else
                            ' Existing header: reuse its progressivo as the line key.
                            ultimo_codice = tabella2.Rows(0).Item(0)
                        End If

                        adp2.Dispose()

                        If isValid Then
                            ' Only the statement prefix is fixed here. The VALUES tuples
                            ' accumulate in ValuesFieldsUpdate and are sent in a single statement
                            ' after the loop.
                            sqlInsert = "Insert Into risultatiriga (Progressivo, ProgressivoIscr, Reiscrizione, Posizione, Pettorale, Piattelli, TotaleBuoni, RisultatoPrecedente, TotalePiattelli, Flag1, Flag2, Flag3, FlagS, FlagStato) VALUES "

                            ' Each tuple starts with the header key, the shooter's Progressivo and
                            ' reiscrizione. Every value goes through parametro_riga, so only
                            ' placeholders enter the SQL text.
                            ValuesFieldsUpdate &= "(" & parametro_riga(parametriRighe, ultimo_codice) & " , " & parametro_riga(parametriRighe, dsRisultati.Tables(0).Rows(i)(12)) & " , " & parametro_riga(parametriRighe, dsRisultati.Tables(0).Rows(i)(13)) & " , "

                            ' Giorno selects the position and bib column. Giorno 1 gives 14 and 18
                            ' (N_Posizione1, Pettorale1), and Giorno 4 gives 17 and 21
                            ' (N_PosizioneF, PettoraleF).
                            Dim indc As Integer = Val(dsRisultati.Tables(0).Rows(i)(3))
                            'PPT
                            ValuesFieldsUpdate &= parametro_riga(parametriRighe, dsRisultati.Tables(0).Rows(i)(13 + indc)) & " , " & parametro_riga(parametriRighe, dsRisultati.Tables(0).Rows(i)(17 + indc)) & " , "
                            Dim startIdx As Integer
                            Dim DoppiettoPC As Integer = 0
                            ' DoppiettoPC is the last column. A null value counts as 0.
                            If Not IsDBNull(dsRisultati.Tables(0).Rows(i)(dsRisultati.Tables(0).Columns.Count - 1)) Then
                                DoppiettoPC = dsRisultati.Tables(0).Rows(i)(dsRisultati.Tables(0).Columns.Count - 1)
                            End If

                            If IsNumeric(dsRisultati.Tables(0).Rows(i)(7)) Then   ' NUMERICHE

                                nIscrizione = 0

                                If dsRisultati.Tables(0).Rows(i)(7) < 7 Then
                                    startIdx = 22 + (Val(dsRisultati.Tables(0).Rows(i)(7)) - 1) * 4
                                    ' Piattelli is the series string padded or cut to exactly 25
                                    ' characters. For specialita "DT", or "PC" with DoppiettoPC =
                                    ' 1, the trimmed second string SerieN_2 is appended. Then come
                                    ' TotaleBuoni = Buoni, RisultatoPrecedente = BuoniPrec, and
                                    ' TotalePiattelli = Buoni + Zeri, for example 20 + 5 = 25.
                                    ValuesFieldsUpdate &= " " & parametro_riga(parametriRighe, Microsoft.VisualBasic.Left(dsRisultati.Tables(0).Rows(i)(startIdx).ToString & spazivuoti(25), 25) & IIf(dsRisultati.Tables(0).Rows(i)(dsRisultati.Tables(0).Columns.Count - 2) = "DT" Or (dsRisultati.Tables(0).Rows(i)(dsRisultati.Tables(0).Columns.Count - 2) = "PC" And DoppiettoPC = 1), dsRisultati.Tables(0).Rows(i)("Serie" & dsRisultati.Tables(0).Rows(i)(7).ToString & "_2").ToString().Trim(), "")) & " , " & parametro_riga(parametriRighe, dsRisultati.Tables(0).Rows(i)(startIdx + 1)) & " , " & parametro_riga(parametriRighe, dsRisultati.Tables(0).Rows(i)(startIdx + 2)) & " , " & parametro_riga(parametriRighe, (dsRisultati.Tables(0).Rows(i)(startIdx + 1) + dsRisultati.Tables(0).Rows(i)(startIdx + 3))) & "  , "

                                Else
                                    startIdx = 46 + (Val(dsRisultati.Tables(0).Rows(i)(7)) - 7) * 3
                                    ' Series 7-8 have no BuoniPrec column, so RisultatoPrecedente
                                    ' is a literal 0 and Zeri sits at startIdx + 2.
                                    ValuesFieldsUpdate &= " " & parametro_riga(parametriRighe, Microsoft.VisualBasic.Left(dsRisultati.Tables(0).Rows(i)(startIdx).ToString & spazivuoti(25), 25) & IIf(dsRisultati.Tables(0).Rows(i)(dsRisultati.Tables(0).Columns.Count - 2) = "DT" Or (dsRisultati.Tables(0).Rows(i)(dsRisultati.Tables(0).Columns.Count - 2) = "PC" And DoppiettoPC = 1), dsRisultati.Tables(0).Rows(i)("Serie" & dsRisultati.Tables(0).Rows(i)(7).ToString & "_2").ToString().Trim(), "")) & " , " & parametro_riga(parametriRighe, dsRisultati.Tables(0).Rows(i)(startIdx + 1)) & " , 0 , " & parametro_riga(parametriRighe, (dsRisultati.Tables(0).Rows(i)(startIdx + 1) + dsRisultati.Tables(0).Rows(i)(startIdx + 2))) & "  , "

                                End If
                            Else
                                'SPECIALISTE
                                nIscrizione = nIscrizione + 1
                                ' The first and only specialist row in a run maps to the Serie1
                                ' block at column 22.
                                startIdx = 22 + (nIscrizione - 1) * 4   'numero campo iniziale nel dataset
                                ValuesFieldsUpdate &= " " & parametro_riga(parametriRighe, dsRisultati.Tables(0).Rows(i)(startIdx).ToString) & " , " & parametro_riga(parametriRighe, dsRisultati.Tables(0).Rows(i)(startIdx + 1)) & " , " & parametro_riga(parametriRighe, dsRisultati.Tables(0).Rows(i)(startIdx + 2)) & " , " & parametro_riga(parametriRighe, (dsRisultati.Tables(0).Rows(i)(startIdx + 1) + dsRisultati.Tables(0).Rows(i)(startIdx + 3))) & "  , "
                            End If

                            ' Flag1, Flag2, Flag3 and FlagS are sent as NULL. Every tuple ends in
                            ' ") , ", and the trailing " , " is cut before execution.
                            ValuesFieldsUpdate &= " NULL , NULL ,NULL ,NULL , " & parametro_riga(parametriRighe, dsRisultati.Tables(0).Rows(i)("flag_stato").ToString) & ") , "

                            ' A complete series string is 15 characters for DT and 25 otherwise.
                            Dim maxSerie As Integer = IIf(dsRisultati.Tables(0).Rows(i)("specialita").ToString.Trim = "DT", 15, 25)
                            ' A full-length first string means the series is complete. Its Access
                            ' flag is cleared so later runs skip it. Any other length sets the
                            ' flag back to 1 so the series keeps being sent.
                            If (dsRisultati.Tables(0).Rows(i)(startIdx).ToString.Trim <> "" And dsRisultati.Tables(0).Rows(i)(startIdx).ToString.Trim.Length = maxSerie) Then
                                'RISULTATO INSERITO
                                sSQL = "Update batterie set Flag_Risultati = 0 where Flag_Risultati = 1 "
                                ' The match uses year, competition, day, batteria, series and
                                ' squadra, but not the field.
                                sSQL = sSQL & " and Anno = ? and "
                                sSQL = sSQL & " Gara = ? and "
                                sSQL = sSQL & " Giorno = ? and "
                                sSQL = sSQL & " Batteria = ? and "
                                sSQL = sSQL & " Serie = ? and "
                                sSQL = sSQL & " Squadra = ?  "

                                If connection.State = ConnectionState.Closed Then
                                    connection.Open()
                                End If

                                Command = New OleDbCommand(sSQL, connection)
                                ' OleDb binds "?" placeholders by position, so these parameters
                                ' must stay in the same order as the conditions above.
                                Command.Parameters.AddWithValue("?", dsRisultati.Tables(0).Rows(i)(0).ToString)
                                Command.Parameters.AddWithValue("?", dsRisultati.Tables(0).Rows(i)(1))
                                Command.Parameters.AddWithValue("?", dsRisultati.Tables(0).Rows(i)(3).ToString)
                                Command.Parameters.AddWithValue("?", dsRisultati.Tables(0).Rows(i)(5))
                                Command.Parameters.AddWithValue("?", dsRisultati.Tables(0).Rows(i)(7).ToString)
                                Command.Parameters.AddWithValue("?", dsRisultati.Tables(0).Rows(i)(9))
                                ' The command is only queued here. It runs after the MySQL batch
                                ' succeeds.
                                aggiornamenti.Add(Command)
                            Else
                                'RISULTATO CANCELLATO
                                sSQL = "Update batterie set Flag_Risultati = 1 where  "
                                sSQL = sSQL & "  Anno = ? and "
                                sSQL = sSQL & " Gara = ? and "
                                sSQL = sSQL & " Giorno = ? and "
                                sSQL = sSQL & " Batteria = ? and "
                                sSQL = sSQL & " Serie = ? and "
                                sSQL = sSQL & " Squadra = ?  "

                                If connection.State = ConnectionState.Closed Then
                                    connection.Open()
                                End If

                                Command = New OleDbCommand(sSQL, connection)
                                Command.Parameters.AddWithValue("?", dsRisultati.Tables(0).Rows(i)(0).ToString)
                                Command.Parameters.AddWithValue("?", dsRisultati.Tables(0).Rows(i)(1))
                                Command.Parameters.AddWithValue("?", dsRisultati.Tables(0).Rows(i)(3).ToString)
                                Command.Parameters.AddWithValue("?", dsRisultati.Tables(0).Rows(i)(5))
                                Command.Parameters.AddWithValue("?", dsRisultati.Tables(0).Rows(i)(7).ToString)
                                Command.Parameters.AddWithValue("?", dsRisultati.Tables(0).Rows(i)(9))
                                aggiornamenti.Add(Command)

                            End If
                        End If
                    End If
                Next

                ' A line that collides with an existing unique key is overwritten with the new
                ' values. Flag1-3 and FlagS are left out of this list, so they keep their stored
                ' values on an update.
                updateQuery = " ON DUPLICATE KEY UPDATE "
                updateQuery &= " Progressivo = values(progressivo) , ProgressivoIscr = values(progressivoiscr), Reiscrizione = values(reiscrizione) , "
                updateQuery &= " Posizione =values(posizione) ,Pettorale = values(pettorale) , "
                updateQuery &= " FlagStato =  values(flagstato) ,  "
                updateQuery &= " Piattelli = values(piattelli) , TotaleBuoni = values(totalebuoni) , RisultatoPrecedente =values(risultatoprecedente), TotalePiattelli = values(totalepiattelli)  "

                ' sqlInsert stays empty when every row was skipped as blank, so nothing is sent
                ' and no flag is changed.
                If sqlInsert.Trim = "" Then
                Else
                    ' Removing the last three characters strips the trailing " , " left after the
                    ' final tuple.
                    Dim sqlToExec As String = sqlInsert & Microsoft.VisualBasic.Left(ValuesFieldsUpdate, ValuesFieldsUpdate.Length - 3) & updateQuery
                    If connMysql.State = ConnectionState.Closed Then
                        connMysql.Open()
                    End If

                    Dim cmdInsert As New MySqlCommand(sqlToExec, connMysql)
                    ' The parameter list holds every placeholder from every tuple, in the order
                    ' they were named.
                    cmdInsert.Parameters.AddRange(parametriRighe.ToArray())
                    cmdInsert.ExecuteNonQuery()
                    ' The squads are marked only once their rows are stored, so a failed upload is sent again.
                    For Each aggiornamento As OleDbCommand In aggiornamenti
                        aggiornamento.ExecuteNonQuery()
                    Next
                End If
            End If

        Catch exA As Exception

            ' The failure is added to the elaborazioni list and then written to the error log from
            ' that same list item's texts.
            Dim lvi As New ListViewItem
            lvi.Text = "Ordine di tiro"
            lvi.SubItems.Add(data_trasmissione.ToString)
            lvi.SubItems.Add("Importazione risultati serie numeriche")
            lvi.SubItems.Add("ERROR - " & exA.Message)
            elaborazioni.Items.Add(lvi)
            scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(3).Text)

            ' Queued flag updates are discarded, so Access flags stay as they were. Header rows
            ' already inserted in MySQL are kept.
            connection.Close()
            If connMysql.State = ConnectionState.Open Then connMysql.Close()
            Exit Sub
        End Try

        ' Normal exit: both connections are closed, whether or not any rows were found.
        If connMysql.State = ConnectionState.Open Then

            connMysql.Close()

        End If

        connection.Close()

    End Sub

    ''' <summary>
    ''' Adds a value to the shared parameter list and returns the placeholder to paste into the SQL
    ''' text.
    ''' </summary>
    Private Function parametro_riga(ByVal parametri As List(Of MySqlParameter), ByVal valore As Object) As String
        ' Naming by the current list count gives @r0, @r1 and so on, unique across the whole
        ' batched statement as long as parameters are only ever added through this function.
        Dim nome As String = "@r" & parametri.Count.ToString
        parametri.Add(New MySqlParameter(nome, valore))
        Return nome
    End Function
End Class
