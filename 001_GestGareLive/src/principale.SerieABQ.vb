Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Data.OleDb
Imports iText.Kernel.Pdf
Imports iText.Layout
Imports iText.Layout.Element
Imports iText.Kernel.Font
Imports iText.IO.Font.Constants
Imports iText.Layout.Properties
Imports System
Partial Public Class principale
    Inherits System.Windows.Forms.Form

#Region "LeggiRisultatiSerieABQ"

    ''' <summary>
    ''' Uploads results for series A, B and Q of competitions running today. It reads them from the
    ''' local Access file, finds or creates one header per series in risultatitestata on the live
    ''' MySQL database, and sends every shooter row to risultatiriga in one upsert. After that, the
    ''' Flag_Risultati of the matching local batteries is cleared.
    ''' </summary>
    Private Sub leggi_risultati_serie_a_b_q()
        Dim i As Long

        Dim sqlstringaccess As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        Dim cnnaccess As OleDbConnection
        Dim sql As String

        Dim comandouaccess As OleDbCommand
        Dim dataadapteraccess As OleDbDataAdapter
        Dim datasetaccess As DataSet
        Dim start As Date
        Dim ora_inizio As Date
        ora_inizio = Now
        cnnaccess = New OleDbConnection(sqlstringaccess)
        start = Now
        elaborazione.Text = "Importazione risultati ..."
        ' The live database name is the licence code, so each licence writes to its own schema.
        Dim stringalive As String = "server=results.example;database=" & codicelicenza & ";user id=root;password=<password>;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"

        Dim cnnlive As New MySqlConnection(stringalive)

        Try
            ' Rows are read by position below (0 anno, 1 gara, 2 DataG, 3 Giorno, 4 Campo, 5
            ' batteria, 7 Serie, 9 Squadra, 11 GruppoFinaleISSF, 12 Progressivo, 13 reiscrizione)
            ' and also by name (N_PosizioneN, PettoraleN, barrage, americano1, flag_stato), so
            ' reordering or renaming columns breaks the upload. A shooter gets one row for each of
            ' the six battery slots that matches him.
            sql = "select programma.anno, programma.gara, ((programma.data_inizio) + batterie.giorno - 1) as DataG, batterie.Giorno,  batterie.Campo, Batterie.batteria, Batterie.BatteriaInternet,
batterie.Serie, batterie.Orario, batterie.Squadra, batterie.MatPom, batterie.GruppoFinaleISSF, iscrizioni.Progressivo, iscrizioni.reiscrizione, iscrizioni.N_Posizione1,
iscrizioni.N_Posizione2, iscrizioni.N_Posizione3, iscrizioni.N_Posizione1, iscrizioni.Pettorale1,
programma.piattelliserie, batterie.flag_stato,risultati.barrage, risultati.americano1, iscrizioni.Pettorale2, iscrizioni.Pettorale3 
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
 and not isnumeric(batterie.serie)  and (batterie.serie = ""A"" or batterie.serie = ""B"" or batterie.serie = ""Q"") and 
 programma.data_inizio <= #" & prepara_data_now(Now) & "# and programma.data_fine >= #" & prepara_data_now(Now) & "#  
