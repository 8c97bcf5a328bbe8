Imports MySql.Data.MySqlClient
Imports System.Data.OleDb
Imports System.Collections.Generic

Partial Public Class principale
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Binds the seven key parameters of a results header from a row of the leggi_risultati_new
    ''' query, by position: Anno 0, Gara 1, DataG 2 through convertidata, Giorno 3, Campo 4,
    ''' Batteria 5 and Serie 7 as text. Column 6, BatteriaInternet, is not part of the key. Both
    ''' header lookups use this method, so the delete check and the reuse check always select on the
    ''' same values.
    ''' </summary>
    Private Sub aggiungi_parametri_testata(comando As MySqlCommand, riga As DataRow)
        comando.Parameters.AddWithValue("@anno", riga(0))
        comando.Parameters.AddWithValue("@gara", riga(1))
        comando.Parameters.AddWithValue("@datag", convertidata(riga(2).ToString))
        comando.Parameters.AddWithValue("@giorno", riga(3))
        comando.Parameters.AddWithValue("@campo", riga(4))
        comando.Parameters.AddWithValue("@batteria", riga(5))
        comando.Parameters.AddWithValue("@serie", riga(7).ToString)
    End Sub

    ''' <summary>
    ''' Publishes the shooting order. Every entry placed in a batteria flagged with flag_nomi = 1 in
    ''' the local Access database gets a header in risultatitestata and a line in risultatiriga on
    ''' MySQL. Each processed batteria is then unflagged locally. Remote headers that no longer
    ''' match a local batteria are removed, and odt_pdf runs at the end. Header writes happen row by
    ''' row, while all lines are queued and sent as one multi-row insert after the loop.
    ''' </summary>
    Private Sub leggi_risultati_new()

        Dim stringaConn As String

        Dim cn As System.Data.OleDb.OleDbConnection
        stringaConn = "Provider=Microsoft.Jet.OLEDB.4.0;" & "Data Source=" & xDataBase
        Dim ora_attuale As Date
        ora_attuale = Now

        cn = New System.Data.OleDb.OleDbConnection(stringaConn)
        Dim Sql As String
        Dim inizio As Date
        inizio = Now

        elaborazione.Text = "Importazione risultati ..."
        ' The remote schema is named by codicelicenza, as in the programme import, and pooling is
        ' off, so each Open makes a new connection.
        Dim stringaconnessione As String = "server=results-server.example;database=" & codicelicenza & ";user id=root;password=YOUR_PASSWORD;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        Dim cn1 As MySqlConnection = New MySqlConnection(stringaconnessione)

        Dim progressivo As Long

        Try
            ' DataG is the start date plus Giorno minus one: Giorno 2 of a programme starting on
            ' day 10 gives day 11. Each entry joins the batteria that holds it in one of six
            ' Progressivo/Reiscrizione slots. Later code reads this select by position: 0 anno, 1
            ' gara, 2 DataG, 3 Giorno, 4 Campo, 5 batteria, 6 BatteriaInternet, 7 Serie, 8 Orario,
            ' 9 Squadra, 11 GruppoFinaleISSF, 12 and 13 the entry's keys, 17 N_PosizioneF, 18 to
            ' 20 Pettorale1 to 3. The sort keeps each batteria and serie contiguous for the group
            ' detection.
            Sql = "select programma.anno, programma.gara, ((programma.data_inizio) + batterie.giorno - 1) as DataG, batterie.Giorno,  
batterie.Campo, Batterie.batteria, Batterie.BatteriaInternet,
        batterie.Serie, batterie.Orario, batterie.Squadra, batterie.MatPom, 
batterie.GruppoFinaleISSF, iscrizioni.Progressivo, iscrizioni.reiscrizione, 
iscrizioni.N_Posizione1, iscrizioni.N_Posizione2, iscrizioni.N_Posizione3, iscrizioni.N_PosizioneF, 
iscrizioni.Pettorale1, iscrizioni.Pettorale2, iscrizioni.Pettorale3, iscrizioni.PettoraleF, 
programma.piattelliserie, batterie.flag_stato
,
         Progressivo1, Reiscrizione1, 
         Progressivo2, Reiscrizione2,
          Progressivo3, Reiscrizione3,
          Progressivo4, Reiscrizione4,
            Progressivo5, Reiscrizione5
            ,Progressivo6, Reiscrizione6        
