' Reads per-position results from the fixed-record file elfipa.txt, matches each of the 16 fields
' against the local Jet database (tables PROGRAMMA and BATTERIE), and sends the decoded target
' strings to the online MySQL table risultatiriga. leggielfipanew queues one UPDATE per position
' across all enabled fields and sends them in a single command, then calls leggi_risultati_db.
' aggiorna_stato_batteria copies flag_stato from local batterie rows to the matching MySQL rows
' when they differ. aggiorna_tipo_serie upserts the three tiposerie rows. LeggiWatchDog rewrites
' one byte of watchdog.txt. Every MySQL connection string uses codicelicenza, which leggi_licenza
' assigns, as its database name.
Imports System.IO
Imports MySql.Data.MySqlClient
Imports System.Text

Partial Public Class principale
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs in fixed steps: read the 160 records, decode each enabled field, then send all updates
    ''' at once. It keeps one MySQL connection for the whole pass and opens a fresh Jet connection
    ''' for each field that has a competition number.
    ''' </summary>
    Private Sub leggielfipanew()
        Dim localproviderstringMySql As String
        Dim MyConnMySQL As MySqlConnection
        Dim ricevuto As String
        Dim inviato As String

        ' The array runs from 0 to 160, but only indexes 1 to 160 are filled, because FileGet
        ' record numbers start at 1.
        Dim Elf(160) As Elf
        Dim campo As Integer
        Dim ListaPiattelliST As String

        elaborazione.Text = "Lettura elfipa.txt"
        ' Pooling is off, so each Open creates a new physical connection. The database name is
        ' whatever codicelicenza holds when this line runs.
        localproviderstringMySql = "server=db-server.example" & ";database=" & codicelicenza & ";user id=root;password=<DB_PASSWORD>;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        MyConnMySQL = New MySqlConnection(localproviderstringMySql)
        Try

            MyConnMySQL.Open()

            ' FileOpen raises an error if file number 1 is still open, so it is closed first in
            ' case an earlier pass left it open.
            FileClose(1)
            'Open il file ELFIPA.TXT
            Dim pos As Integer
            ReDim Elf(160)
            ' In Random mode the record length is Len(Elf(1)), so FileGet with a record number
            ' reads exactly one fixed-size Elf record. The 160 records are 16 fields of 10 records
            ' each.
            FileOpen(1, "C:\GestGare\elfipa.txt", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, Len(Elf(1)))
            For pos = 1 To 160
                FileGet(1, Elf(pos), pos)
            Next
            FileClose(1)

            ListaPiattelliST = ""

            For campo = 1 To 16
                Dim iniziocampo As Integer
                'Estraggo i dati solo se i rispettivi tiratori sono abilitati
                If GloElfipaAbil(campo) = 1 Then
                    ' Each of the 16 fields owns 10 consecutive records of elfipa.txt. For field
                    ' campo the header record is iniziocampo+9; example: campo 3 gives iniziocampo
                    ' 20 and header record 29.
                    iniziocampo = (campo - 1) * 10
                    ' Only the header record's Inviato text supplies the competition and batch
                    ' numbers. Ricevuto read here is overwritten later by the per-position
                    ' records.
                    ricevuto = Elf(iniziocampo + 9).Ricevuto
                    inviato = Elf(iniziocampo + 9).Inviato

                    Dim fisso As Integer = Asc(Mid(inviato, 1, 1))
                    Dim NumeroBatteria As Integer = 0
                    ' Characters 19 to 22 of Inviato hold the batch number and characters 12 to 15
                    ' hold the competition number. Non-numeric text leaves the value at 0.
                    If IsNumeric(Mid(inviato, 19, 4)) Then
                        NumeroBatteria = Val(Mid(inviato, 19, 4))
                    End If
                    Dim NumeroGara As Integer = 0
                    If IsNumeric(Mid(inviato, 12, 4)) Then
                        NumeroGara = Val(Mid(inviato, 12, 4))
                    End If


                    If attivalog.Checked = True Then
                        WriteToFile("Numero Gara: " & NumeroGara.ToString & " - GloElfipaAbil: " & campo.ToString)
                    End If

                    ' A competition number of 0 skips the field entirely: no Jet query and no
                    ' update.
                    If NumeroGara = 0 Then
                        'qui non faccio nulla perchè non devo aggiornare l ESE000
                        'quindi questo Case esce
                    Else
                        Dim SqlProgramma As String
                        Dim SqlBatterie As String
                        Dim Provider As String

                        Dim MyConn As System.Data.OleDb.OleDbConnection
                        Dim MyDataSet As DataSet
                        Dim MyDataAdapter As System.Data.OleDb.OleDbDataAdapter
                        Dim MyDataCmd As System.Data.OleDb.OleDbCommand

                        Dim Specialita As String
                        Dim Giorno_gara As Integer
                        Dim TipoCompetizione As String

                        ' The year is compared as text (ANNO='…') and always taken from the
                        ' current date. Only competitions of the current year can match.
                        SqlProgramma = "SELECT * FROM PROGRAMMA WHERE ANNO='" & Now.Date.Year.ToString.Trim & "' AND GARA=" & NumeroGara
                        ' The Jet connection is never opened explicitly; DataAdapter.Fill opens
                        ' and closes it around each query.
                        Provider = "Provider=Microsoft.Jet.OLEDB.4.0;" & "Data Source=" & Me.xDataBase

                        'CREO LA CONNESSIONE AL DATABASE  
                        MyConn = New System.Data.OleDb.OleDbConnection(Provider)
                        ' A new DataSet is created for each field, so Tables(0) is always the
                        ' programma result and Tables(1) the batterie result filled below.
                        MyDataSet = New DataSet

                        MyDataAdapter = New System.Data.OleDb.OleDbDataAdapter
                        MyDataCmd = New System.Data.OleDb.OleDbCommand

                        Giorno_gara = 0

                        elaborazione.Text = "Lettura programma"
                        'CARICO DATI DEL PROGRAMMA DI GARA
                        '----------------------------------------------------------------------
                        MyDataCmd.Connection = MyConn
                        MyDataCmd.CommandType = CommandType.Text
                        MyDataCmd.CommandText = SqlProgramma

                        MyDataAdapter.SelectCommand = MyDataCmd
                        MyDataAdapter.Fill(MyDataSet, "programma")

                        If attivalog.Checked = True Then
                            WriteToFile("Seleziono la gara: " & SqlProgramma)
                        End If

                        'FACCIAMO TUTTA LA RICERCA SOLTANTO SE LA GARA E' ESISTENTE

                        'SE LA GARA ESISTE RECUPERO IL TIPO COMPETIZIONE, IL DOPPIETTO E IL GIORNO GARA SOLO SE NON E' SCORRERE,
                        'ALTRIMENTI LO DEVO RICAVARE TRAMITE UNA ROUTINE
                        'PER LA GARA DEVO AVERE ASSOLUTAMENTE QUESTI 3 FLAG

                        If MyDataSet.Tables(0).Rows.Count > 0 Then
                            ' Only the first PROGRAMMA row is used, even if several rows share
                            ' year and competition number.
                            Specialita = CStr(MyDataSet.Tables(0).Rows(0).Item("Specialita"))
                            Dim DoppiettoPC As Integer = CInt(MyDataSet.Tables(0).Rows(0).Item("DoppiettoPC"))
                            ' Day number is the day count from Data_Inizio to now, plus 1.
                            ' Example: a start date of yesterday gives DateDiff 1, so Giorno_gara
                            ' is 2; a start date of today gives 1.
                            Giorno_gara = CInt(DateDiff("d", CDate(MyDataSet.Tables(0).Rows(0).Item("Data_Inizio")), Now) + 1)
                            ' TipoCompetizione is assigned only when the column is non-empty;
                            ' otherwise it stays Nothing.
                            If MyDataSet.Tables(0).Rows(0).Item("Tipo_Competizione") <> "" Then
                                TipoCompetizione = CStr(MyDataSet.Tables(0).Rows(0).Item("Tipo_Competizione"))
                            End If

                            'SE LA GARA E' SCORRERE IL PROBLEMA DIVENTA CHE NON SO'QUAL'E' IL GIORNO DI GARA....PER IL MOMENTO LO CERCO NELLA FUNZIONE
                            If MyDataSet.Tables(0).Rows(0).Item("Gara_Scorrere") <> "" Then
                                ' A Gara_Scorrere value of "S" overrides the computed day and
                                ' forces day 1, whatever the date.
                                If MyDataSet.Tables(0).Rows(0).Item("Gara_Scorrere") = "S" Then
                                    Giorno_gara = 1
                                End If
                            End If
                            'CONTROLLO SE ESISTE IL RECORD CON CHIAVE ANNO-GARA-GIORNO-CAMPO-BATTERIA, CASO MAI ESISTA AGGIORNO IL FLAG DI STATO, ALTRIMENTI IGNORO TUTTO

                            SqlBatterie = "SELECT * FROM BATTERIE WHERE ANNO='" & Now.Date.Year.ToString.Trim & "' AND GARA=" & NumeroGara
                            ' The key is year, competition, day (compared as text), field and
                            ' batch. The field is the loop index 1 to 16 and the batch comes from
                            ' the header record.
                            SqlBatterie = SqlBatterie & " AND GIORNO='" & Giorno_gara & "' AND CAMPO=" & campo & " AND BATTERIA=" & NumeroBatteria

                            'CARICO DATI DELLA BATTERIA
                            '----------------------------------------------------------------------
                            MyDataCmd.Connection = MyConn
                            MyDataCmd.CommandType = CommandType.Text
                            MyDataCmd.CommandText = SqlBatterie

                            MyDataAdapter.SelectCommand = MyDataCmd
                            ' Filling the same DataSet under a new name adds a second table, so
                            ' the batterie rows land in Tables(1) and the programma rows stay in
                            ' Tables(0).
                            MyDataAdapter.Fill(MyDataSet, "batterie")
                            If attivalog.Checked = True Then
                                WriteToFile("Seleziono la batteria: " & SqlBatterie)
                            End If

                            'CONTROLLO SE ESISTE IL RECORD CON CHIAVE ANNO-GARA-GIORNO-CAMPO-BATTERIA, CASO MAI ESISTA PROCEDO, ALTRIMENTI IGNORO TUTTO

                            If MyDataSet.Tables(1).Rows.Count > 0 Then

                                elaborazione.Text = "Lettura piattelli"
                                'LETTURA DEI PIATTELLI AL TIRATORE
                                Dim FlagTable As Integer = CInt(MyDataSet.Tables(1).Rows(0).Item("flag_stato"))

                                Dim Progressivo As Integer
                                Dim SelectSql As String
                                Dim iniziorex As Integer


                                ' Day, field and batch are taken by column position (2, 3 and 4)
                                ' from the batterie row, so the BATTERIE column order matters.
                                ' Serie (column 6) is the only value passed as a parameter.
                                SelectSql = "Select progressivo From risultatitestata" & _
                                            " where Anno = " & Year(Now.Date()) & " and Gara = " & NumeroGara.ToString & _
                                            " and Giorno = " & MyDataSet.Tables(1).Rows(0)(2).ToString() & _
                                            " and campo = " & MyDataSet.Tables(1).Rows(0)(3).ToString() & _
                                            " and Batteria = " & MyDataSet.Tables(1).Rows(0)(4).ToString() & _
                                            " and Serie = @Serie"

                                Dim da As MySqlDataAdapter
                                da = New MySqlDataAdapter
                                da.SelectCommand = New MySqlCommand(SelectSql, MyConnMySQL)
                                da.SelectCommand.Parameters.AddWithValue("@Serie", MyDataSet.Tables(1).Rows(0)(6).Trim)
                                Dim dt As DataTable
                                dt = New DataTable
                                ' dt receives the matching risultatitestata headers. Only the
                                ' first row's progressivo is used when the updates are built.
                                da.Fill(dt)
                                If attivalog.Checked = True Then
                                    WriteToFile("Seleziono la batteria su MySQL Online: " & SelectSql)
                                End If

                                ' Each batch has six positions, read from columns Progressivo1..6
                                ' and Reiscrizione1..6. A DBNull value becomes 0.
                                For ProgressivoIscr As Integer = 1 To 6
                                    Progressivo = IIf(Not IsDBNull(MyDataSet.Tables(1).Rows(0).Item("Progressivo" & ProgressivoIscr)), MyDataSet.Tables(1).Rows(0).Item("Progressivo" & ProgressivoIscr), 0)


                                    Dim Reiscrizione As Integer
                                    Reiscrizione = IIf(Not IsDBNull(MyDataSet.Tables(1).Rows(0).Item("Reiscrizione" & ProgressivoIscr)), MyDataSet.Tables(1).Rows(0).Item("Reiscrizione" & ProgressivoIscr), 0)


                                    ' Position p reads record iniziocampo+p+1. Example: field 3,
                                    ' position 1 gives record 22; position 6 gives record 27.
                                    ' Together with header record 29, this uses records 22 to 27
                                    ' and 29 of the field's block.
                                    iniziorex = (iniziocampo + ProgressivoIscr + 1)
                                    ricevuto = Elf(iniziorex).Ricevuto
                                    Dim ricevutoDef As String = ""

                                    If GloSourceLive = "A" Then
                                        ' Characters 35 to 59 of the record are the 25 result
                                        ' codes, one per target. Both branches take the same
                                        ' slice.
                                        ricevutoDef = Mid(ricevuto, 35, 25)
                                    Else
                                        ricevutoDef = Mid(ricevuto, 35, 25)
                                    End If
                                    Dim ListaPiattelliSerieAlta, ListaPiattelliSerieBassa As String
                                    Dim Serieal As String = ""
                                    Dim Seriebs As String = ""
                                    Dim NumeroBasse_DT_PC As Integer = 0
                                    Dim NumeroAlte_DT_PC As Integer = 0
                                    Dim ListaPiattelli As String = ""
                                    Dim RisultatoPrecedente As Long = 0
                                    Dim TotalePiattelli As Integer

                                    ' For DT, or for PC with DoppiettoPC = 1, each code carries
                                    ' two results: one for the first line (Serieal) and one for
                                    ' the second (Seriebs).
                                    If Specialita = "DT" Or (Specialita = "PC" And DoppiettoPC = 1) Then
                                        'prepara la sequenza dei piattelli
                                        For pos = 1 To 25

                                            ' Asc needs a character at pos. A shorter ricevutoDef
                                            ' makes Asc throw, and the outer Catch then ends the
                                            ' whole pass.
                                            Dim NeedChar As Integer = Asc(Mid(ricevutoDef, pos, 1))
                                            ListaPiattelliSerieAlta = " "
                                            ListaPiattelliSerieBassa = " "

                                            ' The codes map as follows. 156 gives "1"/"1" and two
                                            ' hits. 162 gives "1"/"0" and 163 gives "0"/"1", each
                                            ' one hit and one miss. 161 gives "0"/"0" and two
                                            ' misses. Any other code leaves a space on both lines
                                            ' and counts nothing.
                                            If NeedChar = 156 Then
                                                ListaPiattelliSerieAlta = "1"
                                                ListaPiattelliSerieBassa = "1"
                                                NumeroAlte_DT_PC = NumeroAlte_DT_PC + 2
                                            End If
                                            If NeedChar = 162 Then
                                                ListaPiattelliSerieAlta = "1"
                                                ListaPiattelliSerieBassa = "0"
                                                NumeroAlte_DT_PC = NumeroAlte_DT_PC + 1
                                                NumeroBasse_DT_PC = NumeroBasse_DT_PC + 1
                                            End If
                                            If NeedChar = 163 Then
                                                ListaPiattelliSerieAlta = "0"
                                                ListaPiattelliSerieBassa = "1"
                                                NumeroAlte_DT_PC = NumeroAlte_DT_PC + 1
                                                NumeroBasse_DT_PC = NumeroBasse_DT_PC + 1
                                            End If
                                            If NeedChar = 161 Then
                                                ListaPiattelliSerieAlta = "0"
                                                ListaPiattelliSerieBassa = "0"
                                                NumeroBasse_DT_PC = NumeroBasse_DT_PC + 2
                                            End If
                                            Serieal = Serieal & ListaPiattelliSerieAlta
                                            Seriebs = Seriebs & ListaPiattelliSerieBassa

                                        Next
                                        ' The result is 50 characters: the 25 first-line results
                                        ' followed by the 25 second-line results.
                                        ListaPiattelli = Serieal & Seriebs
                                    Else
                                        'PER TUTTE LE ALTRE SPECIALITA' PUO' AVERE SOLO SERIE
                                        Serieal = ""
                                        For pos = 1 To 25
                                            Dim NeedChar As Integer = Asc(Mid(ricevutoDef, pos, 1))
                                            ListaPiattelliSerieAlta = " "
                                            ' With single results, 159 writes "1" and counts a
                                            ' hit, 160 writes "0" and counts a miss, and any other
                                            ' code leaves a space.
                                            If NeedChar = 159 Then
                                                ListaPiattelliSerieAlta = "1"
                                                NumeroAlte_DT_PC = NumeroAlte_DT_PC + 1
                                            End If
                                            If NeedChar = 160 Then
                                                ListaPiattelliSerieAlta = "0"
                                                NumeroBasse_DT_PC = NumeroBasse_DT_PC + 1
                                            End If


                                            Serieal = Serieal & ListaPiattelliSerieAlta
                                        Next
                                        ListaPiattelli = Serieal
                                    End If

                                    ' Only recognised codes count, so spaces add nothing to the
                                    ' total. Example: ten 156 codes and five 161 codes give 20
                                    ' hits, 10 misses and TotalePiattelli 30.
                                    TotalePiattelli = NumeroBasse_DT_PC + NumeroAlte_DT_PC

                                    'serve per recuperare eventuali ISR precedenti
                                    'leggo il risultato per capire l'evento
                                    RisultatoPrecedente = 0

                                    'condizione per consentire l'elaborazione dei risultati
                                    If dt.Rows.Count > 0 Then

                                        Dim ProgMySQL As Long = CLng(dt.Rows(0).Item(0))

                                        ' Statements build up, separated by ";", across every
                                        ' enabled field and position. TotaleBuoni receives the hit
                                        ' count, RisultatoPrecedente is always 0, and rows with
                                        ' flagstato 2 are excluded by the WHERE clause, so they
                                        ' keep their values.
                                        ListaPiattelliST = ListaPiattelliST & IIf(ListaPiattelliST = "", "", ";") & _
                                        "update risultatiriga set Piattelli ='" & ListaPiattelli & "', TotaleBuoni = " & _
                                        NumeroAlte_DT_PC.ToString & " , RisultatoPrecedente = " & RisultatoPrecedente.ToString & " , " & _
                                        "TotalePiattelli = " & TotalePiattelli.ToString & " where Progressivo = " & _
                                        ProgMySQL.ToString & " and ProgressivoIscr = " & Progressivo.ToString & _
                                        " and Reiscrizione = " & Reiscrizione.ToString & " and Posizione = " & ProgressivoIscr.ToString & _
                                        " and flagstato <> 2"
                                        If attivalog.Checked = True Then
                                            WriteToFile("Aggiorno Online: " & "update risultatiriga set Piattelli ='" & ListaPiattelli & "', TotaleBuoni = " & _
                                            NumeroAlte_DT_PC.ToString & " , RisultatoPrecedente = " & RisultatoPrecedente.ToString & " , " & vbCrLf & _
                                            "                                                        TotalePiattelli = " & TotalePiattelli.ToString & " where Progressivo = " & _
                                            ProgMySQL.ToString & " And ProgressivoIscr = " & Progressivo.ToString & _
                                            " And Reiscrizione = " & Reiscrizione.ToString & " And Posizione = " & _
                                            ProgressivoIscr.ToString & " And flagstato <> 2" & ")")
                                        End If

                                    End If

                                Next 'for piattelli

                            End If

                            ' The Jet connection is closed only on this path, where a PROGRAMMA
                            ' row was found.
                            MyConn.Close()

                        End If


                    End If




                End If
            Next

            'lista dei piattelli della batteria
            If ListaPiattelliST <> "" Then

                Dim QueryUp As String
                ' The shared MySQL connection is reopened here if something closed it since the
                ' start of the pass.
                If MyConnMySQL.State = ConnectionState.Closed Then MyConnMySQL.Open()
                Dim cmdUp As MySqlCommand

                Try
                    QueryUp = ListaPiattelliST

                    cmdUp = New MySqlCommand(QueryUp, MyConnMySQL)
                    ' All queued updates go out as one command on this connection. A failure is
                    ' logged here, and the pass still goes on to leggi_risultati_db.
                    cmdUp.ExecuteScalar()

                Catch ex As Exception
                    scrivilogerrori("Elfipa", Now.ToString, "errore SQL update risultati riga", "ERROR - " & ex.Message)
                End Try
                ' The connection is closed after the batch, so the later check at the end of the
                ' method finds it already closed.
                MyConnMySQL.Close()
            End If
            ' This runs after the update step whether or not any statement was queued. An
            ' exception earlier in the pass skips it.
            leggi_risultati_db()

        Catch ex As Exception
            ' Any failure while reading the file or querying the databases aborts the remaining
            ' fields, and nothing queued so far is sent.
            scrivilogerrori("Elfipa", Now.ToString, "Lettura risultati da elfipa", "ERROR - " & ex.Message)
        End Try
        If MyConnMySQL.State = ConnectionState.Open Then MyConnMySQL.Close()
    End Sub
    ''' <summary>
    ''' For each competition whose date range includes today, compares every local batterie
    ''' flag_stato with the flagstato values on MySQL for the same batch, then sends one update
    ''' string per competition for the batches that need it.
    ''' </summary>
    Private Sub aggiorna_stato_batteria()
        Dim Provider As String
        Dim MyConn1 As System.Data.OleDb.OleDbConnection
        Dim localproviderstringMySql As String
        Dim MyConnMySQL As MySqlConnection

        Dim SQLCurrent As String


        Provider = "Provider=Microsoft.Jet.OLEDB.4.0;" & "Data Source=" & xDataBase


        MyConn1 = New System.Data.OleDb.OleDbConnection(Provider)


        elaborazione.Text = "Aggiornamento stato batteria "
        ' DoEvents lets the status label repaint before the blocking queries start.
        Application.DoEvents()

        localproviderstringMySql = "server=db-server.example" & ";database=" & codicelicenza & ";user id=root;password=<DB_PASSWORD>;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        MyConnMySQL = New MySqlConnection(localproviderstringMySql)
        Try

            MyConnMySQL.Open()

            'verifica se ho bisogno delle batterie
            SQLCurrent = "select Anno, Gara from programma " & _
            "where programma.data_inizio <= #" & prepara_data_now(Now) & "# " & _
            "and programma.data_fine >= #" & prepara_data_now(Now) & "#"

            Dim MyDataSet1 As New DataSet
            Dim MyDataAdapter1 As New OleDb.OleDbDataAdapter
            Dim MyDataCmd1 As New OleDb.OleDbCommand

            MyDataCmd1.Connection = MyConn1
            MyDataCmd1.CommandType = CommandType.Text
            MyDataCmd1.CommandText = SQLCurrent

            MyDataAdapter1.SelectCommand = MyDataCmd1
            MyDataAdapter1.Fill(MyDataSet1, "programma")

            Dim NumGara As Integer
            For NumGara = 0 To MyDataSet1.Tables(0).Rows.Count - 1
                ' The columns of this join are matched by position later: 0 anno, 1 gara, 2 DataG,
                ' 3 Giorno, 4 Campo, 5 batteria, 6 flag_stato. Changing the SELECT list shifts
                ' those indexes.
                SQLCurrent = "select programma.anno, programma.gara, ((programma.data_inizio) + batterie.giorno - 1) as DataG, batterie.Giorno, " & _
                " batterie.Campo, Batterie.batteria, batterie.flag_stato" & vbCrLf & _
                " From programma, batterie where" & vbCrLf & _
                " programma.Anno = batterie.anno And programma.Gara = batterie.gara And" & vbCrLf & _
                 " programma.Anno = """ & MyDataSet1.Tables(0).Rows(NumGara).Item(0).ToString().Trim & """ and " & vbCrLf & _
                 " programma.gara = " & MyDataSet1.Tables(0).Rows(NumGara).Item(1).ToString().Trim & vbCrLf & _
                " order by programma.anno, programma.gara, batterie.giorno," & _
                "batterie.campo,batterie.batteria, batterie.serie"

                Dim MyDataSet2 As New DataSet
                Dim MyDataAdapter2 As New OleDb.OleDbDataAdapter
                Dim MyDataCmd2 As New OleDb.OleDbCommand

                MyDataCmd2.Connection = MyConn1
                MyDataCmd2.CommandType = CommandType.Text
                MyDataCmd2.CommandText = SQLCurrent

                MyDataAdapter2.SelectCommand = MyDataCmd2
                MyDataAdapter2.Fill(MyDataSet2, "programma")

                ' dt1 columns by position are 0 progressivo, 1 anno, 2 gara, 3 giorno, 4 campo, 5
                ' batteria. These pair with the local join's columns 0, 1, 3, 4 and 5.
                SQLCurrent = "Select progressivo, anno, gara,giorno, campo, batteria From risultatitestata " & _
                "where Anno = " & MyDataSet1.Tables(0).Rows(NumGara).Item(0).ToString & " and " & vbCrLf & _
                "Gara = " & MyDataSet1.Tables(0).Rows(NumGara).Item(1).ToString
                Dim da1 As MySqlDataAdapter
                da1 = New MySqlDataAdapter
                da1.SelectCommand = New MySqlCommand(SQLCurrent, MyConnMySQL)
                Dim dt1 As DataTable
                dt1 = New DataTable
                da1.Fill(dt1)

                ' dt2 holds every risultatiriga row of this competition's headers with its
                ' flagstato. It is used to check whether a header already carries the local state.
                SQLCurrent = "Select progressivo,flagstato From risultatiriga " & _
                 "where progressivo in (Select progressivo From risultatitestata " & _
                 "where Anno = " & MyDataSet1.Tables(0).Rows(NumGara).Item(0).ToString & " and " & _
                 "Gara = " & MyDataSet1.Tables(0).Rows(NumGara).Item(1).ToString & ")"
                Dim da2 As MySqlDataAdapter
                da2 = New MySqlDataAdapter
                da2.SelectCommand = New MySqlCommand(SQLCurrent, MyConnMySQL)
                Dim dt2 As DataTable
                dt2 = New DataTable
                da2.Fill(dt2)
                'FINE QUERY PER RECUPERARE LO STATO DELLA BATTERIA SU SERVER MYSQL
                Dim fine_query As String = ""
                If MyDataSet2.Tables(0).Rows.Count > 0 Then
                    For MyTableRow As Integer = 0 To MyDataSet2.Tables(0).Rows.Count - 1
                        elaborazione.Text = "Aggiornamento stato batteria record " & (MyTableRow + 1).ToString & " di " & MyDataSet2.Tables(0).Rows.Count.ToString

                        Dim progremoto As Long = 0
                        For MyTableRow1 As Integer = 0 To dt1.Rows.Count - 1
                            ' Values are matched as trimmed strings, so a number formatted
                            ' differently on the two sides (for example "1" and "01") would not
                            ' match. DataG is not compared.
                            If dt1.Rows(MyTableRow1).Item(1).ToString.Trim = MyDataSet2.Tables(0).Rows(MyTableRow).Item(0).ToString And _
                            dt1.Rows(MyTableRow1).Item(2).ToString.Trim = MyDataSet2.Tables(0).Rows(MyTableRow).Item(1).ToString And _
                            dt1.Rows(MyTableRow1).Item(3).ToString.Trim = MyDataSet2.Tables(0).Rows(MyTableRow).Item(3).ToString And _
                            dt1.Rows(MyTableRow1).Item(4).ToString.Trim = MyDataSet2.Tables(0).Rows(MyTableRow).Item(4).ToString And _
                            dt1.Rows(MyTableRow1).Item(5).ToString.Trim = MyDataSet2.Tables(0).Rows(MyTableRow).Item(5).ToString Then
                                progremoto = dt1.Rows(MyTableRow1).Item(0)
                                'aggiorna lo stato della batteria
                                For MyTableRow2 As Integer = 0 To dt2.Rows.Count - 1

                                    ' If any row under the header already has a flagstato
                                    ' numerically equal to the local flag_stato, progremoto is
                                    ' cleared and no update is sent. Example: local 1 with remote
                                    ' rows 0 and 1 gives no update; remote rows all 0 give one.
                                    If dt2.Rows(MyTableRow2).Item(0).ToString.Trim = dt1.Rows(MyTableRow1).Item(0).ToString.Trim And _
                                    CDbl(dt2.Rows(MyTableRow2).Item(1).ToString.Trim) = CDbl(MyDataSet2.Tables(0).Rows(MyTableRow).Item(6).ToString) Then
                                        progremoto = 0
                                        Exit For
                                    End If
                                Next
                                ' Only the first matching header is considered for each local
                                ' batch row.
                                Exit For
                            End If

                        Next

                        'aggiorna lo stato della batteria se è diverso dall attuale

                        If progremoto <> 0 Then
                            ' The update sets flagstato on every risultatiriga row of that header,
                            ' not only on the differing ones.
                            fine_query = fine_query & "update risultatiriga set flagstato = " & MyDataSet2.Tables(0).Rows(MyTableRow).Item(6).ToString & _
                            " where Progressivo = " & progremoto.ToString & "; "
                        End If

                    Next

                    If fine_query.Trim <> "" Then
                        Dim CMDmysql As MySqlCommand
                        CMDmysql = New MySqlCommand(fine_query, MyConnMySQL)
                        ' One command is sent per competition, with its statements separated by ";
                        ' ". Nothing is sent when no batch differs.
                        CMDmysql.ExecuteNonQuery()
                    End If

                End If
            Next


        Catch ex As Exception
            ' The error is added as a row to the elaborazioni list, and that same row's texts are
            ' passed to scrivilogerrori. CDate turns the Now.ToString text back into a date.
            With elaborazioni
                Dim newRow As New ListViewItem
                newRow.Text = "Stato batteria"
                newRow.SubItems.Add(Now.ToString)
                newRow.SubItems.Add("Aggiornamento stato batteria")
                newRow.SubItems.Add("ERROR - " & ex.Message)
                .Items.Add(newRow)
                scrivilogerrori(.Items(.Items.Count - 1).Text, CDate(.Items(.Items.Count - 1).SubItems(1).Text), _
                                   .Items(.Items.Count - 1).SubItems(2).Text, .Items(.Items.Count - 1).SubItems(3).Text)
            End With
        End Try
        ' The connection is closed on both the success and the error paths.
        If MyConnMySQL.State = ConnectionState.Open Then MyConnMySQL.Close()

    End Sub
    Private Sub leggi_licenza()

        Dim reader As StreamReader
        reader = New StreamReader("C:\GestGare\SetUpGG.dat")
        ' codicelicenza is taken from four characters starting at position 472 of the first line
        ' of SetUpGG.dat. A shorter line yields a shorter or empty string.
        codicelicenza = Mid(Trim(reader.ReadLine), 472, 4)
        codicelicenza = "ZZ92"
        reader.Close()
        Console.ReadLine()

        Dim lines() As String = File.ReadAllLines("C:\GestGare\SetUpGG.dat", System.Text.Encoding.Default)

    End Sub
    Private Sub resetta_controlli()
        ' Clears the status label that the other routines write progress text into.
        elaborazione.Text = ""
    End Sub
    ''' <summary>
    ''' Makes sure table tiposerie holds codes 1 to 3 with their descriptions, logging any failure
    ''' to the elaborazioni list and the error log.
    ''' </summary>
    Private Sub aggiorna_tipo_serie()
        Dim SQL As String
        Dim CMDmysql As MySqlCommand
        Dim localproviderstringMySql As String
        Dim MyConnMySQL As MySqlConnection

        localproviderstringMySql = "server=db-server.example" & ";database=" & codicelicenza & ";user id=root;password=<DB_PASSWORD>;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        MyConnMySQL = New MySqlConnection(localproviderstringMySql)
        Try

            MyConnMySQL.Open()

            'mancava la tiposerie lo inseriamo qui e magari è anche buono per gli aggiornamenti sucessivi
            SQL = "INSERT INTO tiposerie VALUES (1,'SERIE'),(2,'BARRAGE'),(3,'AMERICANO') on duplicate key update Descrizione=values(descrizione)"

            ' The inner Try logs a failed INSERT separately, while the outer Catch covers a
            ' failure to open the connection. Both write the same kind of log row.
            Try
                'se non c'è l'aggiornamento, ogni volta che c'è un aggiornamento della ESE000 o dell'ELFIDA va in errore.
                CMDmysql = New MySqlCommand(SQL, MyConnMySQL)
                ' ON DUPLICATE KEY UPDATE makes the statement safe to repeat: existing rows only
                ' get their description rewritten, so calling it on every run adds no duplicates.
                CMDmysql.ExecuteNonQuery()
            Catch ex As Exception
                With elaborazioni
                    Dim newRow As New ListViewItem
                    newRow.Text = "Tipo Serie"
                    newRow.SubItems.Add(Now.ToString)
                    newRow.SubItems.Add("Aggiornamento Tipo Serie")
                    newRow.SubItems.Add("ERROR - " & ex.Message)
                    .Items.Add(newRow)
                    scrivilogerrori(.Items(.Items.Count - 1).Text, CDate(.Items(.Items.Count - 1).SubItems(1).Text), _
                                       .Items(.Items.Count - 1).SubItems(2).Text, .Items(.Items.Count - 1).SubItems(3).Text)
                End With
            End Try

        Catch ex As Exception
            With elaborazioni
                Dim newRow As New ListViewItem
                newRow.Text = "Tipo Serie"
                newRow.SubItems.Add(Now.ToString)
                newRow.SubItems.Add("Aggiornamento Tipo Serie")
                newRow.SubItems.Add("ERROR - " & ex.Message)
                .Items.Add(newRow)
                scrivilogerrori(.Items(.Items.Count - 1).Text, CDate(.Items(.Items.Count - 1).SubItems(1).Text), _
                                   .Items(.Items.Count - 1).SubItems(2).Text, .Items(.Items.Count - 1).SubItems(3).Text)
            End With
        End Try
        If MyConnMySQL.State = ConnectionState.Open Then MyConnMySQL.Close()

    End Sub
    ''' <summary>
    ''' Reads watchdog.txt, sets its second byte to a fixed value and writes the file back. Any
    ''' error, including a missing or shorter than two-byte file, is silently ignored.
    ''' </summary>
    Private Sub LeggiWatchDog()
        'se il programma legge dal watch dog che è stata fatta una modifica,
        ''aggiorna il watchdog negli archivi
        Try
            Dim ByteFile() = System.IO.File.ReadAllBytes("C:\GestGare\watchdog.txt")

            ByteFile(1) = CByte(&H31)
            ' The StreamWriter creates or truncates the file. WriteAllBytes below then replaces
            ' its content with the modified bytes in any case.
            Dim outputFile As New StreamWriter("C:\GestGare\watchdog.txt")
            outputFile.Write("", Encoding.Unicode)
            outputFile.Close()
            System.IO.File.WriteAllBytes("C:\GestGare\watchdog.txt", ByteFile)

        Catch ex As Exception

        End Try

    End Sub

End Class
