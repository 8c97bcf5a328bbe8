' Copies the live results of today's competitions from the local Access database to a MySQL
' results server, for series whose code is not numeric and not one of the excluded letters.
' leggi_risultati_serie_non_numeriche reads one row per shooter and series and finds or creates a
' header in risultatitestata for each heat and series. It then adds one value tuple per shooter to
' a single multi-row insert into risultatiriga, with segnaposto numbering its parameters. It also
' clears Flag_Nomi on the matching local batterie rows. The MySQL insert runs only after the whole
' loop ends, and any exception is logged to elaborazioni and the error log and ends the run.
Imports iText.Kernel.Pdf
Imports iText.Kernel.Pdf.Canvas.Parser
Imports iText.Kernel.Geom
Imports System.Threading.Thread
Imports MySql.Data.MySqlClient
Imports System.Net.Mail

Partial Public Class principale
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Uses two connections: connessione1 to the Access file named by xDataBase for reading and for
    ''' the Flag_Nomi updates, and connessioneLive to MySQL for headers and result rows. The header
    ''' id in risultato is shared by the row-building branches of the same iteration.
    ''' </summary>
    Private Sub leggi_risultati_serie_non_numeriche()
        Dim risultato As Long
        Dim stringaconn As String
        stringaconn = "Provider=Microsoft.Jet.OLEDB.4.0;" & "Data Source=" & xDataBase
        Dim connessione1 As OleDb.OleDbConnection = New OleDb.OleDbConnection(stringaconn)
        Dim sql As String
        ' Start time of the run, shown in the error entry if anything fails.
        Dim datainizio As Date = Now
        elaborazione.Text = "Importazione risultati ..."
        ' The database name comes from codicelicenza. Pooling is off, so every Open makes a new
        ' physical connection. LAST_INSERT_ID is only meaningful while the header insert and that
        ' query share one open connection.
        Dim StringConnectionLive As String = "server=results.example;database=" & codicelicenza & ";user id=root;password=YOUR_PASSWORD;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        Dim connessioneLive As New MySqlConnection(StringConnectionLive)
        Try
            ' Returns one row for each batterie row and each shooter sitting in any of its six
            ' Progressivo/Reiscrizione slots, limited to competitions whose start and end dates
            ' span today. Later code reads columns 0 to 13 by position (0 anno, 1 gara, 2 DataG, 3
            ' Giorno, 4 Campo, 5 Batteria, 6 BatteriaInternet, 7 Serie, 8 Orario, 9 Squadra, 10
            ' MatPom, 11 GruppoFinaleISSF, 12 Progressivo, 13 reiscrizione), so the order of the
            ' select list must stay as it is.
            sql = "select programma.anno, programma.gara, ((programma.data_inizio) + batterie.giorno - 1) as DataG, batterie.Giorno,  batterie.Campo, Batterie.batteria, Batterie.BatteriaInternet,
batterie.Serie, batterie.Orario, batterie.Squadra, batterie.MatPom, batterie.GruppoFinaleISSF, iscrizioni.Progressivo, iscrizioni.reiscrizione, iscrizioni.N_Posizione1,
iscrizioni.N_Posizione2, iscrizioni.N_Posizione3, iscrizioni.N_PosizioneF, iscrizioni.PettoraleF,
programma.piattelliserie, batterie.flag_stato,risultati.SerieF_1,risultati.SerieF_2, risultati.BuoniF, risultati.ZeriF, risultati.SerieI_1, 
risultati.SerieI_2, risultati.BuoniI, risultati.ZeriI,risultati.SerieJ_1,risultati.SerieJ_2, risultati.BuoniJ, risultati.ZeriJ,
risultati.SerieK_1,risultati.SerieK_2, risultati.BuoniK, risultati.ZeriK, risultati.SerieL_1, risultati.SerieL_2, risultati.BuoniL, risultati.ZeriL,
risultati.SerieM_1, risultati.SerieM_2, risultati.BuoniM, risultati.ZeriM, risultati.SerieS_1, risultati.SerieS_2, risultati.BuoniS, risultati.ZeriS,risultati.SerieV_1,
risultati.SerieV_2, risultati.BuoniV, risultati.ZeriV, iscrizioni.Pettorale1, risultati.PosizioneI, risultati.PosizioneJ, risultati.PosizioneL,
risultati.PosizioneK, risultati.PosizioneM, risultati.PosizioneS, Batterie.Serie1, Batterie.Progressivo1, Batterie.Reiscrizione1, Batterie.Serie2, Batterie.Progressivo2, Batterie.Reiscrizione2, 
Batterie.Serie3, Batterie.Progressivo3, Batterie.Reiscrizione3, Batterie.Serie4, Batterie.Progressivo4, Batterie.Reiscrizione4, Batterie.Serie5, Batterie.Progressivo5, Batterie.Reiscrizione5, Batterie.Serie6, 
Batterie.Progressivo6, Batterie.Reiscrizione6
From programma, batterie, iscrizioni, risultati Where
programma.Anno = batterie.anno And programma.Gara = batterie.gara And
programma.Anno = iscrizioni.anno And programma.Gara = iscrizioni.gara And
programma.Anno = risultati.anno And programma.Gara = risultati.gara And
risultati.progressivo =  iscrizioni.progressivo and risultati.reiscrizione = iscrizioni.reiscrizione and
((batterie.progressivo1 = iscrizioni.progressivo And batterie.reiscrizione1 = iscrizioni.reiscrizione) Or
(batterie.progressivo2 = iscrizioni.progressivo And batterie.reiscrizione2 = iscrizioni.reiscrizione) Or                     
(batterie.progressivo3 = iscrizioni.progressivo And batterie.reiscrizione3 = iscrizioni.reiscrizione) Or
(batterie.progressivo4 = iscrizioni.progressivo And batterie.reiscrizione4 = iscrizioni.reiscrizione) Or
(batterie.progressivo5 = iscrizioni.progressivo And batterie.reiscrizione5 = iscrizioni.reiscrizione) Or
(batterie.progressivo6 = iscrizioni.progressivo And batterie.reiscrizione6 = iscrizioni.reiscrizione))
 and not isnumeric(batterie.serie)  and batterie.serie <> ""A"" and batterie.serie <> ""B"" and batterie.serie <> ""Q""  
and batterie.serie not in (""W"",""Z"",""C"",""D"",""E"", ""Z"",""H"")  and 
 programma.data_inizio <= #" & prepara_data_now(Now) & "# and programma.data_fine >= #" & prepara_data_now(Now) & "#  
order by programma.anno, programma.gara, batterie.giorno,batterie.campo,batterie.batteria, batterie.serie"
            Dim ds As New DataSet()
            Dim adapter As New OleDb.OleDbDataAdapter()
            Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand()
            cmd.Connection = connessione1
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sql
            adapter.SelectCommand = cmd
            ' Fill opens connessione1 itself when it is closed and closes it again afterwards.
            adapter.Fill(ds, "programma")
            ' With no matching rows nothing is written anywhere, and the connections are only
            ' closed at the end.
            If ds.Tables(0).Rows.Count > 0 Then
                leggi_risultati_new()
                connessioneLive.Open()
                ' risultatiriga collects the "( … ) , " tuples of every shooter across all
                ' iterations. parametririga holds their values in @r order. insert_live_riga holds
                ' the column list and is set whenever a tuple is added.
                Dim risultatiriga As String = ""
                Dim parametririga As New List(Of Object)
                Dim insinsert As String = ""
                Dim insert_live_riga As String = ""
                Dim oraconv As String
                Dim insertriga As String

                ' Computed once for the whole run, as two-digit hours and minutes joined by a dot;
                ' 9:05 gives "09.05".
                oraconv = Strings.Right("00" & Now.TimeOfDay.Hours.ToString, 2) + "." + Strings.Right("00" & Now.TimeOfDay.Minutes.ToString, 2)

                For c As Integer = 0 To ds.Tables(0).Rows.Count - 1
                    ' Reopens the live connection if it is closed.
                    If connessioneLive.State = ConnectionState.Closed Then connessioneLive.Open()
                    elaborazione.Text = "Importazione risultati " + c.ToString() + " di " + ds.Tables(0).Rows.Count.ToString()
                    ' A header is identified by seven values: year, competition, date, day, field,
                    ' heat and series.
                    sql = "select progressivo from risultatitestata where Anno = @anno and "
                    sql = sql & " Gara = @gara and "
                    sql = sql & " DataG = @datag and "
                    sql = sql & " Giorno = @giorno and "
                    sql = sql & " Campo = @campo and "
                    sql = sql & " Batteria = @batteria and "
                    sql = sql & " Serie = @serie"

                    Dim adp As New MySqlDataAdapter
                    adp.SelectCommand = New MySqlCommand(sql, connessioneLive)
                    adp.SelectCommand.Parameters.AddWithValue("@anno", ds.Tables(0).Rows(c)(0).ToString)
                    adp.SelectCommand.Parameters.AddWithValue("@gara", ds.Tables(0).Rows(c)(1).ToString)
                    ' DataG goes through convertidata here just as in the header insert, so the
                    ' lookup compares against the stored form.
                    adp.SelectCommand.Parameters.AddWithValue("@datag", convertidata(ds.Tables(0).Rows(c)(2).ToString))
                    adp.SelectCommand.Parameters.AddWithValue("@giorno", ds.Tables(0).Rows(c)(3).ToString)
                    adp.SelectCommand.Parameters.AddWithValue("@campo", ds.Tables(0).Rows(c)(4).ToString)
                    adp.SelectCommand.Parameters.AddWithValue("@batteria", ds.Tables(0).Rows(c)(5).ToString)
                    adp.SelectCommand.Parameters.AddWithValue("@serie", ds.Tables(0).Rows(c)(7).ToString)
                    Dim tab As New DataTable
                    adp.Fill(tab)

                    ' No header yet for this heat and series, so one is inserted.
                    If tab.Rows.Count = 0 Then

                        sql = "insert into risultatitestata (Anno, Gara, DataG, Giorno, Campo, Batteria, BatteriaInternet, Serie, Orario, Squadra, MattinaPomeriggio, GruppoFinaleISSF) VALUES ("
                        Dim cmdins As MySqlCommand = New MySqlCommand()
                        cmdins.Connection = connessioneLive
                        ' c1 walks select columns 0 to 11, which line up one to one with the
                        ' twelve insert columns, apart from the overrides below.
                        For c1 As Integer = 0 To 11
                            Dim valore As Object
                            If c1 = 2 Then
                                ' DataG is stored in the form produced by convertidata.
                                valore = convertidata(ds.Tables(0).Rows(c)(c1).ToString())
                            ElseIf c1 = 8 Then
                                ' An empty Orario is replaced by the run's current time, oraconv.
                                If ds.Tables(0).Rows(c)(c1).ToString() = "" Then
                                    valore = oraconv
                                Else
                                    valore = ds.Tables(0).Rows(c)(c1).ToString()
                                End If
                            ElseIf c1 = 6 Then
                                ' BatteriaInternet receives the Batteria value (column 5), not
                                ' column 6.
                                valore = ds.Tables(0).Rows(c)(5).ToString()
                            ElseIf c1 = 11 Then
                                ' An empty GruppoFinaleISSF is stored as "0".
                                valore = If(ds.Tables(0).Rows(c)(c1).ToString() = "", "0", ds.Tables(0).Rows(c)(c1).ToString())
                            Else
                                valore = ds.Tables(0).Rows(c)(c1).ToString()
                            End If
                            sql = sql & "@t" & c1.ToString() & " "
                            cmdins.Parameters.AddWithValue("@t" & c1.ToString(), valore)
                            ' Puts a comma after every placeholder except the last, giving "@t0 ,
                            ' @t1 , … @t11 )".
                            If c1 <> 11 Then sql = sql & " , "

                        Next

                        sql = sql & ")"
                        cmdins.CommandText = sql

                        cmdins.ExecuteNonQuery()

                        ' The new header's id is the one this connection's insert generated.
                        sql = "Select LAST_INSERT_ID()"
                        Dim adpinsert As MySqlDataAdapter
                        Dim tabellaLive As DataTable
                        adpinsert = New MySqlDataAdapter
                        adpinsert.SelectCommand = New MySqlCommand(sql, connessioneLive)
                        tabellaLive = New DataTable
                        adpinsert.Fill(tabellaLive)
                        ' If the query returned nothing, risultato keeps the value from the
                        ' previous iteration.
                        If tabellaLive.Rows.Count > 0 Then
                            risultato = tabellaLive.Rows(0)(0)
                        End If

                        adpinsert.Dispose()
                    Else

                        ' The header already exists, so its progressivo becomes the parent id of
                        ' this shooter's result row.
                        risultato = tab.Rows(0)(0)

                    End If
                    adp.Dispose()

                    Dim campo As Integer
                    campo = Val(ds.Tables(0).Rows(c)(3))

                    ' Three cases: any other letter, series V, and series F. Column names are
                    ' built from the series letter, for example series K reads PosizioneK, BuoniK,
                    ' ZeriK, SerieK_1 and SerieK_2.
                    If ds.Tables(0).Rows(c)("serie") <> "F" Then
                        If ds.Tables(0).Rows(c)("serie") <> "V" Then

                            ' A stored position for this series is used as Posizione when present.
                            ' Otherwise the slot search below supplies it.
                            If IsDBNull(ds.Tables(0).Rows(c)("posizione" + ds.Tables(0).Rows(c)("serie"))) = False Then
                                insert_live_riga = "Insert Into risultatiriga (Progressivo, ProgressivoIscr, Reiscrizione, Posizione, Pettorale, Piattelli, TotaleBuoni, RisultatoPrecedente, TotalePiattelli, Flag1, Flag2, Flag3, FlagS, FlagStato) VALUES "
                                ' Tuple values follow insert_live_riga's column order: header id,
                                ' registration progressivo, re-registration, position, bib,
                                ' targets, hits, previous result, total targets, three flags,
                                ' FlagS and FlagStato.
                                risultatiriga = risultatiriga & "(" & segnaposto(parametririga, risultato.ToString) & " , " & segnaposto(parametririga, ds.Tables(0).Rows(c)(12).ToString) & " , " & segnaposto(parametririga, ds.Tables(0).Rows(c)(13).ToString) & " , "
                                risultatiriga = risultatiriga & segnaposto(parametririga, ds.Tables(0).Rows(c)("posizione" + ds.Tables(0).Rows(c)("serie")).ToString) + " , " + segnaposto(parametririga, ds.Tables(0).Rows(c)("pettorale1").ToString) + " , "
                                ' Piattelli is SerieX_1 padded or cut to exactly 25 characters,
                                ' then SerieX_2 appended. For example, "1101" gets 21 spaces
                                ' before the second part. RisultatoPrecedente is always 0.
                                ' TotalePiattelli is zeri + buoni, for example 5 + 20 = 25. A
                                ' shooter with no score yet gets empty targets and zero totals.
                                If IsDBNull(ds.Tables(0).Rows(c)("buoni" + ds.Tables(0).Rows(c)("serie").ToString.Trim)) = False Then
                                    risultatiriga = risultatiriga & " " & segnaposto(parametririga, Strings.Left(ds.Tables(0).Rows(c)("serie" + ds.Tables(0).Rows(c)("serie").ToString.Trim + "_1").ToString + spazivuoti(25), 25) + ds.Tables(0).Rows(c)("serie" + ds.Tables(0).Rows(c)("serie").ToString.Trim + "_2").ToString) + " , " + segnaposto(parametririga, ds.Tables(0).Rows(c)("buoni" + ds.Tables(0).Rows(c)("serie").ToString.Trim).ToString) + "  , 0 ,  " + segnaposto(parametririga, (ds.Tables(0).Rows(c)("zeri" + ds.Tables(0).Rows(c)("serie")) + ds.Tables(0).Rows(c)("buoni" + ds.Tables(0).Rows(c)("serie"))).ToString) + " , "
                                Else
                                    ' Literal values, so no parameters are added for an unscored
                                    ' shooter.
                                    risultatiriga = risultatiriga & " '' , 0 , 0 ,  0 , "
                                End If
                                ' Flag1, Flag2, Flag3 and FlagS are always NULL. FlagStato is the
                                ' heat's flag_stato.
                                risultatiriga = risultatiriga & " NULL , NULL ,NULL ,NULL , " + segnaposto(parametririga, ds.Tables(0).Rows(c)("flag_stato").ToString) + ") , "

                            Else
                                ' Searches the heat's six slots for the one holding this shooter,
                                ' and uses the slot number as Posizione; a shooter in
                                ' Progressivo3/Reiscrizione3 gets position 3. The query's join
                                ' ensures at least one slot matches.
                                For ciconewpos As Integer = 1 To 6   'numero massimo di serie

                                    If ds.Tables(0).Rows(c)("Progressivo" + ciconewpos.ToString.Trim) = ds.Tables(0).Rows(c)(12) _
                                        And ds.Tables(0).Rows(c)("Reiscrizione" + ciconewpos.ToString.Trim) = ds.Tables(0).Rows(c)(13).ToString Then
                                        insert_live_riga = "Insert Into risultatiriga (Progressivo, ProgressivoIscr, Reiscrizione, Posizione, Pettorale, Piattelli, TotaleBuoni, RisultatoPrecedente, TotalePiattelli, Flag1, Flag2, Flag3, FlagS, FlagStato) VALUES "
                                        risultatiriga = risultatiriga & "(" & segnaposto(parametririga, risultato.ToString) & " , " & segnaposto(parametririga, ds.Tables(0).Rows(c)(12).ToString) & " , " & segnaposto(parametririga, ds.Tables(0).Rows(c)(13).ToString) & " , "
                                        ' Here Posizione is written into the SQL as a literal
                                        ' number, not as a parameter.
                                        risultatiriga = risultatiriga & ciconewpos.ToString + " , " + segnaposto(parametririga, ds.Tables(0).Rows(c)("pettorale1").ToString) + " , "
                                        If IsDBNull(ds.Tables(0).Rows(c)("buoni" + ds.Tables(0).Rows(c)("serie").ToString.Trim)) = False Then
                                            risultatiriga = risultatiriga & " " & segnaposto(parametririga, Strings.Left(ds.Tables(0).Rows(c)("serie" + ds.Tables(0).Rows(c)("serie").ToString.Trim + "_1").ToString + spazivuoti(25), 25) + ds.Tables(0).Rows(c)("serie" + ds.Tables(0).Rows(c)("serie").ToString.Trim + "_2").ToString) + " , " + segnaposto(parametririga, ds.Tables(0).Rows(c)("buoni" + ds.Tables(0).Rows(c)("serie").ToString.Trim).ToString) + "  , 0 ,  " + segnaposto(parametririga, (ds.Tables(0).Rows(c)("zeri" + ds.Tables(0).Rows(c)("serie")) + ds.Tables(0).Rows(c)("buoni" + ds.Tables(0).Rows(c)("serie"))).ToString) + " , "

                                            risultatiriga = risultatiriga & " NULL , NULL ,NULL ,NULL , " + segnaposto(parametririga, ds.Tables(0).Rows(c)("flag_stato").ToString) + ") , "
                                        Else
                                            risultatiriga = risultatiriga & " '' , 0 , 0 ,  0 , "
                                            risultatiriga = risultatiriga & " NULL , NULL ,NULL ,NULL , " + segnaposto(parametririga, ds.Tables(0).Rows(c)("flag_stato").ToString) + ") , "
                                        End If
                                        ' Only the first matching slot produces a tuple, so each
                                        ' shooter adds at most one row per query row.
                                        Exit For
                                    End If
                                Next ciconewpos
                            End If
                        Else
                            ' Series V always takes its position from the slot number, with no
                            ' stored-position column.
                            For ciconewpos As Integer = 1 To 6   'numero massimo di serie

                                If ds.Tables(0).Rows(c)("Progressivo" + ciconewpos.ToString.Trim) = ds.Tables(0).Rows(c)(12) _
                                    And ds.Tables(0).Rows(c)("Reiscrizione" + ciconewpos.ToString.Trim) = ds.Tables(0).Rows(c)(13).ToString Then
                                    insert_live_riga = "Insert Into risultatiriga (Progressivo, ProgressivoIscr, Reiscrizione, Posizione, Pettorale, Piattelli, TotaleBuoni, RisultatoPrecedente, TotalePiattelli, Flag1, Flag2, Flag3, FlagS, FlagStato) VALUES "
                                    risultatiriga = risultatiriga & "(" & segnaposto(parametririga, risultato.ToString) & " , " & segnaposto(parametririga, ds.Tables(0).Rows(c)(12).ToString) & " , " & segnaposto(parametririga, ds.Tables(0).Rows(c)(13).ToString) & " , "
                                    risultatiriga = risultatiriga & ciconewpos.ToString + " , " + segnaposto(parametririga, ds.Tables(0).Rows(c)("pettorale1").ToString) + " , "
                                    ' In this branch targets and hits are read without a null
                                    ' check, and TotalePiattelli becomes "0" when zeri is null
                                    ' instead of zeri + buoni.
                                    risultatiriga += " " + segnaposto(parametririga, Strings.Left(ds.Tables(0).Rows(c)("serie" + ds.Tables(0).Rows(c)("serie").ToString.Trim + "_1").ToString + spazivuoti(25), 25) + ds.Tables(0).Rows(c)("serie" + ds.Tables(0).Rows(c)("serie").ToString.Trim + "_2").ToString) + " , " + segnaposto(parametririga, ds.Tables(0).Rows(c)("buoni" + ds.Tables(0).Rows(c)("serie").ToString.Trim).ToString) + "  , 0 ,  " + segnaposto(parametririga, If(IsDBNull(ds.Tables(0).Rows(c)("zeri" + ds.Tables(0).Rows(c)("serie"))), "0", (ds.Tables(0).Rows(c)("zeri" + ds.Tables(0).Rows(c)("serie")) + ds.Tables(0).Rows(c)("buoni" + ds.Tables(0).Rows(c)("serie"))).ToString)) + " , "
                                    risultatiriga = risultatiriga & " NULL , NULL ,NULL ,NULL , " + segnaposto(parametririga, ds.Tables(0).Rows(c)("flag_stato").ToString) + ") , "
                                    Exit For
                                End If
                            Next ciconewpos
                        End If
                    Else 'serie f
                        ' Series F takes its position from N_PosizioneF and its bib from
                        ' PettoraleF. When N_PosizioneF is null, no tuple is added for this
                        ' shooter.
                        If Not IsDBNull(ds.Tables(0).Rows(c)("n_posizione" + ds.Tables(0).Rows(c)("serie"))) Then
                            insert_live_riga = "Insert Into risultatiriga (Progressivo, ProgressivoIscr, Reiscrizione, Posizione, Pettorale, Piattelli, TotaleBuoni, RisultatoPrecedente, TotalePiattelli, Flag1, Flag2, Flag3, FlagS, FlagStato) VALUES "
                            risultatiriga = risultatiriga & "(" & segnaposto(parametririga, risultato.ToString) & " , " & segnaposto(parametririga, ds.Tables(0).Rows(c)(12).ToString) & " , " & segnaposto(parametririga, ds.Tables(0).Rows(c)(13).ToString) & " , "
                            risultatiriga = risultatiriga & segnaposto(parametririga, ds.Tables(0).Rows(c)("n_posizione" + ds.Tables(0).Rows(c)("serie")).ToString) + " , " + segnaposto(parametririga, ds.Tables(0).Rows(c)("pettoralef").ToString) + " , "
                            If IsDBNull(ds.Tables(0).Rows(c)("buoni" + ds.Tables(0).Rows(c)("serie").ToString.Trim)) = False Then
                                risultatiriga = risultatiriga & " " & segnaposto(parametririga, Strings.Left(ds.Tables(0).Rows(c)("serie" + ds.Tables(0).Rows(c)("serie").ToString.Trim + "_1").ToString + spazivuoti(25), 25) + ds.Tables(0).Rows(c)("serie" + ds.Tables(0).Rows(c)("serie").ToString.Trim + "_2").ToString) + " , " + segnaposto(parametririga, ds.Tables(0).Rows(c)("buoni" + ds.Tables(0).Rows(c)("serie").ToString.Trim).ToString) + "  , 0 ,  " + segnaposto(parametririga, (ds.Tables(0).Rows(c)("zeri" + ds.Tables(0).Rows(c)("serie")) + ds.Tables(0).Rows(c)("buoni" + ds.Tables(0).Rows(c)("serie"))).ToString) + " , "
                                risultatiriga = risultatiriga & " NULL , NULL ,NULL ,NULL , " + segnaposto(parametririga, ds.Tables(0).Rows(c)("flag_stato").ToString) + ") , "
                            Else
                                risultatiriga = risultatiriga & " '' , 0 , 0 ,  0 , "
                                risultatiriga = risultatiriga & " NULL , NULL ,NULL ,NULL , " + segnaposto(parametririga, ds.Tables(0).Rows(c)("flag_stato").ToString) + ") , "
                            End If

                        End If
                    End If
                    ' Clears Flag_Nomi on the local heat rows matching this row. OleDb binds "?"
                    ' by position, not by name, so the AddWithValue calls must stay in the same
                    ' order as the placeholders.
                    sql = "Update batterie set Flag_Nomi = 0 where Flag_Nomi = 1 "
                    sql = sql & " and Anno = ? and "
                    sql = sql & " Gara = ? and "
                    sql = sql & " Giorno = ? and "
                    sql = sql & " Batteria = ? and "
                    sql = sql & " Serie = ? and "
                    sql = sql & " Squadra = ?  "
                    Dim cmd5 As OleDb.OleDbCommand
                    ' Once opened here, connessione1 stays open until the end of the method.
                    If connessione1.State = ConnectionState.Closed Then connessione1.Open()
                    cmd5 = New OleDb.OleDbCommand(sql, connessione1)
                    cmd5.Parameters.AddWithValue("@anno", ds.Tables(0).Rows(c)(0).ToString)
                    cmd5.Parameters.AddWithValue("@gara", ds.Tables(0).Rows(c)(1).ToString)
                    cmd5.Parameters.AddWithValue("@giorno", ds.Tables(0).Rows(c)(3).ToString)
                    cmd5.Parameters.AddWithValue("@batteria", ds.Tables(0).Rows(c)(5).ToString)
                    cmd5.Parameters.AddWithValue("@serie", ds.Tables(0).Rows(c)(7).ToString)
                    cmd5.Parameters.AddWithValue("@squadra", ds.Tables(0).Rows(c)(9).ToString)
                    cmd5.ExecuteNonQuery()
                Next c

                ' If an inserted tuple hits an existing unique key in risultatiriga, that row's
                ' listed columns take the incoming values. Running the import again therefore
                ' refreshes rows already written.
                insinsert = " ON DUPLICATE KEY UPDATE "
                insinsert = insinsert & " Progressivo = values(progressivo) , ProgressivoIscr = values(progressivoiscr), Reiscrizione = values(reiscrizione) , "
                insinsert = insinsert & " Posizione =values(posizione) ,Pettorale = values(pettorale) , "
                insinsert = insinsert & " FlagStato =  values(flagstato) ,  "
                insinsert = insinsert + " Piattelli = values(piattelli) , TotaleBuoni = values(totalebuoni) , RisultatoPrecedente =values(risultatoprecedente), TotalePiattelli = values(totalepiattelli)  "

                ' Every tuple ends with " , ", so cutting the last 3 characters leaves a valid
                ' VALUES list; "(@r0 , …) , (@r9 , …) , " becomes "(@r0 , …) , (@r9 , …)". A
                ' length of 3 or less means no tuple was added, and nothing is sent.
                If risultatiriga.Length > 3 Then
                    insertriga = insert_live_riga + Strings.Left(risultatiriga, risultatiriga.Length - 3) + insinsert
                    If connessioneLive.State = ConnectionState.Closed Then connessioneLive.Open()

                    Dim cmdlivews As MySqlCommand = New MySqlCommand(insertriga, connessioneLive)
                    ' Values are bound in list order, so index ip matches the "@r" name that
                    ' segnaposto returned for the same value.
                    For ip As Integer = 0 To parametririga.Count - 1
                        cmdlivews.Parameters.AddWithValue("@r" & ip.ToString(), parametririga(ip))
                    Next
                    ' All result rows go out in one statement. An exception before this point
                    ' leaves the headers already inserted and the Flag_Nomi changes already made,
                    ' but writes no result rows.
                    cmdlivews.ExecuteNonQuery()
                End If
            End If

        Catch ex As Exception
            ' Adds an error line to the elaborazioni list with the start time, a description and
            ' the exception message.
            Dim listel As ListViewItem = New ListViewItem
            listel.Text = "Ordine di tiro"
            listel.SubItems.Add(datainizio.ToString)
            listel.SubItems.Add("Importazione risultati serie non numeriche")
            listel.SubItems.Add("ERROR - " & ex.Message)

            elaborazioni.Items.Add(listel)

            ' Sends the same four values to the error log, reading them back from the list item
            ' just added, with the time converted back to a date.
            scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, CDate(elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(1).Text), elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(3).Text)
            connessione1.Close()
            If connessioneLive.State = ConnectionState.Open Then connessioneLive.Close()
            ' Leaves at once, skipping the normal close below, which is why both connections are
            ' closed here.
            Exit Sub
        End Try

        ' Normal path: closes both connections whatever their use during the run.
        If connessioneLive.State = ConnectionState.Open Then connessioneLive.Close()
        connessione1.Close()

    End Sub

    Private Shared Function segnaposto(valori As List(Of Object), valore As Object) As String
        valori.Add(valore)
        Return "@r" & (valori.Count - 1).ToString()
    End Function

End Class
