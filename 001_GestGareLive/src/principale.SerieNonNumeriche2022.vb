Imports System.Collections.Generic
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient

Partial Public Class principale
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Copies the current results of today's competitions from the local Access database to the
    ''' MySQL results server. Each selected row finds or creates a header in risultatitestata and
    ''' adds one row group to a single multi-row insert into risultatiriga. It also queues an Access
    ''' update that clears that heat's Flag_Risultati. The Access flags are cleared only after the
    ''' MySQL insert has run. Any exception is logged to the elaborazioni list and the error log
    ''' before both connections are closed.
    ''' </summary>
    Private Sub leggi_risultati_serie_non_numeriche_2022()
        Dim k As Long
        Dim comm As MySqlDataAdapter
        Dim mydatat As New DataTable
        Dim comm2 As OleDbCommand
        Dim query As String
        Dim ora As Date
        Dim ConnS As String

        ' Jet OLE DB connection string built on the file path in xDataBase. The same connection
        ' serves the initial Fill and the later flag updates.
        ConnS = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Me.xDataBase
        ora = Now
        Dim ConnessioneAccess As OleDbConnection = New OleDbConnection(ConnS)
        Dim orario_partenza As Date
        orario_partenza = Now
        elaborazione.Text = "Importazione risultati ..."

        Dim stringaconnessione As String
        ' The MySQL database is chosen by codicelicenza. With pooling off, every Open starts a new
        ' session, and SslMode=Required demands an encrypted link.
        stringaconnessione = "server=results.example;database=" & codicelicenza & ";user id=root;password=YOUR_DB_PASSWORD;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"

        Dim ConnessioneMysql As MySqlConnection = New MySqlConnection(stringaconnessione)

        Try

            ' Joins competition, heat, entry and result rows of the same year and competition. An
            ' entry is kept only where it sits in one of the heat's six slots
            ' (ProgressivoN/ReiscrizioneN). Only series W, Z, C, D, E and H with Flag_Risultati =
            ' 1 are taken, for competitions whose start-to-end range contains today, with dates
            ' written as Access #...# literals. DataG is the start date plus Giorno - 1, so Giorno
            ' 1 is the start date and Giorno 3 is two days later. Later code reads columns 0 to 13
            ' by position, so the select order must stay fixed.
            query = "select programma.anno, programma.gara, ((programma.data_inizio) + batterie.giorno - 1) as DataG, batterie.Giorno, " & _
                     " batterie.Campo, Batterie.batteria, Batterie.BatteriaInternet," & vbCrLf & _
                     "batterie.Serie, batterie.Orario, batterie.Squadra, batterie.MatPom, batterie.GruppoFinaleISSF, iscrizioni.Progressivo, iscrizioni.reiscrizione, iscrizioni.N_Posizione1," & vbCrLf & _
                     "iscrizioni.N_Posizione2, iscrizioni.N_Posizione3, iscrizioni.N_PosizioneF, iscrizioni.PettoraleF," & vbCrLf & _
                     "programma.piattelliserie, batterie.flag_stato,risultati2.SerieC_1,risultati2.SerieC_2, risultati2.BuoniC, risultati2.ZeriC, risultati2.SerieD_1," & vbCrLf & _
                     "risultati2.SerieD_2, risultati2.BuoniD, risultati2.ZeriD,risultati2.SerieE_1,risultati2.SerieE_2, risultati2.BuoniE, risultati2.ZeriE," & vbCrLf & _
                     "risultati2.SerieW_1,risultati2.SerieW_2, risultati2.BuoniW, risultati2.ZeriW, risultati2.SerieZ_1, risultati2.SerieZ_2, risultati2.BuoniZ, risultati2.ZeriZ," & vbCrLf & _
                     "Batterie.Serie1,Batterie.Progressivo1, Batterie.Reiscrizione1, Batterie.Serie2, Batterie.Progressivo2, Batterie.Reiscrizione2," & vbCrLf & _
                     "Batterie.Serie3, Batterie.Progressivo3, Batterie.Reiscrizione3, Batterie.Serie4, Batterie.Progressivo4, Batterie.Reiscrizione4, Batterie.Serie5, Batterie.Progressivo5, Batterie.Reiscrizione5, Batterie.Serie6," & vbCrLf & _
                     "Batterie.Progressivo6, Batterie.Reiscrizione6, PettSemiFinale, PettFinale, S_OFFSEMI, S_OFFSEMIOK, InizioISSF, S_OFFFINALEOK, S_OFFFINALE" & vbCrLf & _
                     "From programma, batterie, iscrizioni, risultati2 Where" & vbCrLf & _
                     "programma.Anno = batterie.anno And programma.Gara = batterie.gara And" & vbCrLf & _
                     "programma.Anno = iscrizioni.anno And programma.Gara = iscrizioni.gara And" & vbCrLf & _
                     "programma.Anno = risultati2.anno And programma.Gara = risultati2.gara And" & vbCrLf & _
                     "risultati2.progressivo =  iscrizioni.progressivo and risultati2.reiscrizione = iscrizioni.reiscrizione and" & vbCrLf & _
                     "((batterie.progressivo1 = iscrizioni.progressivo And batterie.reiscrizione1 = iscrizioni.reiscrizione) Or" & vbCrLf & _
                     "(batterie.progressivo2 = iscrizioni.progressivo And batterie.reiscrizione2 = iscrizioni.reiscrizione) Or" & vbCrLf & _
                     "(batterie.progressivo3 = iscrizioni.progressivo And batterie.reiscrizione3 = iscrizioni.reiscrizione) Or" & vbCrLf & _
                     "(batterie.progressivo4 = iscrizioni.progressivo And batterie.reiscrizione4 = iscrizioni.reiscrizione) Or" & vbCrLf & _
                     "(batterie.progressivo5 = iscrizioni.progressivo And batterie.reiscrizione5 = iscrizioni.reiscrizione) Or" & vbCrLf & _
                     "(batterie.progressivo6 = iscrizioni.progressivo And batterie.reiscrizione6 = iscrizioni.reiscrizione))" & vbCrLf & _
                     "and batterie.serie  in (""W"",""Z"",""C"",""D"",""E"", ""H"") and batterie.flag_risultati = 1 and" & vbCrLf & _
                     " programma.data_inizio <= #" & prepara_data_now(Now) & "# and programma.data_fine >= #" & prepara_data_now(Now) & "#  " & vbCrLf & _
                     "order by programma.anno, programma.gara, batterie.giorno,batterie.campo,batterie.batteria, batterie.serie"


            Dim dataSet2 As New DataSet
            Dim dataadapter2 As New OleDbDataAdapter
            Dim commanddb2 As New OleDbCommand

            commanddb2.Connection = ConnessioneAccess
            commanddb2.CommandType = CommandType.Text
            commanddb2.CommandText = query

            dataadapter2.SelectCommand = commanddb2

            ' Holds the last year/competition pair seen, so the delete below runs once per pair.
            ' Starting at 0 makes the first row trigger it whenever its year is nonzero.
            Dim anno_precedente As Integer = 0
            Dim gara_precedente As Integer = 0
            ' Fill opens the closed Access connection and closes it again, so the connection is
            ' still closed afterwards and is opened later, when the first update is prepared.
            dataadapter2.Fill(dataSet2, "programma")
            ' With no rows, nothing is sent and the MySQL connection is never opened.
            If dataSet2.Tables(0).Rows.Count > 0 Then
                leggi_risultati_new()
                ConnessioneMysql.Open()
                ' valuesMySql gathers one "( ... ) , " group per detail row across the whole loop,
                ' and parametriMySql holds the matching @vN parameters; together they become one
                ' statement after the loop. aggiornamenti holds the Access updates, which wait
                ' until that statement has run.
                Dim valuesMySql As String = "", updateMySql As String = "", replaceMySql As String = ""
                Dim parametriMySql As New List(Of MySqlParameter)
                Dim aggiornamenti As New List(Of OleDbCommand)
                Dim testo, campodelete As String
                Dim Orario As String = ""


                ' Current time as HH.mm with two-digit padding, so 9:05 becomes "09.05". It is
                ' computed once and used as the header Orario when a heat has none.
                Orario = Strings.Right("00" & Now.TimeOfDay.Hours.ToString, 2) & "." & Strings.Right("00" & Now.TimeOfDay.Minutes.ToString, 2)

                Dim conta As Integer
                ' Rows arrive in query order, which keeps each year and competition together. The
                ' progress text counts from 0.
                For conta = 0 To dataSet2.Tables(0).Rows.Count - 1

                    ' Reopens the MySQL connection if it is found closed, so each iteration starts
                    ' with an open connection.
                    If ConnessioneMysql.State = ConnectionState.Closed Then
                        ConnessioneMysql.Open()
                    End If
                    elaborazione.Text = "Importazione risultati " & conta.ToString & " di " & dataSet2.Tables(0).Rows.Count.ToString
                    ' Looks for an existing header with the same year, competition, date, day,
                    ' field, heat and series. Its progressivo becomes k, the key that links every
                    ' detail row to its header.
                    query = "select progressivo from risultatitestata where Anno = @Anno and "
                    query = query & " Gara = @Gara and "
                    query = query & " DataG = @DataG and "
                    query = query & " Giorno = @Giorno and "
                    query = query & " Campo = @Campo and "
                    query = query & " Batteria = @Batteria and "
                    query = query & " Serie = @Serie"
                    If dataSet2.Tables(0).Rows(conta)(7).ToString.Trim = "E" Then
                        Console.Write("CIAO")
                    End If
                    If dataSet2.Tables(0).Rows(conta)(12) = 111 Then
                        Console.Write("CIAO")
                    End If
                    comm = New MySqlDataAdapter()
                    comm.SelectCommand = New MySqlCommand(query, ConnessioneMysql)
                    comm.SelectCommand.Parameters.AddWithValue("@Anno", dataSet2.Tables(0).Rows(conta)(0))
                    comm.SelectCommand.Parameters.AddWithValue("@Gara", dataSet2.Tables(0).Rows(conta)(1))
                    ' DataG passes through convertidata both here and in the insert below, so a
                    ' header inserted in one run is matched by this lookup in the next.
                    comm.SelectCommand.Parameters.AddWithValue("@DataG", convertidata(dataSet2.Tables(0).Rows(conta)(2).ToString))
                    comm.SelectCommand.Parameters.AddWithValue("@Giorno", dataSet2.Tables(0).Rows(conta)(3))
                    comm.SelectCommand.Parameters.AddWithValue("@Campo", dataSet2.Tables(0).Rows(conta)(4))
                    comm.SelectCommand.Parameters.AddWithValue("@Batteria", dataSet2.Tables(0).Rows(conta)(5))
                    comm.SelectCommand.Parameters.AddWithValue("@Serie", dataSet2.Tables(0).Rows(conta)(7).ToString)

                    ' A new table for each row keeps the previous lookup's result from being read
                    ' as this row's header.
                    mydatat = New DataTable
                    comm.Fill(mydatat)

                    ' No header yet: one is inserted from columns 0 to 11, whose order matches the
                    ' insert's column list.
                    If mydatat.Rows.Count = 0 Then

                        query = "insert into risultatitestata (Anno, Gara, DataG, Giorno, Campo, Batteria, BatteriaInternet, Serie, Orario, Squadra, MattinaPomeriggio, GruppoFinaleISSF) VALUES ("

                        Dim commmysql As New MySqlCommand()
                        commmysql.Connection = ConnessioneMysql
                        Dim contz As Integer
                        ' Builds @p0 to @p11, one per column, with these exceptions. Column 2 is
                        ' the converted date, and column 8 is the heat time or the current Orario
                        ' when empty. Column 6, BatteriaInternet, takes the Batteria value from
                        ' column 5, and column 11, GruppoFinaleISSF, becomes 0 when empty.
                        ' Everything else is sent as text.
                        For contz = 0 To 11
                            Dim valore As Object
                            If contz = 2 Then
                                valore = convertidata(dataSet2.Tables(0).Rows(conta)(contz).ToString)
                            Else
                                If contz = 8 Then
                                    If dataSet2.Tables(0).Rows(conta)(contz).ToString = "" Then
                                        valore = Orario
                                    Else
                                        valore = dataSet2.Tables(0).Rows(conta)(contz).ToString
                                    End If
                                Else
                                    If contz = 6 Then
                                        valore = dataSet2.Tables(0).Rows(conta)(5).ToString
                                    Else
                                        If contz = 11 Then
                                            ' A DBNull cell gives an empty ToString, so a missing
                                            ' group is stored as 0 rather than as text.
                                            valore = IIf(dataSet2.Tables(0).Rows(conta)(contz).ToString = "", 0, dataSet2.Tables(0).Rows(conta)(contz))
                                        Else
                                            valore = dataSet2.Tables(0).Rows(conta)(contz).ToString
                                        End If
                                    End If
                                End If
                            End If
                            query = query & "@p" & contz.ToString & " "
                            commmysql.Parameters.AddWithValue("@p" & contz.ToString, valore)
                            ' A comma goes between placeholders but not after the last, giving
                            ' "... @p10 , @p11 )".
                            If contz <> 11 Then
                                query = query & " , "
                            End If
                        Next contz
                        query = query & ")"
                        commmysql.CommandText = query
                        commmysql.ExecuteNonQuery()
                        ' LAST_INSERT_ID belongs to the session, so it must run on the same open
                        ' connection right after the insert to return the new header's key.
                        query = "Select LAST_INSERT_ID()"
                        Dim adapterid As New MySqlDataAdapter
                        adapterid.SelectCommand = New MySqlCommand(query, ConnessioneMysql)
                        Dim mydatat2 As New DataTable
                        adapterid.Fill(mydatat2)
                        ' If no row comes back, k keeps the value from the previous iteration.
                        If mydatat2.Rows.Count > 0 Then
                            k = CLng(mydatat2.Rows(0).Item(0))
                        End If
                        adapterid.Dispose()
                    Else
                        ' Existing header: its key is reused, so rerunning the import does not
                        ' create duplicate headers.
                        k = CLng(mydatat.Rows(0).Item(0))
                    End If
                    If k = 9516 Then
                        Console.WriteLine("ciao")
                    End If
                    comm.Dispose()
                    ' Rows are ordered by year and competition, so this is true on the first row
                    ' of each pair. The delete runs at once and clears the detail rows stored
                    ' under that row's header k, before the batch insert at the end adds the new
                    ' ones.
                    If anno_precedente <> dataSet2.Tables(0).Rows(conta)(0) Or gara_precedente <> dataSet2.Tables(0).Rows(conta)(1) Then
                        campodelete = "delete from risultatiriga where Progressivo = " & k.ToString.Trim
                        Dim cmdmysql As New MySqlCommand(campodelete, ConnessioneMysql)
                        cmdmysql.ExecuteNonQuery()
                        anno_precedente = dataSet2.Tables(0).Rows(conta)(0)
                        gara_precedente = dataSet2.Tables(0).Rows(conta)(1)
                    End If
                    Dim giorno As Integer
                    giorno = Val(dataSet2.Tables(0).Rows(conta)(3))


                    ' Series F and V take their own paths. Every other series goes through the
                    ' slot search below.
                    If dataSet2.Tables(0).Rows(conta)("serie") <> "F" Then
                        If dataSet2.Tables(0).Rows(conta)("serie") <> "V" Then
                            Dim contat As Integer
                            ' Finds which of the heat's six slots holds this entry, and the slot
                            ' number becomes Posizione. Exit For stops at the first match, so a
                            ' source row yields at most one detail row; if no slot matches,
                            ' nothing is queued for it.
                            For contat = 1 To 6
                                If dataSet2.Tables(0).Rows(conta)("Progressivo" & contat.ToString.Trim) = dataSet2.Tables(0).Rows(conta)(12) And _
                                dataSet2.Tables(0).Rows(conta)("Reiscrizione" & contat.ToString.Trim) = dataSet2.Tables(0).Rows(conta)(13).ToString Then

                                    ' The insert prefix is the same text on every assignment, and
                                    ' only its last value is used when the statement is built.
                                    replaceMySql = "Insert Into risultatiriga (Progressivo, ProgressivoIscr, Reiscrizione, Posizione, Pettorale, Piattelli, TotaleBuoni, RisultatoPrecedente, TotalePiattelli, Flag1, Flag2, Flag3, FlagS, FlagStato) VALUES "
                                    ' Each group is (k, ProgressivoIscr, Reiscrizione, Posizione,
                                    ' Pettorale, Piattelli, TotaleBuoni, RisultatoPrecedente,
                                    ' TotalePiattelli, Flag1, Flag2, Flag3, FlagS, FlagStato). k
                                    ' and the slot number are written as literals; the other
                                    ' values go through parametro_mysql.
                                    valuesMySql = valuesMySql & "(" & k.ToString & " , " & parametro_mysql(parametriMySql, dataSet2.Tables(0).Rows(conta)(12)) & " , " & parametro_mysql(parametriMySql, dataSet2.Tables(0).Rows(conta)(13)) & " , "
                                    ' Series Z and W take the semifinal bib; every other series
                                    ' takes the final bib.
                                    valuesMySql = valuesMySql & contat.ToString & " , " & parametro_mysql(parametriMySql, IIf(dataSet2.Tables(0).Rows(conta)("serie") = "Z" Or dataSet2.Tables(0).Rows(conta)("serie") = "W", dataSet2.Tables(0).Rows(conta)("PettSemiFinale"), dataSet2.Tables(0).Rows(conta)("PettFinale"))) & " , "
                                    ' The select carries no SerieH, BuoniH or ZeriH columns, so
                                    ' series H is built from the ISSF offset columns in the Else
                                    ' branch.
                                    If dataSet2.Tables(0).Rows(conta)("serie") <> "H" Then
                                        ' Result columns are named after the series letter, so
                                        ' series C reads SerieC_1, SerieC_2, BuoniC and ZeriC. A
                                        ' null buoni value means no result yet, and placeholders
                                        ' are written instead.
                                        If Not IsDBNull(dataSet2.Tables(0).Rows(conta).Item("buoni" + dataSet2.Tables(0).Rows(conta)("serie"))) Then
                                            ' Piattelli is the first half padded with spaces and
                                            ' cut to exactly 25 characters, then the second half,
                                            ' so the second half always starts at character 26.
                                            ' For example, "1101" becomes "1101", 21 spaces, then
                                            ' SerieC_2. TotalePiattelli is zeri plus buoni, so 5
                                            ' and 20 give 25, and RisultatoPrecedente is fixed at
                                            ' 0.
                                            valuesMySql = valuesMySql & " " & parametro_mysql(parametriMySql, Strings.Left(dataSet2.Tables(0).Rows(conta).Item("serie" & dataSet2.Tables(0).Rows(conta)("serie").ToString.Trim & "_1").ToString & spazivuoti(25), 25) & dataSet2.Tables(0).Rows(conta).Item("serie" & dataSet2.Tables(0).Rows(conta)("serie").ToString.Trim & "_2").ToString) & " , " & parametro_mysql(parametriMySql, dataSet2.Tables(0).Rows(conta).Item("buoni" & dataSet2.Tables(0).Rows(conta)("serie").ToString.Trim)) & "  , 0 ,  " & _
                                            parametro_mysql(parametriMySql, (dataSet2.Tables(0).Rows(conta).Item("zeri" + dataSet2.Tables(0).Rows(conta)("serie")) + dataSet2.Tables(0).Rows(conta).Item("buoni" + dataSet2.Tables(0).Rows(conta)("serie")))) & " , "
                                            ' Flag1, Flag2, Flag3 and FlagS are inserted as NULL
                                            ' and are left out of the duplicate-key update.
                                            ' FlagStato is the heat's flag_stato as text.
                                            valuesMySql = valuesMySql & " NULL , NULL ,NULL ,NULL , " & parametro_mysql(parametriMySql, dataSet2.Tables(0).Rows(conta)("flag_stato").ToString) & ") , "
                                        Else
                                            ' No result yet: Piattelli is empty and the totals are
                                            ' zero, but the row is still sent, so the entry shows
                                            ' with its position and bib.
                                            valuesMySql = valuesMySql & " '' ,0  , 0 ,  0 , "
                                            valuesMySql = valuesMySql & " NULL , NULL ,NULL ,NULL , " & parametro_mysql(parametriMySql, dataSet2.Tables(0).Rows(conta)("flag_stato").ToString) & ") , "
                                        End If
                                    Else
                                        ' InizioISSF 1 or 2 reads the semifinal offset columns;
                                        ' any other value reads the final offset columns.
                                        If dataSet2.Tables(0).Rows(conta)("InizioISSF") = 1 Or dataSet2.Tables(0).Rows(conta)("InizioISSF") = 2 Then
                                            If Not IsDBNull(dataSet2.Tables(0).Rows(conta)("S_OFFSEMIOK")) And Not IsDBNull(dataSet2.Tables(0).Rows(conta)("S_OFFSEMI")) Then
                                                ' A confirmed offset (OK = 1) turns into that many
                                                ' "1" characters in Piattelli, with the offset
                                                ' itself as TotaleBuoni. For example, S_OFFSEMI = 3
                                                ' gives '111' and 3, with TotalePiattelli left at 0.
                                                If dataSet2.Tables(0).Rows(conta)("S_OFFSEMIOK") = 1 Then
                                                    Dim zerosp As String = ""
                                                    Dim m As Object
                                                    For m = 1 To dataSet2.Tables(0).Rows(conta)("S_OFFSEMI")
                                                        zerosp = zerosp & "1"
                                                    Next
                                                    ' The string holds only "1" characters, so it is
                                                    ' embedded as a literal rather than a parameter. An
                                                    ' offset of 0 skips the loop and writes ''.
                                                    valuesMySql = valuesMySql & " '" & zerosp & "' , " & parametro_mysql(parametriMySql, dataSet2.Tables(0).Rows(conta)("S_OFFSEMI")) & "  , 0 ,  0 , "
                                                    valuesMySql = valuesMySql & " NULL , NULL ,NULL ,NULL , " & parametro_mysql(parametriMySql, dataSet2.Tables(0).Rows(conta)("flag_stato").ToString) & ") , "
                                                Else
                                                    ' Offset present but not confirmed: empty Piattelli
                                                    ' and zero totals.
                                                    valuesMySql = valuesMySql & " '' ,0  , 0 ,  0 , "
                                                    valuesMySql = valuesMySql & " NULL , NULL ,NULL ,NULL , " & parametro_mysql(parametriMySql, dataSet2.Tables(0).Rows(conta)("flag_stato").ToString) & ") , "
                                                End If
                                            Else
                                                ' One of the two semifinal offset columns is null:
                                                ' empty Piattelli and zero totals.
                                                valuesMySql = valuesMySql & " '' ,0  , 0 ,  0 , "
                                                valuesMySql = valuesMySql & " NULL , NULL ,NULL ,NULL , " & parametro_mysql(parametriMySql, dataSet2.Tables(0).Rows(conta)("flag_stato").ToString) & ") , "
                                            End If
                                        Else
                                            ' Same scheme as the semifinal, using the final
                                            ' offset. The OK flag must be non-null before it is
                                            ' compared, and a null S_OFFFINALE falls through to
                                            ' the placeholders.
                                            If Not IsDBNull(dataSet2.Tables(0).Rows(conta)("S_OFFFINALEOK")) Then
                                                If dataSet2.Tables(0).Rows(conta)("S_OFFFINALEOK") = 1 And Not IsDBNull(dataSet2.Tables(0).Rows(conta)("S_OFFFINALE")) Then
                                                    Dim zerosp As String = ""
                                                    Dim m As Object
                                                    For m = 1 To dataSet2.Tables(0).Rows(conta)("S_OFFFINALE")
                                                        zerosp = zerosp & "1"
                                                    Next
                                                    ' S_OFFFINALE = 2 gives Piattelli '11' and
                                                    ' TotaleBuoni 2.
                                                    valuesMySql = valuesMySql & " '" & zerosp & "' , " & parametro_mysql(parametriMySql, dataSet2.Tables(0).Rows(conta)("S_OFFFINALE")) & "  , 0 ,  0 , "
                                                    valuesMySql = valuesMySql & " NULL , NULL ,NULL ,NULL , " & parametro_mysql(parametriMySql, dataSet2.Tables(0).Rows(conta)("flag_stato").ToString) & ") , "
                                                Else
                                                    valuesMySql = valuesMySql & " '' ,0  , 0 ,  0 , "
                                                    valuesMySql = valuesMySql & " NULL , NULL ,NULL ,NULL , " & parametro_mysql(parametriMySql, dataSet2.Tables(0).Rows(conta)("flag_stato").ToString) & ") , "
                                                End If
                                            Else
                                                valuesMySql = valuesMySql & " '' ,0  , 0 ,  0 , "
                                                valuesMySql = valuesMySql & " NULL , NULL ,NULL ,NULL , " & parametro_mysql(parametriMySql, dataSet2.Tables(0).Rows(conta)("flag_stato").ToString) & ") , "
                                            End If

                                        End If
                                    End If

                                    Exit For
                                End If
                            Next contat
                        Else
                            Dim contat As Integer
                            For contat = 1 To 6
                                If dataSet2.Tables(0).Rows(conta)("Progressivo" & contat.ToString.Trim) = dataSet2.Tables(0).Rows(conta)(12) And _
                                dataSet2.Tables(0).Rows(conta)("Reiscrizione" & contat.ToString.Trim) = dataSet2.Tables(0).Rows(conta)(13).ToString Then

                                    replaceMySql = "Insert Into risultatiriga (Progressivo, ProgressivoIscr, Reiscrizione, Posizione, Pettorale, Piattelli, TotaleBuoni, RisultatoPrecedente, TotalePiattelli, Flag1, Flag2, Flag3, FlagS, FlagStato) VALUES "
                                    valuesMySql = valuesMySql & "(" & k.ToString & " , " & parametro_mysql(parametriMySql, dataSet2.Tables(0).Rows(conta)(12)) & " , " & parametro_mysql(parametriMySql, dataSet2.Tables(0).Rows(conta)(13)) & " , "
                                    valuesMySql = valuesMySql & contat.ToString & " , " & parametro_mysql(parametriMySql, dataSet2.Tables(0).Rows(conta)("pettorale1")) & " , "
                                    valuesMySql = valuesMySql & " " & parametro_mysql(parametriMySql, Strings.Left(dataSet2.Tables(0).Rows(conta).Item("serie" & dataSet2.Tables(0).Rows(conta)("serie").ToString.Trim & "_1").ToString & spazivuoti(25), 25) & dataSet2.Tables(0).Rows(conta).Item("serie" & dataSet2.Tables(0).Rows(conta)("serie").ToString.Trim & "_2").ToString) & " , " & parametro_mysql(parametriMySql, dataSet2.Tables(0).Rows(conta).Item("buoni" & dataSet2.Tables(0).Rows(conta)("serie").ToString.Trim)) & "  , 0 ,  " & _
                                        parametro_mysql(parametriMySql, (dataSet2.Tables(0).Rows(conta).Item("zeri" + dataSet2.Tables(0).Rows(conta)("serie")) + dataSet2.Tables(0).Rows(conta).Item("buoni" + dataSet2.Tables(0).Rows(conta)("serie")))) & " , "
                                    valuesMySql = valuesMySql & " NULL , NULL ,NULL ,NULL , " & parametro_mysql(parametriMySql, dataSet2.Tables(0).Rows(conta)("flag_stato").ToString) & ") , "
                                    Exit For
                                End If
                            Next contat

                        End If
                    Else
                        ' Series F skips the slot search. A row is sent only when the entry has a
                        ' value in the N_Posizione column of that series; that value becomes
                        ' Posizione, and the bib comes from PettoraleF.
                        If Not IsDBNull(dataSet2.Tables(0).Rows(conta).Item("n_posizione" + dataSet2.Tables(0).Rows(conta)("serie"))) Then
                            replaceMySql = "Insert Into risultatiriga (Progressivo, ProgressivoIscr, Reiscrizione, Posizione, Pettorale, Piattelli, TotaleBuoni, RisultatoPrecedente, TotalePiattelli, Flag1, Flag2, Flag3, FlagS, FlagStato) VALUES "
                            valuesMySql = valuesMySql & "(" & k.ToString & " , " & parametro_mysql(parametriMySql, dataSet2.Tables(0).Rows(conta)(12)) & " , " & parametro_mysql(parametriMySql, dataSet2.Tables(0).Rows(conta)(13)) & " , "
                            valuesMySql = valuesMySql & parametro_mysql(parametriMySql, dataSet2.Tables(0).Rows(conta).Item("n_posizione" + dataSet2.Tables(0).Rows(conta)("serie"))) & " , " & parametro_mysql(parametriMySql, dataSet2.Tables(0).Rows(conta)("pettoralef")) & " , "
                            valuesMySql = valuesMySql & " " & parametro_mysql(parametriMySql, Strings.Left(dataSet2.Tables(0).Rows(conta).Item("serie" & dataSet2.Tables(0).Rows(conta)("serie").ToString.Trim & "_1").ToString & spazivuoti(25), 25) & dataSet2.Tables(0).Rows(conta).Item("serie" & dataSet2.Tables(0).Rows(conta)("serie").ToString.Trim & "_2").ToString) & " , " & parametro_mysql(parametriMySql, dataSet2.Tables(0).Rows(conta).Item("buoni" & dataSet2.Tables(0).Rows(conta)("serie").ToString.Trim)) & "  , 0 ,  " & _
                                        parametro_mysql(parametriMySql, (dataSet2.Tables(0).Rows(conta).Item("zeri" + dataSet2.Tables(0).Rows(conta)("serie")) + dataSet2.Tables(0).Rows(conta).Item("buoni" + dataSet2.Tables(0).Rows(conta)("serie")))) & " , "
                            valuesMySql = valuesMySql & " NULL , NULL ,NULL ,NULL , " & parametro_mysql(parametriMySql, dataSet2.Tables(0).Rows(conta)("flag_stato").ToString) & ") , "
                        End If
                    End If
                    ' Clears Flag_Risultati for this heat, series and squad, so the next run no
                    ' longer selects it. Because of the Flag_Risultati = 1 condition, extra
                    ' commands queued for the same heat by other entries change nothing.
                    query = "Update batterie set Flag_Risultati = 0 where Flag_Risultati = 1 "
                    query = query & " and Anno = ? and "
                    query = query & " Gara = ? and "
                    query = query & " Giorno = ? and "
                    query = query & " Batteria = ? and "
                    query = query & " Serie = ? and "
                    query = query & " Squadra = ?  "
                    ' The Access connection is opened on first need here and stays open until the
                    ' end of the method.
                    If ConnessioneAccess.State = ConnectionState.Closed Then
                        ConnessioneAccess.Open()
                    End If
                    ' OLE DB binds ? placeholders by position, so the AddWithValue order must
                    ' match the placeholder order; the parameter names are not used for binding.
                    comm2 = New OleDbCommand(query, ConnessioneAccess)
                    comm2.Parameters.AddWithValue("@Anno", dataSet2.Tables(0).Rows(conta)(0))
                    comm2.Parameters.AddWithValue("@Gara", dataSet2.Tables(0).Rows(conta)(1))
                    comm2.Parameters.AddWithValue("@Giorno", dataSet2.Tables(0).Rows(conta)(3))
                    comm2.Parameters.AddWithValue("@Batteria", dataSet2.Tables(0).Rows(conta)(5))
                    comm2.Parameters.AddWithValue("@Serie", dataSet2.Tables(0).Rows(conta)(7))
                    comm2.Parameters.AddWithValue("@Squadra", dataSet2.Tables(0).Rows(conta)(9))
                    ' Only queued here; it runs after the MySQL batch succeeds.
                    aggiornamenti.Add(comm2)
                Next conta
                ' When a group hits an existing key, the listed columns of the stored detail row
                ' are overwritten with the incoming values. Flag1, Flag2, Flag3 and FlagS keep
                ' their stored values.
                updateMySql = " ON DUPLICATE KEY UPDATE "
                updateMySql = updateMySql & " Progressivo = values(progressivo) , ProgressivoIscr = values(progressivoiscr), Reiscrizione = values(reiscrizione) , "
                updateMySql = updateMySql & " Posizione =values(posizione) ,Pettorale = values(pettorale) , "
                updateMySql = updateMySql & " FlagStato =  values(flagstato) ,  "
                updateMySql = updateMySql & " Piattelli = values(piattelli) , TotaleBuoni = values(totalebuoni) , RisultatoPrecedente =values(risultatoprecedente), TotalePiattelli = values(totalepiattelli)  "
                ' Every group ends with ") , ", so removing three characters leaves ")" before the
                ' update clause. If no row produced a group, valuesMySql is empty and the length
                ' is negative, so Strings.Left throws; the Catch block logs it and no Access flag
                ' is cleared.
                testo = replaceMySql & Strings.Left(valuesMySql, valuesMySql.Length - 3) & updateMySql


                If ConnessioneMysql.State = ConnectionState.Closed Then
                    ConnessioneMysql.Open()
                End If
                Dim commmysql2 As New MySqlCommand(testo, ConnessioneMysql)
                ' All @vN parameters collected during the loop are attached at once. Their names
                ' match the placeholders in testo because parametro_mysql numbered them from this
                ' same list.
                commmysql2.Parameters.AddRange(parametriMySql.ToArray())
                ' If this statement throws, control goes to the Catch block and the queued Access
                ' updates never run.
                commmysql2.ExecuteNonQuery()
                ' The squads are marked as sent only once their rows are stored, so a failed upload is sent again.
                For Each aggiornamento As OleDbCommand In aggiornamenti
                    aggiornamento.ExecuteNonQuery()
                Next
            End If
        Catch e As Exception
            ' The error becomes a row in the elaborazioni list holding the label, start time,
            ' activity name and message. scrivilogerrori is then fed from that just-added last
            ' item, so the start time passes through ToString and back through CDate.
            Dim elemento As New ListViewItem
            elemento.Text = "Ordine di tiro"
            elemento.SubItems.Add(orario_partenza.ToString)
            elemento.SubItems.Add("Importazione risultati serie 2022")
            elemento.SubItems.Add("ERROR - " & e.Message)
            elaborazioni.Items.Add(elemento)
            scrivilogerrori(elaborazioni.Items.Item(elaborazioni.Items.Count - 1).Text, CDate(elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(1).Text), elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(3).Text)
            ' Closes both connections and leaves the method, skipping the normal close below.
            ConnessioneAccess.Close()
            If ConnessioneMysql.State = ConnectionState.Open Then ConnessioneMysql.Close()
            Exit Sub
        End Try

        ' Normal path: MySQL is closed only if it was opened, which does not happen when the
        ' Access query returned no rows.
        If ConnessioneMysql.State = ConnectionState.Open Then
            ConnessioneMysql.Close()
        End If

        ConnessioneAccess.Close()
    End Sub

    Private Function parametro_mysql(ByVal parametri As List(Of MySqlParameter), ByVal valore As Object) As String
        Dim nome As String = "@v" & parametri.Count.ToString
        parametri.Add(New MySqlParameter(nome, valore))
        Return nome
    End Function


End Class