order by programma.anno, programma.gara, batterie.giorno,batterie.campo,batterie.batteria, batterie.serie"

            datasetaccess = New DataSet
            dataadapteraccess = New OleDbDataAdapter
            comandouaccess = New OleDbCommand

            comandouaccess.Connection = cnnaccess
            comandouaccess.CommandType = CommandType.Text
            comandouaccess.CommandText = sql
            dataadapteraccess.SelectCommand = comandouaccess
            ' Fill opens the closed connection and closes it again afterwards, which is why the
            ' update loop below has to open cnnaccess itself.
            dataadapteraccess.Fill(datasetaccess, "programma")
            ' When today has no A, B or Q rows, the live connection is never opened and nothing is
            ' written.
            If datasetaccess.Tables(0).Rows.Count > 0 Then
                cnnlive.Open()
                Dim stringa_insert_riga As String
                Dim stringa_insert_riga_values As String
                Dim stringa_on_duplicate_key_update As String
                Dim stringafinale As String
                Dim stringaflag As String


                Dim ora As String
                Dim minuti As String


                stringa_insert_riga_values = ""
                stringa_on_duplicate_key_update = ""
                stringa_insert_riga = ""

                ' One command collects the parameters of every row. Each name carries the row
                ' index as a suffix (row 0 gets @iscr0, row 1 gets @iscr1), so names stay unique
                ' in the single final statement.
                Dim comandoinsert2 = New MySqlCommand
                ' The local flag updates are only collected here. They run after the upload.
                Dim aggiornamenti As New List(Of OleDbCommand)

                ' Fallback start time in "HH.mm" form, for example 9:05 becomes "09.05". It is
                ' computed once, so every header created in this run gets the same time.
                Dim ore As String = Strings.Right("00" & Now.TimeOfDay.Hours.ToString, 2)
                minuti = Strings.Right("00" & Now.TimeOfDay.Minutes.ToString, 2)
                ora = ore & "." & minuti

                For conteggio = 0 To datasetaccess.Tables(0).Rows.Count() - 1
                    If cnnlive.State = 0 Then
                        cnnlive.Open()
                    End If
                    elaborazione.Text = "Importazione risultati " & conteggio.ToString & " di " & datasetaccess.Tables(0).Rows.Count.ToString

                    ' A header is identified by these seven fields. A later row of the same series
                    ' finds it and reuses its id instead of inserting a duplicate.
                    sql = "select progressivo from risultatitestata where Anno = @anno and "
                    sql = sql & " Gara = @gara and "
                    sql = sql & " DataG = @datag and "
                    sql = sql & " Giorno = @giorno and "
                    sql = sql & " Campo = @campo and "
                    sql = sql & " Batteria = @batteria and "
                    sql = sql & " Serie = @serie"
                    Dim adaptervecchio = New MySqlDataAdapter
                    adaptervecchio.SelectCommand = New MySqlCommand(sql, cnnlive)
                    adaptervecchio.SelectCommand.Parameters.AddWithValue("@anno", datasetaccess.Tables(0).Rows(conteggio).Item(0))
                    adaptervecchio.SelectCommand.Parameters.AddWithValue("@gara", datasetaccess.Tables(0).Rows(conteggio).Item(1))
                    adaptervecchio.SelectCommand.Parameters.AddWithValue("@datag", convertidata(datasetaccess.Tables(0).Rows(conteggio).Item(2).ToString))
                    adaptervecchio.SelectCommand.Parameters.AddWithValue("@giorno", datasetaccess.Tables(0).Rows(conteggio).Item(3))
                    adaptervecchio.SelectCommand.Parameters.AddWithValue("@campo", datasetaccess.Tables(0).Rows(conteggio).Item(4))
                    adaptervecchio.SelectCommand.Parameters.AddWithValue("@batteria", datasetaccess.Tables(0).Rows(conteggio).Item(5))
                    adaptervecchio.SelectCommand.Parameters.AddWithValue("@serie", datasetaccess.Tables(0).Rows(conteggio).Item(7).ToString)
                    Dim datatablevecchio = New DataTable
                    adaptervecchio.Fill(datatablevecchio)

                    If datatablevecchio.Rows.Count = 0 Then
                        ' The VALUES list is built from source columns 0-10 as quoted text, and
                        ' column 11 is bound as @gruppo. Column 2 goes through convertidata.
                        ' Column 6 takes the Batteria value from column 5. An empty Orario (column
                        ' 8) falls back to the run time. The other columns pass through
                        ' prepara_sql.
                        sql = "insert into risultatitestata (Anno, Gara, DataG, Giorno, Campo, Batteria, BatteriaInternet, Serie, Orario, Squadra, MattinaPomeriggio, GruppoFinaleISSF) VALUES ("
                        Dim datatableinsert As DataTable
                        For indice = 0 To 11
                            If indice = 11 Then
                                sql = sql & "@gruppo "
                            Else
                                If indice = 2 Then
                                    sql = sql & "'" & convertidata(datasetaccess.Tables(0).Rows(conteggio).Item(indice).ToString) & "' "
                                Else
                                    If indice = 8 Then
                                        If datasetaccess.Tables(0).Rows(conteggio).Item(indice).ToString = "" Then
                                            sql = sql & "'" & ora & "' "
                                        Else
                                            sql = sql & "'" & prepara_sql(datasetaccess.Tables(0).Rows(conteggio).Item(indice).ToString) & "' "
                                        End If
                                    Else
                                        If indice = 6 Then
                                            sql = sql & "'" & prepara_sql(datasetaccess.Tables(0).Rows(conteggio).Item(5).ToString) & "' "
                                        Else
                                            sql = sql & "'" & prepara_sql(datasetaccess.Tables(0).Rows(conteggio).Item(indice).ToString) & "' "
                                        End If
                                    End If
                                End If
                            End If
                            ' No comma after the eleventh value, so the list closes cleanly before
                            ' ")".
                            If indice <> 11 Then
                                sql = sql & " , "
                            End If
                        Next
                        sql = sql & ")"
                        Dim comandoinsert = New MySqlCommand(sql, cnnlive)
                        ' An empty GruppoFinaleISSF is stored as "0".
                        comandoinsert.Parameters.AddWithValue("@gruppo", IIf(datasetaccess.Tables(0).Rows(conteggio).Item(11).ToString = "", "0", datasetaccess.Tables(0).Rows(conteggio).Item(11).ToString))
                        comandoinsert.ExecuteNonQuery()

                        ' LAST_INSERT_ID returns the id generated by this connection's most recent
                        ' insert, which is the header just written.
                        sql = "Select LAST_INSERT_ID()"
                        Dim MySqlDataAdapter = New MySqlDataAdapter
                        MySqlDataAdapter.SelectCommand = New MySqlCommand(sql, cnnlive)
                        datatableinsert = New DataTable
                        MySqlDataAdapter.Fill(datatableinsert)
                        If datatableinsert.Rows.Count > 0 Then
                            ' i carries the header id into the result row built below.
                            i = datatableinsert.Rows(0).Item(0)
                        End If
                        MySqlDataAdapter.Dispose()
                    Else
                        i = datatablevecchio.Rows(0).Item(0)
                    End If
                    adaptervecchio.Dispose()
                    ' The statement head is the same fixed text on every pass. Only the values
                    ' part grows.
                    stringa_insert_riga = "Insert Into risultatiriga (Progressivo, ProgressivoIscr, Reiscrizione, Posizione, Pettorale, Piattelli, TotaleBuoni, RisultatoPrecedente, TotalePiattelli, Flag1, Flag2, Flag3, FlagS, FlagStato) VALUES "
                    ' Each tuple starts with the header id written as a literal number, followed
                    ' by the shooter's registration keys bound as parameters.
                    stringa_insert_riga_values = stringa_insert_riga_values & "(" & i.ToString & " , @iscr" & conteggio.ToString & " , @reiscr" & conteggio.ToString & " , "
                    comandoinsert2.Parameters.AddWithValue("@iscr" & conteggio.ToString, datasetaccess.Tables(0).Rows(conteggio).Item(12))
                    comandoinsert2.Parameters.AddWithValue("@reiscr" & conteggio.ToString, datasetaccess.Tables(0).Rows(conteggio).Item(13))
                    ' The source column suffix comes from Giorno. For example, Giorno 2 reads
                    ' N_Posizione2 and Pettorale2. Only 1 to 3 match selected columns. Any other
                    ' value throws, and the Catch below handles it.
                    Dim posizione As Integer = Val(datasetaccess.Tables(0).Rows(conteggio).Item(3))

                    stringa_insert_riga_values = stringa_insert_riga_values & "@pos" & conteggio.ToString & " , @pett" & conteggio.ToString & " , "
                    comandoinsert2.Parameters.AddWithValue("@pos" & conteggio.ToString, datasetaccess.Tables(0).Rows(conteggio).Item("n_posizione" & posizione))
                    comandoinsert2.Parameters.AddWithValue("@pett" & conteggio.ToString, datasetaccess.Tables(0).Rows(conteggio).Item("pettorale" & posizione))
                    stringaflag = ""
                    ' The Piattelli text is one "1" for each counted shot: barrage for series A,
                    ' americano1 for B and Q. For example, barrage 3 gives "111", and a null count
                    ' gives "" with length 0.
                    If datasetaccess.Tables(0).Rows(conteggio).Item("serie").ToString = "A" Then
                        For indicebarrage = 1 To IIf(IsDBNull(datasetaccess.Tables(0).Rows(conteggio).Item("barrage")) = False, datasetaccess.Tables(0).Rows(conteggio).Item("barrage"), 0)
                            stringaflag = stringaflag & "1"
                        Next
                    Else
                        For indicebarrage = 1 To IIf(IsDBNull(datasetaccess.Tables(0).Rows(conteggio).Item("americano1")) = False, datasetaccess.Tables(0).Rows(conteggio).Item("americano1"), 0)
                            stringaflag = stringaflag & "1"
                        Next
                    End If
                    ' Piattelli takes the "1" string, TotaleBuoni takes its length, and
                    ' RisultatoPrecedente and TotalePiattelli are 0. For example, "111" gives
                    ' TotaleBuoni 3.
                    stringa_insert_riga_values = stringa_insert_riga_values & " '" & stringaflag & "' , " & stringaflag.Length.ToString & "  , 0 ,  0 , "
                    ' Flag1, Flag2, Flag3 and FlagS are sent as NULL. Every tuple ends in ") , ",
                    ' and the trailing separator is cut before sending.
                    stringa_insert_riga_values = stringa_insert_riga_values & " NULL , NULL ,NULL ,NULL , @stato" & conteggio.ToString & ") , "
                    comandoinsert2.Parameters.AddWithValue("@stato" & conteggio.ToString, datasetaccess.Tables(0).Rows(conteggio).Item("flag_stato").ToString)

                    ' OleDb binds "?" by position and ignores the names. The AddWithValue calls
                    ' must stay in the same order as the placeholders.
                    sql = "Update batterie set Flag_Risultati = 0 where Flag_Risultati = 1 "
                    sql = sql & " and Anno = ? and "
                    sql = sql & " Gara = ? and "
                    sql = sql & " Giorno = ? and "
                    sql = sql & " Batteria = ? and "
                    sql = sql & " Serie = ? and "
                    sql = sql & " Squadra = ?  "
                    ' The adapter left this connection closed, so it is opened on the first pass
                    ' and stays open for the deferred updates.
                    If cnnaccess.State = 0 Then
                        cnnaccess.Open()
                    End If

                    Dim comandoupdate As New OleDbCommand(sql, cnnaccess)
                    comandoupdate.Parameters.AddWithValue("@anno", datasetaccess.Tables(0).Rows(conteggio).Item(0))
                    comandoupdate.Parameters.AddWithValue("@gara", datasetaccess.Tables(0).Rows(conteggio).Item(1))
                    comandoupdate.Parameters.AddWithValue("@giorno", datasetaccess.Tables(0).Rows(conteggio).Item(3))
                    comandoupdate.Parameters.AddWithValue("@batteria", datasetaccess.Tables(0).Rows(conteggio).Item(5))
                    comandoupdate.Parameters.AddWithValue("@serie", datasetaccess.Tables(0).Rows(conteggio).Item(7))
                    comandoupdate.Parameters.AddWithValue("@squadra", datasetaccess.Tables(0).Rows(conteggio).Item(9))
                    aggiornamenti.Add(comandoupdate)

                Next

                ' Flag1, Flag2, Flag3 and FlagS are missing from the update list. An existing row
                ' keeps its stored flags, and only the listed columns are overwritten.
                stringa_on_duplicate_key_update = " ON DUPLICATE KEY UPDATE "
                stringa_on_duplicate_key_update = stringa_on_duplicate_key_update & " Progressivo = values(progressivo) , ProgressivoIscr = values(progressivoiscr), Reiscrizione = values(reiscrizione) , "
                stringa_on_duplicate_key_update = stringa_on_duplicate_key_update & " Posizione =values(posizione) ,Pettorale = values(pettorale) , "
                stringa_on_duplicate_key_update = stringa_on_duplicate_key_update & " FlagStato =  values(flagstato) ,  "
                stringa_on_duplicate_key_update = stringa_on_duplicate_key_update & " Piattelli = values(piattelli) , TotaleBuoni = values(totalebuoni) , RisultatoPrecedente =values(risultatoprecedente), TotalePiattelli = values(totalepiattelli)  "

                ' Strings.Left drops the final " , " and keeps the closing ")". At least one tuple
                ' always exists here, because every source row adds one.
                stringafinale = stringa_insert_riga & Strings.Left(stringa_insert_riga_values, stringa_insert_riga_values.Length - 3) & stringa_on_duplicate_key_update

                If cnnlive.State = 0 Then
                    cnnlive.Open()
                End If
                ' All tuples and their parameters go out as one statement. If it fails, execution
                ' jumps to the Catch before any local flag is cleared.
                comandoinsert2.CommandText = stringafinale
                comandoinsert2.Connection = cnnlive
                comandoinsert2.ExecuteNonQuery()
                ' The squads are marked as sent only once their rows are stored, so a failed upload is sent again.
                For Each aggiornamento As OleDbCommand In aggiornamenti
                    aggiornamento.ExecuteNonQuery()
                Next
            End If
        Catch ex As Exception
            ' Any failure adds one ERROR line to the on-screen log and copies that line to the
            ' error log. It then closes both connections and skips the rest of the run. Headers
            ' already inserted and rows already uploaded stay in place.
            Dim item As New ListViewItem

            item.Text = "Ordine di tiro"
            item.SubItems.Add(start.ToString)
            item.SubItems.Add("Importazione risultati serie a b q")
            item.SubItems.Add("ERROR - " & ex.Message)
            elaborazioni.Items.Add(item)
            ' The fields of the item just added are passed to the error log as their displayed
            ' text.
            scrivilogerrori(elaborazioni.Items.Item(elaborazioni.Items.Count() - 1).Text, elaborazioni.Items.Item(elaborazioni.Items.Count() - 1).SubItems.Item(1).Text, elaborazioni.Items.Item(elaborazioni.Items.Count() - 1).SubItems.Item(2).Text, elaborazioni.Items.Item(elaborazioni.Items.Count() - 1).SubItems.Item(3).Text)
            cnnaccess.Close()
            If cnnlive.State = ConnectionState.Open Then cnnlive.Close()
            Exit Sub
        End Try
        ' On success the live connection is closed here. The Access connection is closed right
        ' after.
        If cnnlive.State = ConnectionState.Open Then
            cnnlive.Close()
        End If


        cnnaccess.Close()
    End Sub

#End Region

End Class
