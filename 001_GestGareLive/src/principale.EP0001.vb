Imports System.Data.OleDb
Imports MySql.Data.MySqlClient

Partial Public Class principale
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Pulls each shooter's hit/miss strings from the EP Access databases, or from the local EP0001
    ''' MySQL database when GloEPMode is not 0, and writes them into risultatiriga on the remote
    ''' MySQL database. It covers every programma row whose start and end dates bracket the current
    ''' moment. Control descends from programma row to active BATTERIE row, then to the first
    ''' matching NOMI row, then to positions 1 to 6. Any exception ends the whole pass and is logged
    ''' as one row in the elaborazioni list.
    ''' </summary>
    Private Sub leggi_ep0001_mdb()
        Dim m_cmd1 As OleDbCommand

        Dim datai1 As Date
        Dim StringaSql As String
        Dim ConnectionString As String
        Dim ConnectionStringEP As String
        Dim ConnectionStringC As String
        ' xDataBase holds programma and BATTERIE, and xDataBaseEp holds NOMI and RISULTATI.
        ' XDataBaseEpC is an alternative RISULTATI source, chosen when GloEP001C is 1.
        ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        ConnectionStringEP = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBaseEp
        ConnectionStringC = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & XDataBaseEpC


        datai1 = Now

        Dim myOleDbConnection As OleDbConnection = New OleDbConnection(ConnectionString)

        ' The remote database name comes from codicelicenza. Pooling is off, so each Open creates
        ' a new physical connection.
        Dim ConnectionStringSQL As String = "server=results-host.example;database=" & codicelicenza & ";user id=root;password=<password>;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        Dim myConnectionSQL As New MySqlConnection(ConnectionStringSQL)
        Dim tempo_elaborazione As Date
        ' Captured once, so every error entry from this pass carries the pass start time.
        tempo_elaborazione = Now
        Try
            ' Opened up front because ExecuteNonQuery on the MySqlCommand below needs an open
            ' connection. The MySQL adapters that share it use it as it is and leave it open.
            myConnectionSQL.Open()
            ' The current moment is formatted by prepara_data_now and placed between # delimiters,
            ' the Jet date literal syntax. Only competitions with data_inizio <= now <= data_fine
            ' are returned.
            StringaSql = "select * from programma where programma.data_inizio <= #" & prepara_data_now(Now) & "# and programma.data_fine >= #" & prepara_data_now(Now) & "#"

            Dim dataSet As New DataSet()
            Dim m_SqlDatAdap As New OleDbDataAdapter()
            ' One OleDbCommand and one adapter are reused for every Access query below. Each reuse
            ' resets the connection, text and parameters, so parameters from a previous query
            ' never carry into the next.
            m_cmd1 = New OleDbCommand()
            m_cmd1.Connection = myOleDbConnection
            m_cmd1.CommandType = CommandType.Text
            m_cmd1.CommandText = StringaSql
            m_SqlDatAdap.SelectCommand = m_cmd1
            ' Fill opens and closes a closed connection by itself, which is why myOleDbConnection
            ' is never opened explicitly.
            m_SqlDatAdap.Fill(dataSet, "programma")

            Dim Sql As String
            Dim GloMaxCampo As Integer
            GloMaxCampo = 0

            ' With no active competition, nothing is read or written and only the connection
            ' cleanup runs.
            If dataSet.Tables(0).Rows.Count > 0 Then
                For riga = 0 To dataSet.Tables(0).Rows.Count - 1
                    ' riga is zero-based, so the first of three competitions shows as 0 di 3.
                    elaborazione.Text = "Importazione piattelli " & riga.ToString & " di " & dataSet.Tables(0).Rows.Count.ToString

                    ' DoEvents repaints the label and lets the form process messages during a long
                    ' pass.
                    Application.DoEvents()
                    ' Only batteries with FLAG_STATO = 1 are loaded. Column 0 of the programma row
                    ' supplies the year and column 1 the competition number. OleDb binds ?
                    ' placeholders by position, so the AddWithValue order must match the text.
                    Sql = "SELECT * FROM BATTERIE WHERE ANNO=? AND GARA=?"
                    Sql = Sql & " AND FLAG_STATO=1 ORDER BY BATTERIA, SERIE"

                    m_cmd1.Connection = myOleDbConnection
                    m_cmd1.CommandType = CommandType.Text
                    m_cmd1.CommandText = Sql
                    m_cmd1.Parameters.Clear()
                    m_cmd1.Parameters.AddWithValue("@Anno", dataSet.Tables(0).Rows(riga)(0).ToString)
                    m_cmd1.Parameters.AddWithValue("@Gara", dataSet.Tables(0).Rows(riga)(1))
                    m_SqlDatAdap.SelectCommand = m_cmd1
                    ' Each competition gets its own table (programma0, programma1 and so on),
                    ' which stays in the DataSet for the rest of the pass.
                    m_SqlDatAdap.Fill(dataSet, "programma" & riga.ToString)
                    For riga1 = 0 To dataSet.Tables("programma" & riga.ToString).Rows.Count - 1
                        Dim SqlEP As String
                        SqlEP = ""

                        ' Finds the shooters assigned to this battery. The competition comes from
                        ' the programma row, the day from column 2 of the battery row, and the
                        ' field and battery from its Campo and Batteria columns.
                        SqlEP = "SELECT * FROM NOMI WHERE GARA=? AND GIORNO=?"

                        SqlEP = SqlEP & " AND N_CAMPO=? AND BATTERIA=?"
                        Dim aConnectionStringEP As String
                        aConnectionStringEP = ConnectionStringEP
                        ' A new connection is created for each battery and closed after its six
                        ' positions are processed.
                        Dim myOleDbConnectionEP As OleDbConnection = New OleDbConnection(aConnectionStringEP)
                        m_cmd1.Connection = myOleDbConnectionEP
                        m_cmd1.CommandType = CommandType.Text
                        m_cmd1.CommandText = SqlEP
                        m_cmd1.Parameters.Clear()
                        m_cmd1.Parameters.AddWithValue("@Gara", dataSet.Tables(0).Rows(riga)(1))
                        m_cmd1.Parameters.AddWithValue("@Giorno", dataSet.Tables("programma" & riga.ToString).Rows(riga1)(2))
                        m_cmd1.Parameters.AddWithValue("@N_Campo", dataSet.Tables("programma" & riga.ToString).Rows(riga1)("Campo"))
                        m_cmd1.Parameters.AddWithValue("@Batteria", dataSet.Tables("programma" & riga.ToString).Rows(riga1)("Batteria"))
                        m_SqlDatAdap.SelectCommand = m_cmd1
                        ' The table name depends only on riga1, so it is reused across
                        ' competitions. Fill appends to an existing table, so clearing it first
                        ' keeps Rows(0) as the row for the current battery.
                        If dataSet.Tables.Contains("programmaep" & riga1) Then dataSet.Tables("programmaep" & riga1).Clear()
                        m_SqlDatAdap.Fill(dataSet, "programmaep" & riga1)
                        If dataSet.Tables("programmaep" & riga1).Rows.Count > 0 Then

                            Dim GloGiorno As Integer
                            Dim GloCampo As String
                            Dim GloBatteria As String
                            Dim GloDisciplina As String
                            Dim GloFlag_Stato As Integer
                            ' Only the first NOMI row is used. The discipline read here is a
                            ' default that Specialita from RISULTATI replaces when present.
                            GloGiorno = dataSet.Tables("programmaep" & riga1).Rows(0)("Giorno")
                            GloCampo = dataSet.Tables("programmaep" & riga1).Rows(0)("N_Campo")
                            GloBatteria = dataSet.Tables("programmaep" & riga1).Rows(0)("Batteria")
                            GloDisciplina = dataSet.Tables("programmaep" & riga1).Rows(0)("Disc")
                            GloFlag_Stato = dataSet.Tables("programma" & riga.ToString).Rows(riga1)("Flag_Stato")

                            ' Positions 1 to 6 map to columns Pettorale1 to Pettorale6 of NOMI.
                            ' They also map to the numbered BuoniPrec, Progressivo and
                            ' Reiscrizione columns of the battery row.
                            For pos = 1 To 6
                                Dim GloResult As String
                                Dim GloTotBuoni As Integer
                                Dim GloTotMancati As Integer
                                Dim GloTotPiattelli As Integer
                                Dim GloRisPrec As Integer
                                Dim GloProgressivo As Long
                                GloResult = ""
                                GloRisPrec = 0
                                GloTotBuoni = 0
                                GloTotMancati = 0
                                GloTotPiattelli = 0
                                Dim Pettorale As Integer
                                Pettorale = 0
                                ' Reset for each position, so the field size is chosen afresh from
                                ' that shooter's own RISULTATI row.
                                GloMaxCampo = 0
                                ' A blank bib leaves Pettorale at 0, and the whole position is
                                ' skipped.
                                If dataSet.Tables("programmaep" & riga1).Rows(0)("Pettorale" & pos.ToString).ToString.Trim = "" Then

                                Else
                                    Pettorale = dataSet.Tables("programmaep" & riga1).Rows(0)("Pettorale" & pos.ToString)
                                End If

                                If Pettorale > 0 Then
                                    ' Previous hits default to 0 when this position's BuoniPrec
                                    ' column is blank.
                                    If dataSet.Tables("programma" & riga.ToString).Rows(riga1)("BuoniPrec" & pos.ToString).ToString.Trim = "" Then

                                    Else
                                        GloRisPrec = CInt(dataSet.Tables("programma" & riga.ToString).Rows(riga1)("BuoniPrec" & pos.ToString))
                                    End If
                                    Dim GloFlag_Risultati As Boolean
                                    GloFlag_Risultati = dataSet.Tables("programma" & riga.ToString).Rows(riga1)("Flag_Stato") = 2 And dataSet.Tables("programma" & riga.ToString).Rows(riga1)("Flag_Risultati") = 1
                                    Dim GloPiattelli As String
                                    GloPiattelli = ""
                                    ' Named markers serve both providers. The OleDb command binds
                                    ' them in the order they are added, which matches their order
                                    ' in the text.
                                    SqlEP = "SELECT * FROM RISULTATI WHERE N_Campo=@N_Campo AND BATTERIA=@Batteria"
                                    SqlEP = SqlEP & " AND Gara=@Gara AND Pettorale=@Pettorale AND SERIE=@Serie"


                                    ' When GloEPMode is 0, RISULTATI is read from Access, using
                                    ' the alternative database when GloEP001C is 1. Any other
                                    ' value runs the same query against the local EP0001 MySQL
                                    ' database.
                                    If GloEPMode = 0 Then
                                        If GloEP001C = 1 Then
                                            aConnectionStringEP = ConnectionStringC
                                        Else
                                            aConnectionStringEP = ConnectionStringEP
                                        End If

                                        Dim aOleDbConnection As OleDbConnection = New OleDbConnection(aConnectionStringEP)
                                        m_cmd1.Connection = aOleDbConnection
                                        m_cmd1.CommandType = CommandType.Text
                                        m_cmd1.CommandText = SqlEP
                                        m_cmd1.Parameters.Clear()
                                        m_cmd1.Parameters.AddWithValue("@N_Campo", dataSet.Tables("programmaep" & riga1).Rows(0)("N_Campo"))
                                        m_cmd1.Parameters.AddWithValue("@Batteria", dataSet.Tables("programmaep" & riga1).Rows(0)("Batteria"))
                                        m_cmd1.Parameters.AddWithValue("@Gara", dataSet.Tables(0).Rows(riga)(1))
                                        m_cmd1.Parameters.AddWithValue("@Pettorale", Pettorale)
                                        m_cmd1.Parameters.AddWithValue("@Serie", dataSet.Tables("programmaep" & riga1).Rows(0)("Serie").ToString)
                                        m_SqlDatAdap.SelectCommand = m_cmd1
                                        ' Uses the same reuse pattern as programmaep: one table
                                        ' per position number, cleared before each refill.
                                        If dataSet.Tables.Contains("programmaepc" & pos) Then dataSet.Tables("programmaepc" & pos).Clear()
                                        m_SqlDatAdap.Fill(dataSet, "programmaepc" & pos)
                                        If dataSet.Tables("programmaepc" & pos).Rows.Count > 0 Then
                                            ' The first two characters of Specialita replace the
                                            ' discipline. A DT discipline then gets a 50-target
                                            ' field size; anything else gets 25.
                                            If dataSet.Tables("programmaepc" & pos).Rows(0)("Specialita") <> "" Then
                                                GloDisciplina = Strings.Left(dataSet.Tables("programmaepc" & pos).Rows(0)("Specialita"), 2)
                                            End If
                                            If GloMaxCampo = 0 And GloDisciplina = "DT" Then GloMaxCampo = 50
                                            If GloMaxCampo = 0 Then GloMaxCampo = 25
                                            ' A blank Piattelli leaves GloPiattelli empty, which
                                            ' after padding becomes an all-space result and
                                            ' produces no write.
                                            If dataSet.Tables("programmaepc" & pos).Rows(0)("Piattelli") <> "" Then
                                                GloPiattelli = dataSet.Tables("programmaepc" & pos).Rows(0)("Piattelli")

                                            End If
                                        End If
                                        aOleDbConnection.Close()
                                    Else
                                        ' The MySQL adapter opens and closes this local connection
                                        ' by itself during Fill.
                                        Dim ConnectionStringEPSQL As String = "server=localhost;database=EP0001;user id=epuser;password=<password>;port=3306;SslMode=none;UseCompression=True"
                                        Dim myConnectionEPSQL As New MySqlConnection(ConnectionStringEPSQL)
                                        Dim dttableprogep As DataTable
                                        Dim daprogep As MySqlDataAdapter

                                        daprogep = New MySqlDataAdapter()

                                        daprogep.SelectCommand = New MySqlCommand(SqlEP, myConnectionEPSQL)
                                        daprogep.SelectCommand.Parameters.AddWithValue("@N_Campo", dataSet.Tables("programmaep" & riga1).Rows(0)("N_Campo"))
                                        daprogep.SelectCommand.Parameters.AddWithValue("@Batteria", dataSet.Tables("programmaep" & riga1).Rows(0)("Batteria"))
                                        daprogep.SelectCommand.Parameters.AddWithValue("@Gara", dataSet.Tables(0).Rows(riga)(1))
                                        daprogep.SelectCommand.Parameters.AddWithValue("@Pettorale", Pettorale)
                                        daprogep.SelectCommand.Parameters.AddWithValue("@Serie", dataSet.Tables("programmaep" & riga1).Rows(0)("Serie").ToString)
                                        dttableprogep = New DataTable()
                                        daprogep.Fill(dttableprogep)
                                        ' Applies the same discipline and field-size rules as the
                                        ' Access branch.
                                        If dttableprogep.Rows.Count > 0 Then
                                            If dttableprogep.Rows(0)("Specialita") <> "" Then
                                                GloDisciplina = Strings.Left(dttableprogep.Rows(0)("Specialita"), 2)
                                            End If
                                            If GloMaxCampo = 0 And GloDisciplina = "DT" Then GloMaxCampo = 50
                                            If GloMaxCampo = 0 Then GloMaxCampo = 25
                                            If dttableprogep.Rows(0)("Piattelli") <> "" Then GloPiattelli = dttableprogep.Rows(0)("Piattelli")
                                        End If
                                    End If
                                    GloTotBuoni = 0
                                    GloTotMancati = 0
                                    ' Pads to the field size; characters beyond the field size are
                                    ' never read. For example, "1101" in a 25-target field becomes
                                    ' "1101" followed by 21 spaces.
                                    If Len(GloPiattelli) < GloMaxCampo Then
                                        GloPiattelli = GloPiattelli & Space(GloMaxCampo - Len(GloPiattelli))
                                    End If

                                    Dim GloPiattelliRis As String
                                    GloPiattelliRis = ""
                                    If GloMaxCampo = 25 And GloDisciplina = "DT" Then GloMaxCampo = 50
                                    Dim GloPiatt As String
                                    Dim GloPiattaux As String
                                    GloPiatt = ""
                                    GloPiattaux = ""
                                    ' Turns each target into "1" for a hit, "0" for a miss, or a
                                    ' space for any other character, counting hits and misses.
                                    ' "1101" padded to 25 gives 3 hits, 1 miss, a total of 4 and a
                                    ' 25-character result. When no RISULTATI row was found,
                                    ' GloMaxCampo is still 0, so the loop does not run and the
                                    ' empty result skips the write.
                                    For pi = 1 To GloMaxCampo
                                        GloPiatt = Mid(GloPiattelli, pi, 1)
                                        If GloPiatt <> "1" And GloPiatt <> "0" Then GloPiatt = " "
                                        GloPiattaux = " "
                                        If GloPiatt = "2" Then GloPiatt = " "
                                        If GloPiatt = "1" Then
                                            GloPiattaux = "1"
                                            GloTotBuoni = GloTotBuoni + 1
                                        End If
                                        If GloPiatt = "0" Then
                                            GloPiattaux = "0"
                                            GloTotMancati = GloTotMancati + 1
                                        End If
                                        GloPiattelliRis = GloPiattelliRis & GloPiattaux
                                    Next
                                    GloResult = GloPiattelliRis
                                    GloTotPiattelli = GloTotBuoni + GloTotMancati
                                    Dim GloProgressivoString As String
                                    ' Nothing is written for a shooter with no recorded target.
                                    If GloResult.Trim <> "" Then
                                        ' Finds the remote header row for this competition, day,
                                        ' field, battery and series. Its progressivo keys the
                                        ' per-shooter rows in risultatiriga; if no header exists,
                                        ' nothing is written.
                                        GloProgressivoString = "Select progressivo From risultatitestata where Anno = @Anno and Gara = @Gara and Giorno = @Giorno"
                                        GloProgressivoString = GloProgressivoString & " and campo = @Campo and Batteria = @Batteria and Serie = @Serie"
                                        Dim daprogep As MySqlDataAdapter

                                        daprogep = New MySqlDataAdapter()

                                        daprogep.SelectCommand = New MySqlCommand(GloProgressivoString, myConnectionSQL)
                                        daprogep.SelectCommand.Parameters.AddWithValue("@Anno", dataSet.Tables(0).Rows(riga)(0))
                                        daprogep.SelectCommand.Parameters.AddWithValue("@Gara", dataSet.Tables(0).Rows(riga)(1))
                                        daprogep.SelectCommand.Parameters.AddWithValue("@Giorno", dataSet.Tables("programma" & riga.ToString).Rows(riga1)(2))
                                        daprogep.SelectCommand.Parameters.AddWithValue("@Campo", dataSet.Tables("programmaep" & riga1).Rows(0)("N_Campo"))
                                        daprogep.SelectCommand.Parameters.AddWithValue("@Batteria", dataSet.Tables("programmaep" & riga1).Rows(0)("Batteria"))
                                        daprogep.SelectCommand.Parameters.AddWithValue("@Serie", dataSet.Tables("programmaep" & riga1).Rows(0)("Serie").ToString)
                                        Dim dttableprogep As New DataTable()
                                        daprogep.Fill(dttableprogep)
                                        If dttableprogep.Rows.Count > 0 Then
                                            GloProgressivo = dttableprogep.Rows(0)(0)
                                            ' This is the trimmed length that marks a stored
                                            ' string as complete: 15 for DT, 25 otherwise.
                                            Dim GloDispDT As Integer = IIf(GloDisciplina = "DT", 15, 25)
                                            ' Targets the row for this header, for the shooter's
                                            ' entry (the numbered Progressivo and Reiscrizione of
                                            ' the battery row) and for position pos. Rows whose
                                            ' stored Piattelli, once trimmed, already has exactly
                                            ' GloDispDT characters are skipped. So a trap row
                                            ' already holding 25 characters stays unchanged even
                                            ' if the new string differs.
                                            GloProgressivoString = "update risultatiriga set Piattelli = @Piattelli, TotaleBuoni = @TotaleBuoni , RisultatoPrecedente = @RisultatoPrecedente , "
                                            GloProgressivoString = GloProgressivoString & "TotalePiattelli = @TotalePiattelli where Progressivo = @Progressivo and ProgressivoIscr = @ProgressivoIscr and Reiscrizione = @Reiscrizione and Posizione = @Posizione and LENGTH(trim(Piattelli)) <> @Lunghezza"
                                            Dim aux As New MySqlCommand(GloProgressivoString, myConnectionSQL)
                                            aux.Parameters.AddWithValue("@Piattelli", GloResult)
                                            aux.Parameters.AddWithValue("@TotaleBuoni", GloTotBuoni)
                                            aux.Parameters.AddWithValue("@RisultatoPrecedente", GloRisPrec)
                                            aux.Parameters.AddWithValue("@TotalePiattelli", GloTotPiattelli)
                                            aux.Parameters.AddWithValue("@Progressivo", GloProgressivo)
                                            aux.Parameters.AddWithValue("@ProgressivoIscr", dataSet.Tables("programma" & riga.ToString).Rows(riga1)("Progressivo" & pos.ToString))
                                            aux.Parameters.AddWithValue("@Reiscrizione", dataSet.Tables("programma" & riga.ToString).Rows(riga1)("Reiscrizione" & pos.ToString))
                                            aux.Parameters.AddWithValue("@Posizione", pos)
                                            aux.Parameters.AddWithValue("@Lunghezza", GloDispDT)
                                            ' Runs on the connection opened at the start of the
                                            ' method; the number of affected rows is not checked.
                                            aux.ExecuteNonQuery()

                                        End If


                                    End If
                                End If
                            Next

                        End If
                        ' Closed whether or not NOMI returned a row.
                        myOleDbConnectionEP.Close()

                    Next
                Next
            End If
            ' Reached only after the full pass completes; on error, the catch block closes the
            ' connection instead.
            myOleDbConnection.Close()
        Catch ex As Exception

            ' The error entry's columns are the source tag, the pass start time, the operation
            ' description and the exception message.
            Dim item1 As New ListViewItem
            item1.Text = "EP0001"
            item1.SubItems.Add(tempo_elaborazione.ToString)
            item1.SubItems.Add("Lettura risultati da elfipa mdb")
            item1.SubItems.Add("ERROR - " + ex.Message)
            elaborazioni.Items.Add(item1)
            myOleDbConnection.Close()
        End Try
        ' Closes the remote connection on both the success path and the error path.
        If myConnectionSQL.State = ConnectionState.Open Then myConnectionSQL.Close()

    End Sub

    ''' <summary>
    ''' Fast polling loop that refreshes live results from the source selected by GloSourceLive.
    ''' </summary>
    Private Sub timerfast_Tick(sender As Object, e As EventArgs) Handles timerfast.Tick
        ' The timer is off while the import runs, so a tick cannot start a second pass while
        ' DoEvents pumps messages inside it. It is re-enabled at the end.
        timerfast.Enabled = False

        ' data2 and datameno2 run from two days before now to two days after. controlla_iscrizioni
        ' uses them as its window for competition start dates, so that window follows the latest
        ' fast tick.
        data2 = Now
        data2 = data2.AddDays(2)
        datameno2 = Now
        datameno2 = datameno2.AddDays(-2)
        ' "E" picks the Access or the MySQL reader according to GloEPMode, and "F" and "A" both
        ' use leggielfipanew. Any other value does nothing on this tick.
        If GloEPMode = 0 Then
            If GloSourceLive = "E" Then leggi_ep0001_mdb()
        Else
            If GloSourceLive = "E" Then leggi_ep0001_mysql()
        End If
        If GloSourceLive = "F" Then leggielfipanew()
        If GloSourceLive = "A" Then leggielfipanew()
        timerfast.Enabled = True
    End Sub


    ''' <summary>
    ''' Slower loop that refreshes rankings and then checks registrations.
    ''' </summary>
    Private Sub timerclassifiche_Tick(sender As Object, e As EventArgs) Handles timerclassifiche.Tick
        timerclassifiche.Enabled = False
        InitElfipaNew()
        ' When GareLucchetto is set, controllo_lucchetto runs instead of the individual and team
        ' ranking imports.
        If GareLucchetto Then
            controllo_lucchetto()
        Else
            importa_classifiche()
            importa_classifiche_squadra()
        End If
        timerclassifiche.Enabled = True
        controlla_iscrizioni()

    End Sub

    ''' <summary>
    ''' Manual trigger that runs the same sequence as timerclassifiche_Tick. The timer is paused
    ''' during the imports and restarted before controlla_iscrizioni.
    ''' </summary>
    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        timerclassifiche.Enabled = False
        InitElfipaNew()
        If GareLucchetto Then
            controllo_lucchetto()
        Else
            importa_classifiche()
            importa_classifiche_squadra()
        End If
        timerclassifiche.Enabled = True
        controlla_iscrizioni()
    End Sub

    ''' <summary>
    ''' For competitions starting near the current date, looks for remote ranking headers with no
    ''' matching registration. If any competition has one, leggi_iscrizioni is called once. Errors
    ''' are shown in elaborazioni and passed to scrivilogerrori.
    ''' </summary>
    Private Sub controlla_iscrizioni()
        elaborazione.Text = "Controllo iscrizioni gara in corso..."
        Application.DoEvents()
        ' Uses the same remote database and options as leggi_ep0001_mdb, but with its own
        ' connection.
        Dim sConnectionStringstd As String = "server=results-host.example;database=" & codicelicenza & ";user id=root;password=<password>;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        Dim myConnectionstd As New MySqlConnection(sConnectionStringstd)

        Try
            Dim ConnectionString As String
            ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
            Dim temposcarico As Date
            temposcarico = Now
            Dim myOleDbConnection As OleDbConnection = New OleDbConnection(ConnectionString)

            Dim StringaSql As String

            StringaSql = "Select Anno, Gara, Specialita, Nome_Societa, Denominazione1 "
            StringaSql = StringaSql & "from  Programma  "
            ' The window bounds come from datameno2 and data2, which timerfast_Tick sets. A start
            ' date on either bound is included.
            StringaSql = StringaSql & "where (Data_Inizio >=#" & prepara_data_now(datameno2) & "# and Data_Inizio <= #" & prepara_data_now(data2) & "#) "


            Dim dataSet As New DataSet()
            Dim m_SqlDatAdap As New OleDbDataAdapter()
            Dim m_cmd1 As New OleDbCommand
            m_cmd1.Connection = myOleDbConnection
            m_cmd1.CommandType = CommandType.Text
            m_cmd1.CommandText = StringaSql
            m_SqlDatAdap.SelectCommand = m_cmd1
            m_SqlDatAdap.Fill(dataSet, "programma")
            Dim Trovato As Boolean
            Trovato = False
            ' The remote connection is opened only when at least one competition falls in the
            ' window.
            If dataSet.Tables(0).Rows.Count > 0 Then
                myConnectionstd.Open()
                For i = 0 To dataSet.Tables(0).Rows.Count - 1
                    ' Reopens the connection if it has fallen to Closed between iterations.
                    If myConnectionstd.State = ConnectionState.Closed Then myConnectionstd.Open()

                    ' This is a correlated subquery. A classifichetestata row is returned when the
                    ' subquery yields NULL, which is the case when no iscrizioni row matches its
                    ' progressivo (as progressivoiscr), reiscrizione, anno and gara. The outer
                    ' filter limits it to this competition.
                    StringaSql = "select * from classifichetestata a where " & vbCrLf
                    StringaSql = StringaSql & "                        (select anno from iscrizioni b where a.progressivo = b.progressivoiscr and " & vbCrLf
                    StringaSql = StringaSql & "                        a.reiscrizione = b.Reiscrizione and a.anno = b.anno and a.gara = b.Gara) is null " & vbCrLf
                    StringaSql = StringaSql & "                        and a.Anno = @Anno and a.gara= @Gara"
                    Dim aprempgaraSTD As MySqlDataAdapter
                    aprempgaraSTD = New MySqlDataAdapter()
                    aprempgaraSTD.SelectCommand = New MySqlCommand(StringaSql, myConnectionstd)
                    aprempgaraSTD.SelectCommand.Parameters.AddWithValue("@Anno", dataSet.Tables(0).Rows(i).Item(0))
                    aprempgaraSTD.SelectCommand.Parameters.AddWithValue("@Gara", dataSet.Tables(0).Rows(i).Item(1))

                    Dim dttableprempSTD As New DataTable()
                    aprempgaraSTD.Fill(dttableprempSTD)
                    ' One orphaned header in any competition is enough, but the loop still runs
                    ' over the rest. For example, with three competitions where only the second
                    ' has one, leggi_iscrizioni runs once after the loop.
                    If dttableprempSTD.Rows.Count > 0 Then
                        Trovato = True
                    End If
                Next
            End If
            ' Closes the Access connection before leggi_iscrizioni is called.
            myOleDbConnection.Close()
            If Trovato Then
                leggi_iscrizioni()
            End If

        Catch ex As Exception
            Dim item1 As New ListViewItem
            item1.Text = "Controllo Iscrizioni"
            item1.SubItems.Add(Now.ToString)
            item1.SubItems.Add("Controllo iscrizioni")
            item1.SubItems.Add("ERROR - " + ex.Message)
            elaborazioni.Items.Add(item1)
            ' Reads back the entry just added and converts its time column to a Date with CDate,
            ' so the logged values match what is displayed.
            scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, CDate(elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(1).Text), elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(3).Text)

        End Try
        ' Closes the remote connection whether the check succeeded or failed.
        If myConnectionstd.State = ConnectionState.Open Then myConnectionstd.Close()
    End Sub
End Class