From programma, batterie, iscrizioni 
        Where
        programma.Anno = batterie.anno And programma.Gara = batterie.gara And
        programma.Anno = iscrizioni.anno And programma.Gara = iscrizioni.gara And
        ((batterie.progressivo1 = iscrizioni.progressivo And batterie.reiscrizione1 = iscrizioni.reiscrizione) Or
        (batterie.progressivo2 = iscrizioni.progressivo And batterie.reiscrizione2 = iscrizioni.reiscrizione) Or
        (batterie.progressivo3 = iscrizioni.progressivo And batterie.reiscrizione3 = iscrizioni.reiscrizione) Or
        (batterie.progressivo4 = iscrizioni.progressivo And batterie.reiscrizione4 = iscrizioni.reiscrizione) Or
        (batterie.progressivo5 = iscrizioni.progressivo And batterie.reiscrizione5 = iscrizioni.reiscrizione) Or
        (batterie.progressivo6 = iscrizioni.progressivo And batterie.reiscrizione6 = iscrizioni.reiscrizione)) 

        And batterie.flag_nomi = 1   and                                                                                                
          (programma.Data_Inizio >=#" + prepara_data_now(datameno2) + "# and programma.Data_fine <= #" + prepara_data_now(data2) + "#) 
        order by programma.anno, programma.gara, batterie.giorno,batterie.campo,batterie.batteria, batterie.serie"

            Dim tabella As DataSet = New DataSet
            Dim dataadapter As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter()
            Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Sql
            dataadapter.SelectCommand = cmd
            dataadapter.Fill(tabella, "programma")

            If tabella.Tables(0).Rows.Count > 0 Then


                ' leggi_iscrizioni runs before any result is written, and only when there is
                ' something to import.
                leggi_iscrizioni()

                cn1.Open()

                Dim Sql2 As String
                Dim t As String = ""

                Sql = ""
                Sql2 = ""
                ' righe_param collects the parameters for the single batched risultatiriga insert.
                ' Their names carry the row index i (@pi5, @ri5, @sf5 and so on), so they stay
                ' distinct across all tuples in one command.
                Dim righe_param As New List(Of MySqlParameter)

                Dim sql3 As String = ""
                Dim anno As Integer = 0
                Dim gara As String = ""
                Dim per As Integer = 0
                Dim dataG As String = ""
                Dim batt As Integer = 0
                Dim serie As String = ""
                Dim squadraold As String = ""
                Dim j As Integer = 0
                Dim ris As Integer
                For i = 0 To tabella.Tables(0).Rows.Count - 1
                    If cn1.State = 0 Then
                        cn1.Open()
                    End If
                    ' A new group starts when any key column differs from the previous row.
                    ' Whatever their names, per holds column 3 (Giorno) and dataG holds column 4
                    ' (Campo). The starting values 0 and "" make the first row always open a
                    ' group.
                    If anno <> tabella.Tables(0).Rows(i).Item(0) Or
                        gara <> tabella.Tables(0).Rows(i).Item(1).ToString Or
                        per <> tabella.Tables(0).Rows(i).Item(3) Or
                        dataG <> tabella.Tables(0).Rows(i).Item(4).ToString Or
                        batt <> tabella.Tables(0).Rows(i).Item(5) Or
                        serie <> tabella.Tables(0).Rows(i).Item(7).ToString Then
                        anno = tabella.Tables(0).Rows(i).Item(0)
                        gara = tabella.Tables(0).Rows(i).Item(1).ToString
                        per = tabella.Tables(0).Rows(i).Item(3)
                        dataG = tabella.Tables(0).Rows(i).Item(4).ToString
                        batt = tabella.Tables(0).Rows(i).Item(5)
                        serie = tabella.Tables(0).Rows(i).Item(7).ToString

                        ' t is an HH.MM stamp used as Orario for new headers whose Orario is
                        ' empty. It is set from the clock at the first group. Later, when the
                        ' squadra changes and t still equals the current minute, t moves one
                        ' minute ahead, for example 14.07 to 14.08, so consecutive squads handled
                        ' within the same minute get distinct times.
                        If t = "" Then
                            t = Strings.Right("00" + Now.TimeOfDay.Hours.ToString, 2) + "." + Strings.Right("00" + Now.TimeOfDay.Minutes.ToString, 2)
                        Else
                            If squadraold <> tabella.Tables(0).Rows(i).Item(9).ToString And t = Strings.Right("00" + Now.TimeOfDay.Hours.ToString, 2) + "." + Strings.Right("00" + Now.TimeOfDay.Minutes.ToString, 2) Then
                                t = Strings.Left(t, 2) + "." + Strings.Right("00" + Val(Strings.Right(t, 2) + 1).ToString, 2)
                            End If
                        End If


                        ' Except for serie A, B and Q, an existing header with this key is deleted
                        ' at the start of each group together with its lines, so those groups are
                        ' rebuilt from the current local data. Headers of A, B and Q are kept and
                        ' reused by the lookup below.
                        Sql = ("select progressivo from risultatitestata where Anno = @anno and ")
                        Sql = Sql + " Gara = @gara and "
                        Sql = Sql + " DataG = @datag and "
                        Sql = Sql + " Giorno = @giorno and "
                        Sql = Sql + " Campo = @campo and "
                        Sql = Sql + " Batteria = @batteria and "
                        Sql = Sql + " Serie = @serie and (Serie <> 'A' and Serie <> 'B' and Serie <> 'Q')"

                        Dim dataadapter_canc As MySqlDataAdapter

                        dataadapter_canc = New MySqlDataAdapter
                        dataadapter_canc.SelectCommand = New MySqlCommand(Sql, cn1)
                        aggiungi_parametri_testata(dataadapter_canc.SelectCommand, tabella.Tables(0).Rows(i))

                        Dim tabella_canc As DataTable
                        tabella_canc = New DataTable
                        dataadapter_canc.Fill(tabella_canc)
                        If tabella_canc.Rows.Count > 0 Then
                            ' Lines are removed before their headers, so no risultatiriga row is
                            ' left pointing to a deleted Progressivo.
                            For j = 0 To tabella_canc.Rows.Count - 1
                                Sql = "delete from risultatiriga where Progressivo = " + tabella_canc.Rows(j).Item(0).ToString
                                Dim cmd1 As New MySqlCommand(Sql, cn1)
                                cmd1.ExecuteNonQuery()
                            Next
                            For j = 0 To tabella_canc.Rows.Count - 1
                                Sql = "delete from risultatitestata where Progressivo = " + tabella_canc.Rows(j).Item(0).ToString
                                Dim cmd1 As New MySqlCommand(Sql, cn1)
                                cmd1.ExecuteNonQuery()
                            Next

                        End If
                    End If

                    elaborazione.Text = "Importazione risultati " + i.ToString + " di " + tabella.Tables(0).Rows.Count.ToString
                    ' This lookup runs for every row, not only at a group change. The first row of
                    ' a rebuilt group finds nothing and inserts the header, and the later rows of
                    ' the group reuse it.
                    Sql = ("select progressivo from risultatitestata where Anno = @anno and ")
                    Sql = Sql + " Gara = @gara and "
                    Sql = Sql + " DataG = @datag and "
                    Sql = Sql + " Giorno = @giorno and "
                    Sql = Sql + " Campo = @campo and "
                    Sql = Sql + " Batteria = @batteria and "
                    Sql = Sql + " Serie = @serie"
                    Dim dataadapter2 As MySqlDataAdapter

                    dataadapter2 = New MySqlDataAdapter
                    dataadapter2.SelectCommand = New MySqlCommand(Sql, cn1)
                    aggiungi_parametri_testata(dataadapter2.SelectCommand, tabella.Tables(0).Rows(i))
                    Dim tabella2 As DataTable
                    tabella2 = New DataTable
                    dataadapter2.Fill(tabella2)

                    If tabella2.Rows.Count = 0 Then

                        ' The header takes columns 0 to 11 in order, bound as @v0 to @v11. DataG
                        ' is converted, an empty Orario (8) becomes t, an empty BatteriaInternet
                        ' (6) falls back to the batteria number in column 5, and an empty
                        ' GruppoFinaleISSF (11) becomes 0.
                        Sql = "insert into risultatitestata (Anno, Gara, DataG, Giorno, Campo, Batteria, BatteriaInternet, Serie, Orario, Squadra, MattinaPomeriggio, GruppoFinaleISSF) VALUES ("
                        Dim valori(11) As Object
                        For z = 0 To 11
                            Select Case z
                                Case 2
                                    valori(z) = convertidata(tabella.Tables(0).Rows(i).Item(z).ToString)
                                Case 8
                                    If tabella.Tables(0).Rows(i).Item(z).ToString = "" Then
                                        valori(z) = t
                                    ElseIf z = 6 Then
                                        valori(z) = tabella.Tables(0).Rows(i).Item(5).ToString
                                    Else
                                        valori(z) = tabella.Tables(0).Rows(i).Item(z).ToString
                                    End If
                                Case 6
                                    If tabella.Tables(0).Rows(i).Item(z).ToString = "" Then
                                        valori(z) = tabella.Tables(0).Rows(i).Item(z - 1).ToString
                                    Else
                                        valori(z) = tabella.Tables(0).Rows(i).Item(z).ToString
                                    End If
                                Case 11
                                    valori(z) = IIf(tabella.Tables(0).Rows(i).Item(z).ToString = "", 0, tabella.Tables(0).Rows(i).Item(z))
                                Case Else
                                    valori(z) = tabella.Tables(0).Rows(i).Item(z).ToString
                            End Select
                            Sql = Sql + "@v" + z.ToString + " "
                            If z <> 11 Then
                                Sql = Sql + " , "
                            End If
                        Next
                        Sql = Sql + ")"

                        Dim cmd1 As New MySqlCommand(Sql, cn1)
                        For z = 0 To 11
                            cmd1.Parameters.AddWithValue("@v" + z.ToString, valori(z))
                        Next

                        cmd1.ExecuteNonQuery()

                        Sql = "Select LAST_INSERT_ID()"
                        Dim dataadapter3 As MySqlDataAdapter

                        dataadapter3 = New MySqlDataAdapter
                        dataadapter3.SelectCommand = New MySqlCommand(Sql, cn1)
                        Dim tabella3 As DataTable
                        tabella3 = New DataTable
                        dataadapter3.Fill(tabella3)
                        If tabella3.Rows.Count > 0 Then
                            progressivo = tabella3.Rows(0).Item(0)
                        End If
                        dataadapter3.Dispose()
                    Else
                        ' For an existing header, the first matching row's Progressivo is used for
                        ' every line of this batteria.
                        progressivo = tabella2.Rows(0).Item(0)
                    End If



                    dataadapter2.Dispose()
                    Dim prog As Integer
                    ' For a numeric serie, ris takes the Giorno value and later selects the
                    ' pettorale column. Otherwise ris is the value of pettorale1 itself, and prog
                    ' starts from N_PosizioneF, or 0 when that is null.
                    If IsNumeric(tabella.Tables(0).Rows(i)("serie")) = True Then
                        prog = Val(tabella.Tables(0).Rows(i).Item(3))
                        ris = prog
                    Else
                        prog = IIf(Not IsDBNull(tabella.Tables(0).Rows(i)("n_posizionef")), tabella.Tables(0).Rows(i)("n_posizionef"), 0)
                        ris = tabella.Tables(0).Rows(i)("pettorale1")
                    End If


                    ' prog becomes the slot number 1 to 6 where this entry sits in the batteria,
                    ' and Exit For keeps the first match. If no slot matches and the start value
                    ' is 0, no line is queued for the row.
                    For z = 1 To 6

                        If Not IsDBNull(tabella.Tables(0).Rows(i)("Progressivo" + z.ToString.Trim)) Then
                            If tabella.Tables(0).Rows(i)(12) = tabella.Tables(0).Rows(i)("Progressivo" + z.ToString.Trim) Then
                                If tabella.Tables(0).Rows(i)(13) = tabella.Tables(0).Rows(i)("Reiscrizione" + z.ToString.Trim) Then
                                    prog = z

                                    Exit For
                                End If
                            End If
                        End If
                    Next

                    If prog <> 0 Then
                        sql3 = "Insert Into risultatiriga (Progressivo, ProgressivoIscr, Reiscrizione, Posizione, Pettorale, 
                        Piattelli, TotaleBuoni, RisultatoPrecedente, TotalePiattelli, Flag1, Flag2, Flag3, FlagS, FlagStato) VALUES "

                        ' Each accepted row appends one "( ... ) , " tuple to Sql2. The header
                        ' Progressivo is written as a literal, and the entry keys are bound as
                        ' parameters.
                        Sql2 = Sql2 + "(" + progressivo.ToString + " , @pi" + i.ToString + " , @ri" + i.ToString + " , "
                        righe_param.Add(New MySqlParameter("@pi" + i.ToString, tabella.Tables(0).Rows(i)(12)))
                        righe_param.Add(New MySqlParameter("@ri" + i.ToString, tabella.Tables(0).Rows(i)(13)))
                        If progressivo = 12684 Then
                            Console.Write("Passo da qui")
                        End If
                        ' For a numeric serie, the slot search runs again for Posizione, and
                        ' Pettorale is read from column 17 + ris: Giorno 1 gives column 18
                        ' (Pettorale1), 2 gives 19 and 3 gives 20. For other series, pettorale1 is
                        ' written directly as a literal.
                        If IsNumeric(tabella.Tables(0).Rows(i)("serie")) = True Then
                            For z = 1 To 6

                                If Not IsDBNull(tabella.Tables(0).Rows(i)("Progressivo" + z.ToString.Trim)) Then
                                    If tabella.Tables(0).Rows(i)(12) = tabella.Tables(0).Rows(i)("Progressivo" + z.ToString.Trim) Then
                                        If tabella.Tables(0).Rows(i)(13) = tabella.Tables(0).Rows(i)("Reiscrizione" + z.ToString.Trim) Then
                                            prog = z

                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                            Sql2 = Sql2 + prog.ToString + " , @pt" + i.ToString + " , "
                            righe_param.Add(New MySqlParameter("@pt" + i.ToString, tabella.Tables(0).Rows(i)(17 + ris)))
                        Else
                            Sql2 = Sql2 + prog.ToString + " , " + ris.ToString + " , "
                        End If
                        Dim serie_finale As String = ""
                        Dim serie_finaleint As Integer = 0
                        If tabella.Tables(0).Rows(i)("serie").ToString.Trim = "H" Then
                            Console.WriteLine("Passo da qui")
                        End If
                        ' Only batterie with flag_stato "2" load shots from the local results. For
                        ' any other state, Piattelli is empty and both totals are 0.
                        If tabella.Tables(0).Rows(i)("flag_stato").ToString.Trim = "2" Then
                            ' The serie letter picks the source. Letters other than Z, W, C, D, E
                            ' and H read Serie<x>_1 and Buoni<x> from risultati. Z, W, C and D
                            ' read the same names from risultati2. E and H read s_offsemi from
                            ' risultati2 where s_offsemiok is "1". Of the three selected columns,
                            ' only the first and Buoni are used.
                            If tabella.Tables(0).Rows(i)("serie").ToString.Trim <> "Z" And tabella.Tables(0).Rows(i)("serie").ToString.Trim <> "W" And tabella.Tables(0).Rows(i)("serie").ToString.Trim <> "C" And tabella.Tables(0).Rows(i)("serie").ToString.Trim <> "D" And tabella.Tables(0).Rows(i)("serie").ToString.Trim <> "E" And tabella.Tables(0).Rows(i)("serie").ToString.Trim <> "H" Then
                                Sql = "select Serie" + tabella.Tables(0).Rows(i)("serie").ToString.Trim + "_1, Serie" + tabella.Tables(0).Rows(i)("serie").ToString.Trim + "_2, Buoni" + tabella.Tables(0).Rows(i)("serie").ToString.Trim + " from
                                    risultati where Anno = """ + tabella.Tables(0).Rows(i)(0).ToString + """ and "
                                Sql = Sql + " Gara = " + tabella.Tables(0).Rows(i)(1).ToString + " and "
                                Sql = Sql + " Progressivo =" + tabella.Tables(0).Rows(i)(12).ToString + " and Reiscrizione =  """ + tabella.Tables(0).Rows(i)(13).ToString + """"
                                cmd.Connection = cn
                                cmd.CommandType = CommandType.Text
                                cmd.CommandText = Sql
                                dataadapter.SelectCommand = cmd
                                ' Each lookup fills a new table in the same dataset, named from
                                ' the header Progressivo and the entry's keys. Tables(0) therefore
                                ' stays the main query. The shared command and adapter are reused,
                                ' since the main table has already been filled.
                                dataadapter.Fill(tabella, progressivo.ToString + " " + tabella.Tables(0).Rows(i)(12).ToString + " , " + tabella.Tables(0).Rows(i)(13).ToString)
                                If tabella.Tables(progressivo.ToString + " " + tabella.Tables(0).Rows(i)(12).ToString + " , " + tabella.Tables(0).Rows(i)(13).ToString).Rows.Count > 0 Then
                                    serie_finale = tabella.Tables(progressivo.ToString + " " + tabella.Tables(0).Rows(i)(12).ToString + " , " + tabella.Tables(0).Rows(i)(13).ToString).Rows(0)(0).ToString.Trim
                                    serie_finaleint = IIf(Not IsDBNull(tabella.Tables(progressivo.ToString + " " + tabella.Tables(0).Rows(i)(12).ToString + " , " + tabella.Tables(0).Rows(i)(13).ToString).Rows(0)(2)), tabella.Tables(progressivo.ToString + " " + tabella.Tables(0).Rows(i)(12).ToString + " , " + tabella.Tables(0).Rows(i)(13).ToString).Rows(0)(2), 0)
                                End If
                            ElseIf tabella.Tables(0).Rows(i)("serie").ToString.Trim <> "E" And tabella.Tables(0).Rows(i)("serie").ToString.Trim <> "H" Then

                                Sql = "select Serie" + tabella.Tables(0).Rows(i)("serie").ToString.Trim + "_1, Serie" + tabella.Tables(0).Rows(i)("serie").ToString.Trim + "_2, Buoni" + tabella.Tables(0).Rows(i)("serie").ToString.Trim + " from
                                    risultati2 where Anno = """ + tabella.Tables(0).Rows(i)(0).ToString + """ and "
                                Sql = Sql + " Gara = " + tabella.Tables(0).Rows(i)(1).ToString + " and "
                                Sql = Sql + " Progressivo =" + tabella.Tables(0).Rows(i)(12).ToString + " and Reiscrizione =  """ + tabella.Tables(0).Rows(i)(13).ToString + """"
                                cmd.Connection = cn
                                cmd.CommandType = CommandType.Text
                                cmd.CommandText = Sql
                                dataadapter.SelectCommand = cmd
                                dataadapter.Fill(tabella, progressivo.ToString + " " + tabella.Tables(0).Rows(i)(12).ToString + " , " + tabella.Tables(0).Rows(i)(13).ToString)
                                If tabella.Tables(progressivo.ToString + " " + tabella.Tables(0).Rows(i)(12).ToString + " , " + tabella.Tables(0).Rows(i)(13).ToString).Rows.Count > 0 Then
                                    serie_finale = tabella.Tables(progressivo.ToString + " " + tabella.Tables(0).Rows(i)(12).ToString + " , " + tabella.Tables(0).Rows(i)(13).ToString).Rows(0)(0).ToString.Trim
                                    serie_finaleint = IIf(Not IsDBNull(tabella.Tables(progressivo.ToString + " " + tabella.Tables(0).Rows(i)(12).ToString + " , " + tabella.Tables(0).Rows(i)(13).ToString).Rows(0)(2)), tabella.Tables(progressivo.ToString + " " + tabella.Tables(0).Rows(i)(12).ToString + " , " + tabella.Tables(0).Rows(i)(13).ToString).Rows(0)(2), 0)
                                End If
                            Else
                                Sql = "select s_offsemi from risultati2 where s_offsemiok = ""1"" and Anno = """ + tabella.Tables(0).Rows(i)(0).ToString + """ and "
                                Sql = Sql + " Gara = " + tabella.Tables(0).Rows(i)(1).ToString + " and "
                                Sql = Sql + " Progressivo =" + tabella.Tables(0).Rows(i)(12).ToString + " and Reiscrizione =  """ + tabella.Tables(0).Rows(i)(13).ToString + """"
                                cmd.Connection = cn
                                cmd.CommandType = CommandType.Text
                                cmd.CommandText = Sql
                                dataadapter.SelectCommand = cmd
                                dataadapter.Fill(tabella, progressivo.ToString + " " + tabella.Tables(0).Rows(i)(12).ToString + " , " + tabella.Tables(0).Rows(i)(13).ToString)
                                If tabella.Tables(progressivo.ToString + " " + tabella.Tables(0).Rows(i)(12).ToString + " , " + tabella.Tables(0).Rows(i)(13).ToString).Rows.Count > 0 Then
                                    serie_finale = ""
                                    ' The s_offsemi count becomes a string of that many "1"
                                    ' characters, and the count itself is the total: 3 gives "111"
                                    ' and TotaleBuoni 3.
                                    For s = 1 To tabella.Tables(progressivo.ToString + " " + tabella.Tables(0).Rows(i)(12).ToString + " , " + tabella.Tables(0).Rows(i)(13).ToString).Rows(0)(0)
                                        serie_finale = serie_finale + "1"
                                    Next
                                    serie_finaleint = IIf(Not IsDBNull(tabella.Tables(progressivo.ToString + " " + tabella.Tables(0).Rows(i)(12).ToString + " , " + tabella.Tables(0).Rows(i)(13).ToString).Rows(0)(0)), tabella.Tables(progressivo.ToString + " " + tabella.Tables(0).Rows(i)(12).ToString + " , " + tabella.Tables(0).Rows(i)(13).ToString).Rows(0)(0), 0)
                                End If
                            End If

                        End If
                        ' The remaining columns are Piattelli = serie_finale, TotaleBuoni =
                        ' serie_finaleint, RisultatoPrecedente 0 and TotalePiattelli = length of
                        ' serie_finale ("1101" gives 4). Flag1 to Flag3 and FlagS are null, and
                        ' FlagStato comes last. That makes 14 values for the 14 columns of sql3.
                        Sql2 = Sql2 + "@sf" + i.ToString + " , " + serie_finaleint.ToString + " , 0 , " + Len(serie_finale.Trim).ToString + " , "
                        Sql2 = Sql2 + " NULL , NULL ,NULL ,NULL , @fs" + i.ToString + ") "
                        righe_param.Add(New MySqlParameter("@sf" + i.ToString, serie_finale))
                        righe_param.Add(New MySqlParameter("@fs" + i.ToString, tabella.Tables(0).Rows(i)("flag_stato").ToString))
                        Sql2 = Sql2 + " , "

                    End If

                    ' Local batterie rows with this key and squadra lose flag_nomi, so a later run
                    ' does not import them again. Campo is not part of the condition. cn is opened
                    ' explicitly here, so the adapter fills that follow leave it open.
                    Sql = "Update batterie set Flag_Nomi = 0 where Flag_Nomi = 1 "
                    Sql = Sql + " and Anno = """ + tabella.Tables(0).Rows(i)(0).ToString + """ and "
                    Sql = Sql + " Gara = " + tabella.Tables(0).Rows(i)(1).ToString + " and "
                    Sql = Sql + " Giorno = """ + tabella.Tables(0).Rows(i)(3).ToString + """ and "
                    Sql = Sql + " Batteria = " + tabella.Tables(0).Rows(i)(5).ToString + " and "
                    Sql = Sql + " Serie = """ + tabella.Tables(0).Rows(i)(7).ToString + """ and "
                    Sql = Sql + " Squadra = " + tabella.Tables(0).Rows(i)(9).ToString + "  "
                    If cn.State() = 0 Then
                        cn.Open()
                    End If

                    Dim cmd3 As New OleDbCommand(Sql, cn)
                    cmd3.ExecuteNonQuery()


                    squadraold = tabella.Tables(0).Rows(i)(9).ToString
                Next

                ' On a duplicate key only the keys, Posizione, Pettorale and FlagStato are
                ' refreshed. Piattelli, TotaleBuoni and TotalePiattelli of an existing line keep
                ' their stored values.
                Dim fine As String = " ON DUPLICATE KEY UPDATE "
                fine = fine + " Progressivo = values(progressivo) , ProgressivoIscr = values(progressivoiscr) , Reiscrizione =  values(reiscrizione) , "
                fine = fine + " Posizione =values(posizione) ,Pettorale =  values(pettorale) , "
                fine = fine + " FlagStato =  values(flagstato) "


                ' sql3 holds the insert head, and Strings.Left drops the final " , " separator,
                ' three characters long, left by the last tuple.
                Sql = sql3 + Strings.Left(Sql2, Sql2.Length - 3) + fine
                If cn1.State() = 0 Then
                    cn1.Open()
                End If

                Dim cmd_righe = New MySqlCommand(Sql, cn1)
                cmd_righe.Parameters.AddRange(righe_param.ToArray())
                cmd_righe.ExecuteNonQuery()

                If cn.State() = 0 Then
                    cn.Open()
                End If

                ' Reconciliation pass: for each programme in the same date window, every remote
                ' header must still match a local batteria row, or it is removed.
                Sql = "SELECT * FROM PROGRAMMA WHERE (programma.Data_Inizio >=#" + prepara_data_now(datameno2) + "# and programma.Data_fine <= #" + prepara_data_now(data2) + "#)"
                Dim tabella_controllo As DataSet = New DataSet
                Dim dataadapte2 As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter()
                Dim cmd_controllo As OleDb.OleDbCommand = New OleDb.OleDbCommand()
                cmd_controllo.Connection = cn
                cmd_controllo.CommandType = CommandType.Text
                cmd_controllo.CommandText = Sql
                dataadapte2.SelectCommand = cmd_controllo
                dataadapte2.Fill(tabella_controllo, "controllobatteria")

                For i = 0 To tabella_controllo.Tables(0).Rows.Count - 1

                    If cn1.State() = 0 Then
                        cn1.Open()
                    End If
                    Sql = "select * from risultatitestata where  Anno = @anno and "
                    Sql = Sql + " Gara = @gara order by giorno, campo, batteria, serie"

                    Dim dataadapter2 As MySqlDataAdapter

                    dataadapter2 = New MySqlDataAdapter
                    dataadapter2.SelectCommand = New MySqlCommand(Sql, cn1)
                    dataadapter2.SelectCommand.Parameters.AddWithValue("@anno", tabella_controllo.Tables(0).Rows(i)(0))
                    dataadapter2.SelectCommand.Parameters.AddWithValue("@gara", tabella_controllo.Tables(0).Rows(i)(1))
                    Dim tabella3 = New DataTable
                    dataadapter2.Fill(tabella3)
                    ' Header fields are read by position: 3 Giorno, 4 Campo, 5 Batteria, 7 Serie,
                    ' 9 Squadra and 12 Progressivo, combined with the programme's anno and gara.
                    ' When no local batteria row matches, the header's lines are deleted first and
                    ' then the header.
                    For j = 0 To tabella3.Rows.Count - 1
                        Sql = "select anno, gara, giorno, campo, batteria, serie, squadra from batterie where anno = """ + tabella_controllo.Tables(0).Rows(i)(0).ToString + """"
                        Sql = Sql + " and gara = " + tabella_controllo.Tables(0).Rows(i)(1).ToString + " and giorno = """ + tabella3.Rows(j)(3).ToString.Trim + """ and "
                        Sql = Sql + " campo = " + tabella3.Rows(j)(4).ToString.Trim + " and "
                        Sql = Sql + " batteria = " + tabella3.Rows(j)(5).ToString.Trim + " and "
                        Sql = Sql + " squadra = " + tabella3.Rows(j)(9).ToString.Trim + " and "
                        Sql = Sql + " Serie = """ + tabella3.Rows(j)(7).ToString.Trim + """"
                        Dim tabella_batterie As DataSet = New DataSet
                        Dim dataadapter_batterie As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter()
                        Dim cmd_batterie As OleDb.OleDbCommand = New OleDb.OleDbCommand()
                        cmd_batterie.Connection = cn
                        cmd_batterie.CommandType = CommandType.Text
                        cmd_batterie.CommandText = Sql
                        dataadapter_batterie.SelectCommand = cmd_batterie
                        dataadapter_batterie.Fill(tabella_batterie, "batteria" + j.ToString.Trim)
                        If tabella_batterie.Tables("batteria" + j.ToString.Trim).Rows.Count = 0 Then

                            Sql = "delete from risultatiriga where progressivo = " + tabella3.Rows(j)(12).ToString.Trim
                            Dim cmd2 As New MySqlCommand(Sql, cn1)
                            cmd2.ExecuteNonQuery()

                            Sql = "delete from risultatitestata where progressivo = " + tabella3.Rows(j)(12).ToString.Trim
                            Dim cmd1 As New MySqlCommand(Sql, cn1)
                            cmd1.ExecuteNonQuery()

                        End If
                    Next

                Next

                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If

                ' odt_pdf runs only when the main query returned rows and every step above
                ' completed.
                odt_pdf()
            End If
        Catch ex As Exception
            ' Any exception ends the import. Deletes, header inserts and local flag updates
            ' already executed stay in place, lines still queued in Sql2 are not sent, and the
            ' error is logged with the start time of the run.
            Dim item As New ListViewItem
            item.Text = "Ordine di tiro"

            item.SubItems.Add(inizio.ToString)

            item.SubItems.Add("Importazione ordine di tiro ")
            item.SubItems.Add("ERROR - " + ex.Message)
            elaborazioni.Items.Add(item)
            scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(3).Text)
            cn.Close()
            If cn1.State = ConnectionState.Open Then cn1.Close()
            Exit Sub
        End Try

        If cn1.State = ConnectionState.Open Then
            cn1.Close()

        End If
        cn.Close()

    End Sub

End Class
