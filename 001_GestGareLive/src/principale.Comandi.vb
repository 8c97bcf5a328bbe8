Imports System.IO
Imports System.Text
Imports MySql.Data.MySqlClient

Partial Public Class principale
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads C:\GestGare\SetUpGG.dat. Line 1 is the ServerDati record (1-based columns: Drive 2-3,
    ''' Path 4-183, AbilLive 470, SocietaLive 472-475 = licence code, SourceLive 476, MySqlUser
    ''' 477-508, MySqlPsw 509-540, MySqlServer 541-572, MySqlLicenza 573-579); the lines after it hold
    ''' the EP settings: 2 GloEPMode, 3 GloEP001C, 4 xDataBaseEp, 5 XDataBaseEpC.
    ''' </summary>
    Private Sub LeggiSetUpNew()
        Try
            ' Encoding.Default is the system ANSI code page, so the fixed column positions below
            ' count characters as decoded in that code page.
            Dim lines() As String = File.ReadAllLines("C:\GestGare\SetUpGG.dat", System.Text.Encoding.Default)
            ' Copies at most rigasetup.Length lines. Extra lines in the file are ignored, and if
            ' the file is shorter, the remaining rigasetup entries keep whatever they held before.
            For i As Integer = 0 To Math.Min(lines.Length, rigasetup.Length) - 1
                rigasetup(i) = lines(i)
            Next
            ' Only the record up to the SourceLive column is required. Mid returns an empty string
            ' when its start is past the end, so a record between 476 and 579 characters long
            ' leaves the MySQL user, password, server and licence fields empty instead of
            ' throwing.
            If Len(rigasetup(0)) < 476 Then Throw New Exception("SetUpGG.dat incompleto")
            ' The 180 characters from column 4 cover the Path columns 4-183. The two Drive
            ' characters are prepended to form xDataBase, the Jet data source that the imports
            ' below open.
            XPath = Trim(Mid(rigasetup(0), 4, 180))
            xDataBase = Trim(Mid(rigasetup(0), 2, 2)) & XPath
            ' Val gives 0 for a blank or non-digit column.
            GloAbilLive = Val(Mid(rigasetup(0), 470, 1))
            GloSocietaLive = Trim(Mid(rigasetup(0), 472, 4))
            ' codicelicenza becomes the database name in the remote MySQL connection strings of
            ' the import routines.
            codicelicenza = GloSocietaLive
            GloSourceLive = Mid(rigasetup(0), 476, 1)
            GloUser = Trim(Mid(rigasetup(0), 477, 32))
            GloPsw = Trim(Mid(rigasetup(0), 509, 32))
            GloServer = Trim(Mid(rigasetup(0), 541, 32))
            GloLicenza = Trim(Mid(rigasetup(0), 573, 7))
            GloEPMode = Val(rigasetup(1))
            GloEP001C = Val(rigasetup(2))
            xDataBaseEp = Trim(rigasetup(3))
            XDataBaseEpC = Trim(rigasetup(4))
        Catch ex As Exception
            ' This is the common error pattern: a list item holding operation, start time,
            ' description and outcome is shown in elaborazioni, and the same four texts are
            ' appended to the log file.
            Dim li As New ListViewItem
            li.Text = "SetUp"
            li.SubItems.Add(Now.ToString)
            li.SubItems.Add("Lettura SetUpGG.dat")
            li.SubItems.Add("ERROR - " & ex.Message)
            elaborazioni.Items.Add(li)
            ' The last item in elaborazioni is the one just added, so its four texts are the ones
            ' logged.
            scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(3).Text)
        End Try
    End Sub

    ''' <summary>
    ''' Appends operazione;inizio;descrizione;esito to LogErrori.txt beside the program. Never throws.
    ''' </summary>
    Public Sub scrivilogerrori(ByVal operazione As String, ByVal inizio As String, ByVal descrizione As String, ByVal esito As String)
        Try
            ' The fields are joined with ';' exactly as given, so a semicolon inside an error
            ' message appears as an extra field to anyone splitting the line.
            File.AppendAllText(Application.StartupPath & "/LogErrori.txt", operazione & ";" & inizio & ";" & descrizione & ";" & esito & vbCrLf, Encoding.UTF8)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' The tray icon is hidden before exiting so it does not remain in the notification area.
        NotifyIcon1.Visible = False
        Application.Exit()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' Stops the five polling timers. The watchdog timer wd is not touched and keeps running.
        temporizzatore.Enabled = False
        timerclassifiche.Enabled = False
        timerprogrammaiscrizioni.Enabled = False
        timerfast.Enabled = False
        timerisrizioni.Enabled = False
    End Sub

    Private Sub wd_Tick(sender As Object, e As EventArgs) Handles wd.Tick
        ' Each Tick handler disables its own timer while it works. Code it calls, such as
        ' Application.DoEvents in the import routines, can dispatch further timer ticks, and the
        ' disabled timer cannot re-enter its own handler.
        wd.Enabled = False
        LeggiWatchDog()
        wd.Enabled = True
    End Sub

    Private Sub temporizzatore_Tick(sender As Object, e As EventArgs) Handles temporizzatore.Tick
        temporizzatore.Enabled = False
        ' Order per tick: non-numeric series results, then the 2022 variant only when risultatidue
        ' is set, then A/B/Q series, battery status, and targets.
        leggi_risultati_serie_non_numeriche()
        If risultatidue Then leggi_risultati_serie_non_numeriche_2022()
        leggi_risultati_serie_a_b_q()
        aggiorna_stato_batteria()
        recupera_piattelli()
        temporizzatore.Enabled = True
    End Sub

    Private Sub timerprogrammaiscrizioni_Tick(sender As Object, e As EventArgs) Handles timerprogrammaiscrizioni.Tick
        timerprogrammaiscrizioni.Enabled = False
        leggi_aggiorna_programma()
        leggi_iscrizioni()
        timerprogrammaiscrizioni.Enabled = True
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' Runs the same handler as the timer, so it also re-enables timerprogrammaiscrizioni, even
        ' after Button2 stopped it.
        timerprogrammaiscrizioni_Tick(sender, e)
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        importa_societa()
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        controlla_aggiornamenti()
    End Sub

    ''' <summary>
    ''' Individual counterpart of importa_classifiche_squadra: the rankings of every group that is
    ''' not a team group (Cod_Gruppo below 300 or from 500) of today's competitions. The groups go
    ''' through importa_gruppi_classifiche; per competition the online rows are cleared and two
    ''' semicolon files are bulk-loaded: classifichetestata
    ''' (anno;gara;gruppo;posizione;nome;totale;tot_qualifica;tot_finale;progressivo;reiscrizione;,
    ''' the shooter is Progressivo1/Reiscrizione1) and classificheriga
    ''' (anno;gara;gruppo;posizione;tipo;numero;valore;, tipo 1 series 1-8 and 9 = F, 2 barrage,
    ''' 3 americano, as the team series file).
    ''' </summary>
    Private Sub importa_classifiche()
        Dim connString As String
        ' Jet OLEDB 4.0 reads the local database whose path was built in LeggiSetUpNew.
        ' DataAdapter.Fill opens and closes this connection by itself.
        connString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        Dim Conn As New System.Data.OleDb.OleDbConnection(connString)
        Dim xSQLL As String
        Dim inizio As DateTime
        ' One start time is taken here and used as the time of every log entry this call writes.
        inizio = Now()
        Dim connStringMysql As String
        ' allowLoadLocalInfile=True lets the client send the local csv files for LOAD DATA LOCAL
        ' INFILE. POOLING=FALSE makes each Close end the server session.
        connStringMysql = "server=results-db.example;database=" & codicelicenza & ";user id=root;password=DB_PASSWORD;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=True;POOLING=FALSE"
        Dim MySqlConn As New MySqlConnection(connStringMysql)
        ' The streams are declared outside the Try so the Catch can close them.
        Dim MyFileTestata As FileStream = Nothing, MyFileRiga As FileStream = Nothing
        Try
            Dim dataSet As New DataSet
            Dim dataAdapter As New System.Data.OleDb.OleDbDataAdapter
            Dim dataCommand As New OleDb.OleDbCommand
            ' Only competitions whose date range contains today are included. Cod_Gruppo 299 and
            ' 500 are kept, while 300 to 499 are left out. The ordering by anno and gara keeps
            ' each competition's rows contiguous, which the change test in the loop relies on.
            xSQLL = "select classifiche.Anno, classifiche.Gara, Cod_Gruppo, classifiche.Posizione, classifiche.Nome, " & _
                   " Totale, Tot_Qualifica, Tot_Finale, Progressivo1, Reiscrizione1, Serie1, Serie2," & vbCrLf & _
                   "Serie3, Serie4, Serie5, Serie6, Serie7, Serie8, SerieF, Barrage1, Barrage2, Barrage3," & vbCrLf & _
                   "Americano1, Americano2, Americano3" & vbCrLf & _
                   "from classifiche, programma" & vbCrLf &
                   "where (Cod_Gruppo < 300 or Cod_Gruppo >= 500) and programma.anno = classifiche.anno and classifiche.gara = programma.gara" & vbCrLf & _
                   " and  programma.data_inizio <= #" & prepara_data_now(Now) & "# and programma.data_fine >= #" & prepara_data_now(Now) & "# order by classifiche.anno, classifiche.gara, cod_gruppo, Posizione   "
            dataCommand.Connection = Conn
            dataCommand.CommandType = CommandType.Text
            dataCommand.CommandText = xSQLL
            dataAdapter.SelectCommand = dataCommand
            dataAdapter.Fill(dataSet, "programma")
            ' With no rows, nothing is done online: importa_gruppi_classifiche is not called and
            ' the MySQL connection is never opened.
            If dataSet.Tables(0).Rows.Count > 0 Then
                ' importa_gruppi_classifiche runs before this method opens its own MySQL
                ' connection or deletes any rankings.
                importa_gruppi_classifiche()
                Dim xSQL As String
                MySqlConn.Open()
                Dim anno, gara As Long
                ' Starting at 0, the first row triggers a deletion unless both its year and
                ' competition are 0.
                anno = 0
                gara = 0
                ' Slashes and colons from Now.ToString are replaced by spaces because Windows file
                ' names cannot contain them. File.Create does not create folders, so the csv
                ' subfolder must already exist. The names are kept in variables, so the two
                ' separate Now calls need not agree.
                Dim nomefileTestata As String = Application.StartupPath & "/csv/classifichetestata" & Now().ToString.Replace("/", " ").Replace(":", " ") & ".csv"
                Dim NomeFile2 As String = Application.StartupPath & "/csv/classificheriga" & Now().ToString.Replace("/", " ").Replace(":", " ") & ".csv"
                MyFileTestata = File.Create(nomefileTestata)
                MyFileRiga = File.Create(NomeFile2)
                For i As Integer = 0 To dataSet.Tables(0).Rows.Count - 1
                    Dim r As DataRow = dataSet.Tables(0).Rows(i)
                    ' The test fires whenever year or competition changes. Each competition's
                    ' online rows are therefore deleted once, while the files are still being
                    ' written. They stay empty until the LOAD statements at the end.
                    If Val(r(0)) <> anno Or Val(r(1)) <> gara Then
                        anno = CLng(Val(r(0)))
                        gara = CLng(Val(r(1)))
                        ' Both DELETE statements run in one command and share the @Anno and @Gara
                        ' parameters.
                        xSQL = "delete from classifichetestata where Anno = @Anno and Gara = @Gara; delete from classificheriga where Anno = @Anno and Gara = @Gara"
                        Dim MysqlCommand2 As New MySqlCommand(xSQL, MySqlConn)
                        MysqlCommand2.Parameters.AddWithValue("@Anno", anno)
                        MysqlCommand2.Parameters.AddWithValue("@Gara", gara)
                        MysqlCommand2.ExecuteNonQuery()
                    End If
                    ' chiave (anno;gara;gruppo;posizione;) starts every line of both files, so a
                    ' header line and its detail lines share the same key.
                    Dim chiave As String = r(0).ToString & ";" & r(1).ToString & ";" & r(2).ToString & ";" & r(3).ToString & ";"
                    ' An empty Tot_Qualifica, including DBNull, whose ToString is "", is written
                    ' as 0. Every other empty field is written as an empty field.
                    Dim RigaTesta As String = chiave & r(4).ToString & ";" & r("Totale").ToString & ";" & _
                        IIf(r("Tot_Qualifica").ToString = "", "0", r("Tot_Qualifica").ToString) & ";" & r("Tot_Finale").ToString & ";" & _
                        r("Progressivo1").ToString & ";" & r("Reiscrizione1").ToString & ";" & vbCrLf
                    ' GetBytes never emits the byte-order mark, so no BOM reaches the files even
                    ' though the encoder is built with True.
                    Dim encodingDataT As Byte() = New UTF8Encoding(True).GetBytes(RigaTesta)
                    MyFileTestata.Write(encodingDataT, 0, encodingDataT.Length)
                    Dim RigaRiga As String = ""
                    ' n 1-8 reads Serie1-Serie8, while n 9 reads SerieF and writes numero 9. Only
                    ' empty series are skipped; a series of 0 is written. Example: Serie3 = 23
                    ' gives chiave followed by 1;3;23;.
                    For n As Integer = 1 To 9
                        Dim serie As String = "F"
                        If n <> 9 Then serie = n.ToString
                        If r("Serie" & serie).ToString <> "" Then RigaRiga &= chiave & "1;" & n.ToString & ";" & r("Serie" & serie).ToString & ";" & vbCrLf
                    Next
                    For n As Integer = 1 To 3
                        ' Barrage and americano values are skipped both when empty and when "0",
                        ' so a zero barrage produces no line, unlike a zero series.
                        If r("Barrage" & n.ToString).ToString <> "0" And r("Barrage" & n.ToString).ToString <> "" Then RigaRiga &= chiave & "2;" & n.ToString & ";" & r("Barrage" & n.ToString).ToString & ";" & vbCrLf
                        If r("Americano" & n.ToString).ToString <> "0" And r("Americano" & n.ToString).ToString <> "" Then RigaRiga &= chiave & "3;" & n.ToString & ";" & r("Americano" & n.ToString).ToString & ";" & vbCrLf
                    Next
                    Dim encodingDataR As Byte() = New UTF8Encoding(True).GetBytes(RigaRiga)
                    MyFileRiga.Write(encodingDataR, 0, encodingDataR.Length)
                Next
                ' The files are closed before loading so all bytes are flushed and the files are
                ' not held open during the LOAD.
                MyFileTestata.Close()
                MyFileRiga.Close()
                ' A failure here goes to the outer Catch, so neither LOAD runs and the csv files
                ' are not deleted. The competitions' online rows have already been removed.
                xSQL = "SET GLOBAL local_infile = true;"
                Dim MysqlCommand33 As New MySqlCommand(xSQL, MySqlConn)
                MysqlCommand33.ExecuteNonQuery()
                ' Each file is loaded inside its own Try, so a failed header load is logged and
                ' the detail load still runs. carico(2) names the file in the log.
                For Each carico As String() In {New String() {nomefileTestata, "classifichetestata", "testata"}, New String() {NomeFile2, "classificheriga", "riga"}}
                    ' Backslashes become forward slashes because a backslash is an escape
                    ' character inside a MySQL string literal. The LINES TERMINATED BY literal
                    ' holds a real CR LF, matching the vbCrLf at the end of each written line.
                    xSQL = "LOAD DATA LOW_PRIORITY LOCAL INFILE '" & carico(0).Replace("\", "/") & "' INTO TABLE " & carico(1) & " FIELDS TERMINATED BY ';' " & _
                        " LINES TERMINATED BY '" & vbCrLf & "' ;"
                    Try
                        Dim MysqlCommand As New MySqlCommand(xSQL, MySqlConn)
                        MysqlCommand.ExecuteNonQuery()
                    Catch ex As Exception
                        Dim riga As New System.Windows.Forms.ListViewItem
                        riga.Text = "Classifiche"
                        riga.SubItems.Add(inizio.ToString)
                        riga.SubItems.Add("Importazione classifiche " & carico(2))
                        riga.SubItems.Add("ERROR LOAD LOCAL INFILE " & carico(2) & " - " & ex.Message)
                        elaborazioni.Items.Add(riga)
                        scrivilogerrori(elaborazioni.Items.Item(elaborazioni.Items.Count - 1).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(3).Text)
                    End Try
                Next
                ' Both files are deleted whether or not their LOAD succeeded.
                File.Delete(nomefileTestata)
                File.Delete(NomeFile2)
            End If
        Catch ex As Exception
            Dim riga As New System.Windows.Forms.ListViewItem
            riga.Text = "Classifiche"
            riga.SubItems.Add(inizio.ToString)
            riga.SubItems.Add("Importazione classifiche")
            riga.SubItems.Add("ERROR  - " & ex.Message)
            elaborazioni.Items.Add(riga)
            scrivilogerrori(elaborazioni.Items.Item(elaborazioni.Items.Count - 1).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(3).Text)
            ' The streams may already be closed at this point. Calling FileStream.Close again does
            ' no harm.
            If MyFileTestata IsNot Nothing Then MyFileTestata.Close()
            If MyFileRiga IsNot Nothing Then MyFileRiga.Close()
        End Try
        ' Placed after the Try, so the connection is closed on both the success and the error
        ' path.
        If MySqlConn.State = ConnectionState.Open Then MySqlConn.Close()
    End Sub

    ''' <summary>
    ''' The job of leggi_ep0001_mdb with the EP data (NOMI and RISULTATI) read from the local MySQL
    ''' database EP0001: the targets of today's squads in play (FLAG_STATO = 1) go to risultatiriga.
    ''' </summary>
    Private Sub leggi_ep0001_mysql()
        ' Three sources are used: Jet for the programme and BATTERIE, the remote results database
        ' for risultatitestata and risultatiriga, and the local EP0001 database for NOMI and
        ' RISULTATI.
        Dim ConnectionString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        Dim myOleDbConnection As New OleDb.OleDbConnection(ConnectionString)
        Dim ConnectionStringSQL As String = "server=results-host.example;database=" & codicelicenza & ";user id=root;password=<password>;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        Dim myConnectionSQL As New MySqlConnection(ConnectionStringSQL)
        Dim ConnectionStringEPSQL As String = "server=localhost;database=EP0001;user id=epuser;password=<password>;port=3306;SslMode=none;UseCompression=True"
        ' The EP0001 connection is never opened here. Each MySqlDataAdapter.Fill opens and closes
        ' it.
        Dim myConnectionEPSQL As New MySqlConnection(ConnectionStringEPSQL)
        Dim tempo_elaborazione As Date = Now
        Try
            ' The remote connection is opened up front because ExecuteNonQuery needs it open. The
            ' header Fill calls find it open and leave it open.
            myConnectionSQL.Open()
            Dim dataSet As New DataSet()
            Dim m_SqlDatAdap As New OleDb.OleDbDataAdapter()
            Dim m_cmd1 As New OleDb.OleDbCommand()
            m_cmd1.Connection = myOleDbConnection
            m_cmd1.CommandType = CommandType.Text
            m_cmd1.CommandText = "select * from programma where programma.data_inizio <= #" & prepara_data_now(Now) & "# and programma.data_fine >= #" & prepara_data_now(Now) & "#"
            m_SqlDatAdap.SelectCommand = m_cmd1
            m_SqlDatAdap.Fill(dataSet, "programma")
            Dim GloMaxCampo As Integer = 0
            For riga = 0 To dataSet.Tables(0).Rows.Count - 1
                ' The label shows the 0-based index, for example "0 di 3" for the first of three
                ' competitions.
                elaborazione.Text = "Importazione piattelli " & riga.ToString & " di " & dataSet.Tables(0).Rows.Count.ToString
                Application.DoEvents()
                ' OleDb binds ? parameters by position, not by name, so Anno must be added before
                ' Gara.
                m_cmd1.CommandText = "SELECT * FROM BATTERIE WHERE ANNO=? AND GARA=? AND FLAG_STATO=1 ORDER BY BATTERIA, SERIE"
                m_cmd1.Parameters.Clear()
                m_cmd1.Parameters.AddWithValue("@Anno", dataSet.Tables(0).Rows(riga)(0).ToString)
                m_cmd1.Parameters.AddWithValue("@Gara", dataSet.Tables(0).Rows(riga)(1))
                ' Each competition's batteries go into a new table named programma plus the index,
                ' so Tables(0) remains the programme list that riga walks.
                m_SqlDatAdap.Fill(dataSet, "programma" & riga.ToString)
                For Each batteria As DataRow In dataSet.Tables("programma" & riga.ToString).Rows
                    ' Only the first NOMI row matching gara, day (column 2 of the battery), campo
                    ' and batteria is used. With none, the battery is skipped.
                    Dim danomi As New MySqlDataAdapter("SELECT * FROM NOMI WHERE GARA=@Gara AND GIORNO=@Giorno AND N_CAMPO=@N_Campo AND BATTERIA=@Batteria", myConnectionEPSQL)
                    danomi.SelectCommand.Parameters.AddWithValue("@Gara", dataSet.Tables(0).Rows(riga)(1))
                    danomi.SelectCommand.Parameters.AddWithValue("@Giorno", batteria(2))
                    danomi.SelectCommand.Parameters.AddWithValue("@N_Campo", batteria("Campo"))
                    danomi.SelectCommand.Parameters.AddWithValue("@Batteria", batteria("Batteria"))
                    Dim nomi As New DataTable()
                    danomi.Fill(nomi)
                    If nomi.Rows.Count = 0 Then Continue For
                    Dim GloDisciplina As String = nomi.Rows(0)("Disc").ToString
                    ' There are six shooter positions, Pettorale1 to Pettorale6. An empty or zero
                    ' bib skips the position. GloMaxCampo is reset for every position.
                    For pos = 1 To 6
                        Dim Pettorale As Integer = 0
                        GloMaxCampo = 0
                        If nomi.Rows(0)("Pettorale" & pos.ToString).ToString.Trim <> "" Then Pettorale = nomi.Rows(0)("Pettorale" & pos.ToString)
                        If Pettorale = 0 Then Continue For
                        Dim GloRisPrec As Integer = 0
                        ' BuoniPrec of the battery for this position becomes RisultatoPrecedente,
                        ' defaulting to 0 when empty.
                        If batteria("BuoniPrec" & pos.ToString).ToString.Trim <> "" Then GloRisPrec = CInt(batteria("BuoniPrec" & pos.ToString))
                        Dim GloPiattelli As String = ""
                        Dim daprogep As New MySqlDataAdapter("SELECT * FROM RISULTATI WHERE N_Campo=@N_Campo AND BATTERIA=@Batteria AND Gara=@Gara AND Pettorale=@Pettorale AND SERIE=@Serie", myConnectionEPSQL)
                        daprogep.SelectCommand.Parameters.AddWithValue("@N_Campo", nomi.Rows(0)("N_Campo"))
                        daprogep.SelectCommand.Parameters.AddWithValue("@Batteria", nomi.Rows(0)("Batteria"))
                        daprogep.SelectCommand.Parameters.AddWithValue("@Gara", dataSet.Tables(0).Rows(riga)(1))
                        daprogep.SelectCommand.Parameters.AddWithValue("@Pettorale", Pettorale)
                        daprogep.SelectCommand.Parameters.AddWithValue("@Serie", nomi.Rows(0)("Serie").ToString)
                        Dim dttableprogep As New DataTable()
                        daprogep.Fill(dttableprogep)
                        If dttableprogep.Rows.Count > 0 Then
                            ' A non-empty Specialita overrides the discipline taken from NOMI with
                            ' its first two characters. The target count is 50 for DT and 25
                            ' otherwise. Without a RISULTATI row it stays 0, the loop below does
                            ' not run, and the position is skipped.
                            If dttableprogep.Rows(0)("Specialita") <> "" Then GloDisciplina = Strings.Left(dttableprogep.Rows(0)("Specialita"), 2)
                            If GloMaxCampo = 0 And GloDisciplina = "DT" Then GloMaxCampo = 50
                            If GloMaxCampo = 0 Then GloMaxCampo = 25
                            If dttableprogep.Rows(0)("Piattelli") <> "" Then GloPiattelli = dttableprogep.Rows(0)("Piattelli")
                        End If
                        ' The string is padded with spaces to the target count, so Mid below
                        ' always finds a character.
                        If Len(GloPiattelli) < GloMaxCampo Then GloPiattelli = GloPiattelli & Space(GloMaxCampo - Len(GloPiattelli))
                        If GloMaxCampo = 25 And GloDisciplina = "DT" Then GloMaxCampo = 50
                        Dim GloResult As String = ""
                        Dim GloTotBuoni As Integer = 0
                        Dim GloTotMancati As Integer = 0
                        ' Each character counts as 1 for a good target, 0 for a miss, and anything
                        ' else becomes a space. Example, not DT: "1101" padded to 25 gives 3 good,
                        ' 1 missed and TotalePiattelli 4.
                        For pi = 1 To GloMaxCampo
                            Dim GloPiatt As String = Mid(GloPiattelli, pi, 1)
                            If GloPiatt <> "1" And GloPiatt <> "0" Then GloPiatt = " "
                            If GloPiatt = "1" Then GloTotBuoni = GloTotBuoni + 1
                            If GloPiatt = "0" Then GloTotMancati = GloTotMancati + 1
                            GloResult = GloResult & GloPiatt
                        Next
                        ' A position with no target shot yet (all spaces) writes nothing.
                        If GloResult.Trim = "" Then Continue For
                        ' The line belongs to the header identified by anno, gara, day, campo,
                        ' batteria and serie. The first progressivo found is used, and with no
                        ' header the position is skipped.
                        Dim datestata As New MySqlDataAdapter("Select progressivo From risultatitestata where Anno = @Anno and Gara = @Gara and Giorno = @Giorno and campo = @Campo and Batteria = @Batteria and Serie = @Serie", myConnectionSQL)
                        datestata.SelectCommand.Parameters.AddWithValue("@Anno", dataSet.Tables(0).Rows(riga)(0))
                        datestata.SelectCommand.Parameters.AddWithValue("@Gara", dataSet.Tables(0).Rows(riga)(1))
                        datestata.SelectCommand.Parameters.AddWithValue("@Giorno", batteria(2))
                        datestata.SelectCommand.Parameters.AddWithValue("@Campo", nomi.Rows(0)("N_Campo"))
                        datestata.SelectCommand.Parameters.AddWithValue("@Batteria", nomi.Rows(0)("Batteria"))
                        datestata.SelectCommand.Parameters.AddWithValue("@Serie", nomi.Rows(0)("Serie").ToString)
                        Dim testata As New DataTable()
                        datestata.Fill(testata)
                        If testata.Rows.Count = 0 Then Continue For
                        ' The shooter line is matched by header, ProgressivoIscr and Reiscrizione
                        ' from the battery's column for this position, and posizione. It is left
                        ' unchanged when its stored trimmed Piattelli is exactly @Lunghezza
                        ' characters long: 15 for DT, 25 otherwise.
                        Dim aux As New MySqlCommand("update risultatiriga set Piattelli = @Piattelli, TotaleBuoni = @TotaleBuoni , RisultatoPrecedente = @RisultatoPrecedente , " & _
                            "TotalePiattelli = @TotalePiattelli where Progressivo = @Progressivo and ProgressivoIscr = @ProgressivoIscr and Reiscrizione = @Reiscrizione and Posizione = @Posizione and LENGTH(trim(Piattelli)) <> @Lunghezza", myConnectionSQL)
                        aux.Parameters.AddWithValue("@Piattelli", GloResult)
                        aux.Parameters.AddWithValue("@TotaleBuoni", GloTotBuoni)
                        aux.Parameters.AddWithValue("@RisultatoPrecedente", GloRisPrec)
                        aux.Parameters.AddWithValue("@TotalePiattelli", GloTotBuoni + GloTotMancati)
                        aux.Parameters.AddWithValue("@Progressivo", testata.Rows(0)(0))
                        aux.Parameters.AddWithValue("@ProgressivoIscr", batteria("Progressivo" & pos.ToString))
                        aux.Parameters.AddWithValue("@Reiscrizione", batteria("Reiscrizione" & pos.ToString))
                        aux.Parameters.AddWithValue("@Posizione", pos)
                        aux.Parameters.AddWithValue("@Lunghezza", IIf(GloDisciplina = "DT", 15, 25))
                        aux.ExecuteNonQuery()
                    Next
                Next
            Next
        Catch ex As Exception
            ' Any error ends the whole run for every remaining competition, and only this one
            ' entry is logged.
            Dim item1 As New ListViewItem
            item1.Text = "EP0001"
            item1.SubItems.Add(tempo_elaborazione.ToString)
            item1.SubItems.Add("Lettura risultati da EP0001 MySQL")
            item1.SubItems.Add("ERROR - " + ex.Message)
            elaborazioni.Items.Add(item1)
            scrivilogerrori(item1.Text, item1.SubItems(1).Text, item1.SubItems(2).Text, item1.SubItems(3).Text)
        End Try
        ' Fill has already closed the Jet connection, and Close on a closed connection has no
        ' effect.
        myOleDbConnection.Close()
        If myConnectionSQL.State = ConnectionState.Open Then myConnectionSQL.Close()
    End Sub
End Class
