' Moves competition standings between a local Access database (Jet OLE DB) and a MySQL results
' database, for competitions whose schedule in programma covers the current date. The
' team-standings routine reads groups 300–499, refreshes their descriptions and clears the old
' MySQL rows for each year/competition. It then writes three semicolon-separated CSV files and
' bulk-loads them with LOAD DATA LOCAL INFILE. The group routine upserts ranking groups, a group 0
' per competition and up to 50 category/qualification slots per group. The shot-recovery routine
' works in reverse: it fills empty Piattelli fields in MySQL from series columns in the Access
' table risultati.
Imports System.IO
Imports System.Text
Imports MySql.Data.MySqlClient
Partial Public Class principale
    Inherits System.Windows.Forms.Form

#Region "Elaborazioni"

    ''' <summary>
    ''' Copies team standings for active competitions in four phases: one Access query,
    ''' per-competition preparation in MySQL, building three CSV files row by row, then one bulk
    ''' load per file. Errors inside a load are logged and the next load still runs. Any other
    ''' exception goes to the outer Catch, which skips the remaining phases.
    ''' </summary>
    Private Sub importa_classifiche_squadra()
        Dim connString As String
        ' The OLE DB adapter opens and closes this connection itself during each Fill, so the
        ' method never opens it explicitly.
        connString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        Dim Conn As New System.Data.OleDb.OleDbConnection(connString)
        Dim xSQLL As String
        Dim inizio As DateTime
        ' Start time of the run; it becomes the second column of every error row this method adds.
        inizio = Now()
        Dim connStringMysql As String
        ' allowLoadLocalInfile=True is needed for the LOAD DATA LOCAL INFILE statements at the
        ' end; the other routines turn it off. With pooling off, every Open creates a new physical
        ' connection.
        connStringMysql = "server=results-db.example;database=" & codicelicenza & ";user id=root;password=DB_PASSWORD;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=True;POOLING=FALSE"
        Dim MySqlConn As New MySqlConnection(connStringMysql)
        ' Declared outside the Try so the outer Catch can close whichever files were already
        ' created.
        Dim MyFileTestata As FileStream = Nothing, MyFileRiga As FileStream = Nothing, myfileserie As FileStream = Nothing
        Try
            Dim dataSet As New DataSet
            Dim dataAdapter As New System.Data.OleDb.OleDbDataAdapter
            Dim dataCommand As New OleDb.OleDbCommand
            Dim adesso As Date

            adesso = Now
            ' The ordering by anno, gara, cod_gruppo, Posizione keeps all rows of one competition
            ' together, which the change test in the loop relies on. Later code reads the first
            ' five columns by position: 0 Anno, 1 Gara, 2 Cod_Gruppo, 3 Posizione, 4 Nome.
            xSQLL = "select classifiche.Anno, classifiche.Gara,Cod_Gruppo, classifiche.Posizione, classifiche.Nome, " & _
                   " classifiche.Reiscrizione," & vbCrLf & _
                   " Totale, Tot_Qualifica, Tot_Finale, Serie1, Serie2," & vbCrLf & _
                   "Serie3, Serie4, Serie5, Serie6, Serie7, Serie8, SerieF, Barrage1, Barrage2, Barrage3," & vbCrLf & _
                   "Americano1, Americano2, Americano3, Progressivo1, Reiscrizione1, Progressivo2, Reiscrizione2, Progressivo3, Reiscrizione3, Progressivo4, Reiscrizione4" & vbCrLf & _
                   ", Progressivo5, Reiscrizione5, Progressivo6, Reiscrizione6" & vbCrLf & _
                   "from classifiche, programma" & vbCrLf &
                   "where (Cod_Gruppo >= 300 and Cod_Gruppo < 500) and programma.anno = classifiche.anno and classifiche.gara = programma.gara" & vbCrLf & _
                   " and  programma.data_inizio <= #" & prepara_data_now(Now) & "# and programma.data_fine >= #" & prepara_data_now(Now) & "# order by classifiche.anno, classifiche.gara, cod_gruppo, Posizione   "

            dataCommand.Connection = Conn
            dataCommand.CommandType = CommandType.Text
            dataCommand.CommandText = xSQLL
            dataAdapter.SelectCommand = dataCommand
            ' This result becomes Tables(0); the per-competition group query later adds Tables(1).
            dataAdapter.Fill(dataSet, "programma")
            ' With no active rows, no MySQL connection is opened and no files are created.
            If dataSet.Tables(0).Rows.Count > 0 Then
                Dim xSQL As String
                MySqlConn.Open()
                Dim anno, gara As Long

                ' Starting from 0 makes the first row always count as a new competition, provided
                ' its year and competition number are not both 0.
                anno = 0
                gara = 0

                ' Timestamped names under the csv folder of the startup path, with "/" and ":"
                ' replaced by spaces. If that folder does not exist, File.Create throws and the
                ' outer Catch logs the error.
                Dim nomefileTestata As String = Application.StartupPath & "/csv/classifichetestata" & Now().ToString.Replace("/", " ").Replace(":", " ") & ".csv"
                Dim NomeFile2 As String = Application.StartupPath & "/csv/classificheriga" & Now().ToString.Replace("/", " ").Replace(":", " ") & ".csv"
                Dim nomefileserie As String = Application.StartupPath & "/csv/classificheserie" & Now().ToString.Replace("/", " ").Replace(":", " ") & ".csv"

                MyFileTestata = File.Create(nomefileTestata)
                MyFileRiga = File.Create(NomeFile2)
                myfileserie = File.Create(nomefileserie)
                For i As Integer = 0 To dataSet.Tables(0).Rows.Count - 1
                    ' Reopens the connection if it has been closed since the last row.
                    If MySqlConn.State = ConnectionState.Closed Then
                        MySqlConn.Open()
                    End If

                    ' Runs once per year/competition pair. Example: rows (2024,5), (2024,5),
                    ' (2024,7) trigger this block on the first and third rows only.
                    If Val(dataSet.Tables(0).Rows(i)(0)) <> anno Or Val(dataSet.Tables(0).Rows(i)(1)) <> gara Then
                        anno = CLng(Val(dataSet.Tables(0).Rows(i)(0)))
                        gara = CLng(Val(dataSet.Tables(0).Rows(i)(1)))
                        ' Lists the distinct team groups of this competition with their
                        ' descriptions. Anno is compared as a quoted text value and Gara as a
                        ' number.
                        xSQLL = "Select distinct(cod_gruppo), Descrizione from classifiche where (cod_gruppo >= 300 and Cod_Gruppo < 500) And Anno = """ & anno.ToString & """ and Gara = " & gara.ToString
                        dataCommand.Connection = Conn
                        dataCommand.CommandType = CommandType.Text
                        dataCommand.CommandText = xSQLL
                        dataAdapter.SelectCommand = dataCommand
                        ' Empties the table filled for the previous competition, so Fill does not
                        ' add this competition's groups to the earlier ones in Tables(1).
                        If dataSet.Tables.Contains("classifichesquadra") Then dataSet.Tables("classifichesquadra").Clear()
                        dataAdapter.Fill(dataSet, "classifichesquadra")
                        For ff As Integer = 0 To dataSet.Tables(1).Rows.Count - 1
                            ' Upserts each group of the competition into gruppiclassifichesquadra;
                            ' an existing group only gets its description replaced.
                            xSQL = "insert into gruppiclassifichesquadra ( Anno, Gara, Gruppo, Descrizione) values (" & anno.ToString & " , " & gara.ToString & " , "
                            xSQL = xSQL & "@Gruppo , @Descrizione) ON DUPLICATE KEY UPDATE Descrizione =  @Descrizione"
                            Dim MysqlCommand As New MySqlCommand(xSQL, MySqlConn)
                            MysqlCommand.Parameters.AddWithValue("@Gruppo", dataSet.Tables(1).Rows(ff)(0).ToString)
                            MysqlCommand.Parameters.AddWithValue("@Descrizione", dataSet.Tables(1).Rows(ff)(1).ToString)
                            MysqlCommand.ExecuteNonQuery()
                        Next
                        ' Removes the competition's current rows from the three target tables so
                        ' the later bulk loads do not add duplicates. These deletes run right
                        ' away, while the loads run only after every row has been written.
                        xSQL = "delete from classifichetestatasquadra where Anno = " & anno.ToString & " and Gara = " & gara.ToString
                        Dim MysqlCommand2 As New MySqlCommand(xSQL, MySqlConn)
                        MysqlCommand2.ExecuteNonQuery()

                        xSQL = "delete from classificherigasquadra where Anno = " & anno.ToString & " and Gara = " & gara.ToString
                        Dim MysqlCommand3 As New MySqlCommand(xSQL, MySqlConn)
                        MysqlCommand3.ExecuteNonQuery()

                        xSQL = "delete from classificasquadraserie where Anno = " & anno.ToString & " and Gara = " & gara.ToString
                        Dim MysqlCommand4 As New MySqlCommand(xSQL, MySqlConn)
                        MysqlCommand4.ExecuteNonQuery()

                    End If
                    Dim RigaTesta As String = ""

                    ' Header line:
                    ' anno;gara;gruppo;posizione;nome;totale;tot_qualifica;tot_finale; with a
                    ' trailing semicolon. A blank Tot_Qualifica is written as 0.
                    RigaTesta = dataSet.Tables(0).Rows(i)(0).ToString & ";" & dataSet.Tables(0).Rows(i)(1).ToString & ";" & dataSet.Tables(0).Rows(i)(2).ToString & ";" & _
                        dataSet.Tables(0).Rows(i)(3).ToString & ";" & dataSet.Tables(0).Rows(i)(4).ToString & ";"
                    RigaTesta += dataSet.Tables(0).Rows(i)("Totale").ToString + ";" + IIf(dataSet.Tables(0).Rows(i)("Tot_Qualifica").ToString = "", "0", dataSet.Tables(0).Rows(i)("Tot_Qualifica").ToString) + _
                        ";" + dataSet.Tables(0).Rows(i)("Tot_Finale").ToString + ";"
                    RigaTesta = RigaTesta & vbCrLf
                    ' GetBytes does not emit a byte-order mark, whatever the constructor flag is,
                    ' so the file holds only the line bytes.
                    Dim encodingDataT As Byte() = New UTF8Encoding(True).GetBytes(RigaTesta)
                    MyFileTestata.Write(encodingDataT, 0, encodingDataT.Length)
                    Dim RigaRiga As String
                    RigaRiga = ""
                    ' Writes one member line for each of the six slots whose ProgressivoN is not
                    ' blank; a DBNull value turns into "" and is skipped. Example: slots 1 and 3
                    ' filled give two lines, ending ";1;prog;reiscr" and ";3;prog;reiscr".
                    For n As Integer = 1 To 6
                        If dataSet.Tables(0).Rows(i)("Progressivo" & n.ToString).ToString = "" Then
                        Else
                            RigaRiga = dataSet.Tables(0).Rows(i)(0).ToString & ";" & dataSet.Tables(0).Rows(i)(1).ToString & ";" & dataSet.Tables(0).Rows(i)(2).ToString & ";" & dataSet.Tables(0).Rows(i)(3).ToString & ";"
                            RigaRiga = RigaRiga & n.ToString & ";" & dataSet.Tables(0).Rows(i)("Progressivo" & n.ToString).ToString & ";" &
                                dataSet.Tables(0).Rows(i)("Reiscrizione" & n.ToString).ToString
                            RigaRiga = RigaRiga & vbCrLf
                            Dim encodingDataR As Byte() = New UTF8Encoding(True).GetBytes(RigaRiga)
                            MyFileRiga.Write(encodingDataR, 0, encodingDataR.Length)
                        End If
                    Next
                    ' Series, barrage and Americano lines are written only for rows of group 300.
                    If dataSet.Tables(0).Rows(i)(2) = 300 Then
                        ' Indexes 1–8 read Serie1–Serie8, and index 9 reads SerieF. Type code 1
                        ' marks a series. Example: SerieF holding 24 gives
                        ' "anno;gara;nome;1;9;24;".
                        For n As Integer = 1 To 9
                            Dim serie As String = "F"
                            If n <> 9 Then serie = n.ToString
                            If dataSet.Tables(0).Rows(i)("Serie" & serie).ToString <> "" Then
                                RigaRiga = ""
                                ' These lines use Nome (column 4) as the third field instead of
                                ' group and position.
                                RigaRiga = dataSet.Tables(0).Rows(i)(0).ToString + ";" + dataSet.Tables(0).Rows(i)(1).ToString + ";" + dataSet.Tables(0).Rows(i)(4) + ";"
                                RigaRiga = RigaRiga & "1;" & n.ToString & ";" & dataSet.Tables(0).Rows(i)("Serie" & serie).ToString & ";"
                                RigaRiga = RigaRiga & vbCrLf
                                Dim encodingDataR As Byte() = New UTF8Encoding(True).GetBytes(RigaRiga)
                                myfileserie.Write(encodingDataR, 0, encodingDataR.Length)
                            End If
                        Next
                        ' Barrage values (type code 2) are skipped when they are blank or "0",
                        ' while series values are skipped only when blank.
                        For n As Integer = 1 To 3
                            If dataSet.Tables(0).Rows(i)("Barrage" & n.ToString).ToString <> "0" And dataSet.Tables(0).Rows(i)("Barrage" & n.ToString).ToString <> "" Then
                                RigaRiga = ""
                                RigaRiga = dataSet.Tables(0).Rows(i)(0).ToString + ";" + dataSet.Tables(0).Rows(i)(1).ToString + ";" + dataSet.Tables(0).Rows(i)(4) + ";"
                                RigaRiga = RigaRiga & "2;" & n.ToString & ";" & dataSet.Tables(0).Rows(i)("Barrage" & n.ToString).ToString & ";"
                                RigaRiga = RigaRiga & vbCrLf
                                Dim encodingDataR As Byte() = New UTF8Encoding(True).GetBytes(RigaRiga)
                                myfileserie.Write(encodingDataR, 0, encodingDataR.Length)
                            End If
                        Next
                        ' Americano values get type code 3 and follow the same skip rule as
                        ' barrage.
                        For n As Integer = 1 To 3
                            If dataSet.Tables(0).Rows(i)("Americano" & n.ToString).ToString <> "0" And dataSet.Tables(0).Rows(i)("Americano" & n.ToString).ToString <> "" Then
                                RigaRiga = ""
                                RigaRiga = ""
                                RigaRiga = dataSet.Tables(0).Rows(i)(0).ToString + ";" + dataSet.Tables(0).Rows(i)(1).ToString + ";" + dataSet.Tables(0).Rows(i)(4) + ";"
                                RigaRiga = RigaRiga & "3;" & n.ToString & ";" & dataSet.Tables(0).Rows(i)("Americano" & n.ToString).ToString & ";"
                                RigaRiga = RigaRiga & vbCrLf
                                Dim encodingDataR As Byte() = New UTF8Encoding(True).GetBytes(RigaRiga)
                                myfileserie.Write(encodingDataR, 0, encodingDataR.Length)
                            End If
                        Next
                    End If

                Next
                ' Closing flushes the streams before MySQL reads the files.
                MyFileTestata.Close()
                MyFileRiga.Close()
                myfileserie.Close()
                ' Enables local_infile on the server; this needs the global privilege. If it
                ' fails, the outer Catch runs, so the loads are skipped and the files stay on
                ' disk.
                xSQL = "SET GLOBAL local_infile = true;"
                Dim MysqlCommand33 As New MySqlCommand(xSQL, MySqlConn)
                MysqlCommand33.ExecuteNonQuery()


                ' Backslashes in the path become forward slashes so they are not read as escapes
                ' inside the SQL string literal. The field and line terminators match the ";" and
                ' CRLF used when writing.
                xSQL = "LOAD DATA LOW_PRIORITY  LOCAL INFILE '" & nomefileTestata.Replace("\", "/") & "' INTO TABLE classifichetestatasquadra FIELDS TERMINATED BY ';' " & _
                " LINES TERMINATED BY '" & vbCrLf & "' ;"
                Try
                    Dim MysqlCommand As New MySqlCommand(xSQL, MySqlConn)
                    MysqlCommand.ExecuteNonQuery()
                Catch ex As Exception
                    Dim riga As New System.Windows.Forms.ListViewItem
                    riga.Text = "Classifiche Squadra"
                    riga.SubItems.Add(inizio.ToString)
                    riga.SubItems.Add("Importazione classifiche testata")
                    riga.SubItems.Add("ERROR LOAD LOCAL INFILE testata - " & ex.Message)
                    elaborazioni.Items.Add(riga)
                    ' Passes the text of the row just added, the last item in the list, to the
                    ' error log.
                    scrivilogerrori(elaborazioni.Items.Item(elaborazioni.Items.Count - 1).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(3).Text)
                End Try

                ' Loads the member lines into classificherigasquadra with the same terminators.
                xSQL = "LOAD DATA LOW_PRIORITY LOCAL INFILE '" & NomeFile2.Replace("\", "/") & "' INTO TABLE classificherigasquadra FIELDS TERMINATED BY ';' " & _
                    " LINES TERMINATED BY '" & vbCrLf & "' ;"
                Try
                    Dim MysqlCommand2 As New MySqlCommand(xSQL, MySqlConn)
                    MysqlCommand2.ExecuteNonQuery()
                Catch ex As Exception
                    Dim riga As New System.Windows.Forms.ListViewItem
                    riga.Text = "Classifiche Squadra"
                    riga.SubItems.Add(inizio.ToString)
                    riga.SubItems.Add("Importazione classifiche riga")
                    riga.SubItems.Add("ERROR  LOAD LOCAL INFILE riga - " & ex.Message)
                    elaborazioni.Items.Add(riga)
                    scrivilogerrori(elaborazioni.Items.Item(elaborazioni.Items.Count - 1).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(3).Text)
                End Try

                ' Loads the series, barrage and Americano lines into classificasquadraserie.
                xSQL = "LOAD DATA LOW_PRIORITY  LOCAL INFILE '" & nomefileserie.Replace("\", "/") & "' INTO TABLE classificasquadraserie FIELDS TERMINATED BY ';' " & _
                    " LINES TERMINATED BY '" & vbCrLf & "' ;"
                Try
                    Dim MysqlCommand4 As New MySqlCommand(xSQL, MySqlConn)
                    MysqlCommand4.ExecuteNonQuery()
                Catch ex As Exception
                    Dim riga As New System.Windows.Forms.ListViewItem
                    riga.Text = "Classifiche Squadra"
                    riga.SubItems.Add(inizio.ToString)
                    riga.SubItems.Add("Importazione classifiche serie")
                    riga.SubItems.Add("ERROR  LOAD LOCAL INFILE riga - " & ex.Message)
                    elaborazioni.Items.Add(riga)
                    scrivilogerrori(elaborazioni.Items.Item(elaborazioni.Items.Count - 1).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(3).Text)
                End Try
                ' The files are deleted whether or not each load succeeded. They stay on disk only
                ' when an exception reaches the outer Catch.
                File.Delete(nomefileTestata)
                File.Delete(NomeFile2)
                File.Delete(nomefileserie)
            End If
        Catch ex As Exception
            ' Logs any other failure and closes whichever file streams exist; their files are not
            ' deleted.
            Dim riga As New System.Windows.Forms.ListViewItem
            riga.Text = "Classifiche Squadra"
            riga.SubItems.Add(inizio.ToString)
            riga.SubItems.Add("Importazione classifiche")
            riga.SubItems.Add("ERROR  - " & ex.Message)
            elaborazioni.Items.Add(riga)
            scrivilogerrori(elaborazioni.Items.Item(elaborazioni.Items.Count - 1).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(3).Text)
            If MyFileTestata IsNot Nothing Then MyFileTestata.Close()
            If MyFileRiga IsNot Nothing Then MyFileRiga.Close()
            If myfileserie IsNot Nothing Then myfileserie.Close()
        End Try
        ' The MySQL connection is closed here on both the success and the error path.
        If MySqlConn.State = ConnectionState.Open Then MySqlConn.Close()
    End Sub
    ''' <summary>
    ''' Upserts the ranking groups of active competitions and their category/qualification slots
    ''' into MySQL, one statement per row, with parameters. It adds a general individual group 0 for
    ''' each year/competition.
    ''' </summary>
    Private Sub importa_gruppi_classifiche()
        Dim connString As String
        connString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        Dim Conn As New System.Data.OleDb.OleDbConnection(connString)
        Dim xSQLL As String
        Dim inizio As DateTime
        inizio = Now()
        Dim connStringMysql As String
        ' Local-infile is off here because this routine uses only parameterized statements.
        connStringMysql = "server=results-db.example;database=" & codicelicenza & ";user id=root;password=DB_PASSWORD;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        Dim MySqlConn As New MySqlConnection(connStringMysql)
        Dim dataSet As DataSet
        Dim dataAdapter As System.Data.OleDb.OleDbDataAdapter
        Dim dataCommand As OleDb.OleDbCommand
        Dim adesso As Date
        ' Both start at 0, so the first row always adds the group 0 entry.
        Dim annoApp As Long
        Dim gara As Long
        Try


            dataSet = New DataSet
            dataAdapter = New System.Data.OleDb.OleDbDataAdapter
            dataCommand = New OleDb.OleDbCommand

            adesso = Now
            ' The ordering keeps each competition's groups together for the change test below. The
            ' positional reads assume the first four columns are anno, gara, gruppo, descrizione.
            ' TipoFinale, Cat1–Cat50 and Qua1–Qua50 are read by name.
            xSQLL = "select gruppiclassifiche.* from gruppiclassifiche, programma where gruppiclassifiche.anno = programma.anno and gruppiclassifiche.gara = programma.gara and " & _
                        " programma.data_inizio <= #" & prepara_data_now(Now) & "# and programma.data_fine >= #" & prepara_data_now(Now) & "# order by programma.anno, programma.gara, gruppo"

            dataCommand.Connection = Conn
            dataCommand.CommandType = CommandType.Text
            dataCommand.CommandText = xSQLL
            dataAdapter.SelectCommand = dataCommand
            dataAdapter.Fill(dataSet, "programma")
            If dataSet.Tables(0).Rows.Count > 0 Then
                MySqlConn.Open()
                For myriga As Integer = 0 To dataSet.Tables(0).Rows.Count - 1
                    If MySqlConn.State = ConnectionState.Closed Then
                        MySqlConn.Open()
                    End If
                    ' The year is compared through Val, while gara is compared with the raw field
                    ' value through late binding.
                    If annoApp <> Val(dataSet.Tables(0).Rows(myriga)(0)) Or gara <> dataSet.Tables(0).Rows(myriga)(1) Then
                        annoApp = Val(dataSet.Tables(0).Rows(myriga)(0))
                        gara = dataSet.Tables(0).Rows(myriga)(1)
                        ' Group 0 is inserted with an empty TipoFinale. On a duplicate only its
                        ' description is reset, so an existing TipoFinale is kept.
                        xSQLL = "Insert into gruppiclassifiche (Anno, Gara, Gruppo, Descrizione,TipoFinale) VALUES ("
                        xSQLL = xSQLL & "@Anno , @Gara , 0 , "
                        xSQLL = xSQLL & "'GENERALE INDIVIDUALE', '') ON DUPLICATE KEY UPDATE Descrizione = 'GENERALE INDIVIDUALE'"
                        Dim MySqlcommand As New MySqlCommand(xSQLL, MySqlConn)
                        MySqlcommand.Parameters.AddWithValue("@Anno", dataSet.Tables(0).Rows(myriga)(0).ToString)
                        MySqlcommand.Parameters.AddWithValue("@Gara", dataSet.Tables(0).Rows(myriga)(1).ToString)
                        MySqlcommand.ExecuteNonQuery()
                    End If
                    ' Each group's description and TipoFinale overwrite any existing MySQL values.
                    xSQLL = "Insert into gruppiclassifiche (Anno, Gara, Gruppo, Descrizione, TipoFinale) VALUES ("
                    xSQLL = xSQLL & "@Anno , @Gara , @Gruppo , "
                    xSQLL = xSQLL & "@Descrizione , "
                    xSQLL = xSQLL & "@TipoFinale ) "
                    xSQLL = xSQLL & "ON DUPLICATE KEY UPDATE Descrizione = @Descrizione, "
                    xSQLL = xSQLL & "TipoFinale = @TipoFinale"

                    Dim MySqlcommand2 As New MySqlCommand(xSQLL, MySqlConn)
                    MySqlcommand2.Parameters.AddWithValue("@Anno", dataSet.Tables(0).Rows(myriga)(0).ToString)
                    MySqlcommand2.Parameters.AddWithValue("@Gara", dataSet.Tables(0).Rows(myriga)(1).ToString)
                    MySqlcommand2.Parameters.AddWithValue("@Gruppo", dataSet.Tables(0).Rows(myriga)(2).ToString)
                    MySqlcommand2.Parameters.AddWithValue("@Descrizione", dataSet.Tables(0).Rows(myriga)(3).ToString)
                    MySqlcommand2.Parameters.AddWithValue("@TipoFinale", dataSet.Tables(0).Rows(myriga)("TipoFinale").ToString)
                    MySqlcommand2.ExecuteNonQuery()
                    ' Slot xi is written when either CatN or QuaN is non-blank after trimming,
                    ' with Valore set to xi. Slots that are blank in Access are neither inserted
                    ' nor deleted, so an earlier MySQL row for that slot keeps its values.
                    For xi As Integer = 1 To 50
                        If dataSet.Tables(0).Rows(myriga)("Cat" & xi.ToString).ToString.Trim <> "" Or dataSet.Tables(0).Rows(myriga)("Qua" & xi.ToString).ToString.Trim <> "" Then
                            xSQLL = "insert into gruppiclassificheriga (Anno, Gara, Gruppo,Valore , Categoria,Qualifica) values ("
                            xSQLL = xSQLL & "@Anno , @Gara , @Gruppo , " & xi.ToString & " , "

                            xSQLL = xSQLL & "@Categoria , @Qualifica) ON DUPLICATE KEY UPDATE"

                            xSQLL = xSQLL & " Categoria = @Categoria , Qualifica = @Qualifica"
                            Dim mysqlrighe As New MySqlCommand(xSQLL, MySqlConn)
                            mysqlrighe.Parameters.AddWithValue("@Anno", dataSet.Tables(0).Rows(myriga)(0).ToString)
                            mysqlrighe.Parameters.AddWithValue("@Gara", dataSet.Tables(0).Rows(myriga)(1).ToString)
                            mysqlrighe.Parameters.AddWithValue("@Gruppo", dataSet.Tables(0).Rows(myriga)(2).ToString)
                            mysqlrighe.Parameters.AddWithValue("@Categoria", dataSet.Tables(0).Rows(myriga)("Cat" & xi.ToString).ToString.Trim)
                            mysqlrighe.Parameters.AddWithValue("@Qualifica", dataSet.Tables(0).Rows(myriga)("Qua" & xi.ToString).ToString.Trim)
                            mysqlrighe.ExecuteNonQuery()
                        End If
                    Next
                Next
            End If

            ' The Access connection was opened only by Fill, which closes it again.
            Conn.Close()
        Catch ex As Exception
            ' Unlike the other routines, this one puts the message in the third column and "ERROR"
            ' in the fourth.
            Dim riga As New System.Windows.Forms.ListViewItem
            riga.Text = "Gruppi Classifiche"
            riga.SubItems.Add(inizio.ToString)
            riga.SubItems.Add("Importazione gruppi classifiche - " & ex.Message)
            riga.SubItems.Add("ERROR")
            elaborazioni.Items.Add(riga)
            scrivilogerrori(elaborazioni.Items.Item(elaborazioni.Items.Count - 1).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(3).Text)
        End Try
        If MySqlConn.State = ConnectionState.Open Then MySqlConn.Close()
    End Sub
    Private Sub importa_gruppi_classifiche_squadre()
    End Sub

    ''' <summary>
    ''' Finds MySQL result rows of active competitions with flagstato 2, an empty Piattelli field
    ''' and series 1–8. For each, it reads that series from the Access table risultati and writes
    ''' back the shot string, good-shot total and shot count.
    ''' </summary>
    Private Sub recupera_piattelli()
        Dim connStringMysql As String
        connStringMysql = "server=results-db.example;database=" & codicelicenza & ";user id=root;password=DB_PASSWORD;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        Dim MySqlConn As New MySqlConnection(connStringMysql)
        Try
            Dim xSelect As String
            ' Active competitions are filtered here through programma's datainizio/datafine in
            ' MySQL, not through the Access schedule.
            xSelect = "SELECT risultatitestata.anno, risultatitestata.gara, risultatiriga.progressivo, risultatiriga.progressivoiscr, risultatiriga.Reiscrizione, risultatiriga.Posizione, " & _
                    "Giorno, Campo, Batteria, Serie, Squadra, Piattelli " & _
                    "FROM risultatiriga, risultatitestata, programma " & _
                    "where flagstato = 2 and Piattelli = '' and risultatiriga.progressivo = risultatitestata.progressivo" & vbCrLf & _
                    "and risultatitestata.anno = programma.anno and risultatitestata.gara = programma.gara" & vbCrLf & _
                    "and (Serie >= '1' and Serie <= '8') and " & _
                    "datainizio <= '" & prepara_data_now_mysql(Now) & "' and datafine >= '" & prepara_data_now_mysql(Now) & "'"

            Dim MysqlDataAdapter As New MySqlDataAdapter
            MysqlDataAdapter.SelectCommand = New MySqlCommand(xSelect, MySqlConn)
            Dim dt As DataTable = New DataTable
            ' Fill opens and closes the MySQL connection itself, so the update step below reopens
            ' it when needed.
            MysqlDataAdapter.Fill(dt)
            Dim connString As String
            connString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
            Dim Conn As New System.Data.OleDb.OleDbConnection(connString)


            For i As Integer = 0 To dt.Rows.Count - 1

                ' Column names come from the row's series. Example: Serie "3" selects Serie3_1,
                ' Serie3_2, Buoni3 and Zeri3.
                xSelect = "select Serie" & dt.Rows(i)("Serie").ToString.Trim & "_1, Serie" & dt.Rows(i)("Serie").ToString.Trim & "_2, Buoni" & dt.Rows(i)("Serie").ToString.Trim & ", Zeri" & dt.Rows(i)("Serie").ToString.Trim
                ' OLE DB uses positional ? markers, so the parameters bind by the order they are
                ' added: year, competition, entry number, re-entry. Their names have no effect.
                xSelect = xSelect & " from risultati where anno = ? and Gara = ? and Progressivo = ? "
                xSelect = xSelect & " and Reiscrizione = ? "
                Dim rs As New DataSet
                Dim ad As New System.Data.OleDb.OleDbDataAdapter
                Dim cm As New System.Data.OleDb.OleDbCommand
                cm.Connection = Conn
                cm.CommandType = CommandType.Text
                cm.CommandText = xSelect
                cm.Parameters.AddWithValue("@Anno", dt.Rows(i)("Anno").ToString.Trim)
                cm.Parameters.AddWithValue("@Gara", Val(dt.Rows(i)("gara").ToString.Trim))
                ' The Access Progressivo is matched with MySQL's progressivoiscr, not with
                ' risultatiriga.progressivo.
                cm.Parameters.AddWithValue("@Progressivo", Val(dt.Rows(i)("progressivoiscr").ToString.Trim))
                cm.Parameters.AddWithValue("@Reiscrizione", dt.Rows(i)("reiscrizione").ToString.Trim)
                ad.SelectCommand = cm

                ' Each row gets a fresh DataSet and its own table name "t" plus the index, so
                ' results never mix between iterations.
                ad.Fill(rs, "t" & i.ToString.Trim)
                If rs.Tables("t" & i.ToString.Trim).Rows.Count > 0 Then
                    Dim pt As String
                    pt = "update risultatiriga set Piattelli = @Piattelli , "
                    ' Piattelli is the two series halves joined. TotalePiattelli is their combined
                    ' length, written into the SQL as a literal number. Example: "1101" and "0111"
                    ' give "11010111" and 8, while TotaleBuoni comes from the Buoni column.
                    pt = pt & " TotaleBuoni = @TotaleBuoni , TotalePiattelli = " & Len(rs.Tables("t" & i.ToString.Trim).Rows(0)(0).ToString.Trim & rs.Tables("t" & i.ToString.Trim).Rows(0)(1).ToString.Trim).ToString.Trim & " "
                    pt = pt & " where Progressivo = @Progressivo and ProgressivoIscr = @ProgressivoIscr and Reiscrizione = @Reiscrizione"
                    If MySqlConn.State = ConnectionState.Closed Then
                        MySqlConn.Open()
                    End If
                    Dim mysqlcomand2 As New MySqlCommand(pt, MySqlConn)
                    mysqlcomand2.Parameters.AddWithValue("@Piattelli", rs.Tables("t" & i.ToString.Trim).Rows(0)(0).ToString.Trim & rs.Tables("t" & i.ToString.Trim).Rows(0)(1).ToString.Trim)
                    mysqlcomand2.Parameters.AddWithValue("@TotaleBuoni", rs.Tables("t" & i.ToString.Trim).Rows(0)(2).ToString.Trim)
                    ' Column 2 of the MySQL result is risultatiriga.progressivo; with
                    ' progressivoiscr and reiscrizione it selects the row to update.
                    mysqlcomand2.Parameters.AddWithValue("@Progressivo", dt.Rows(i)(2).ToString)
                    mysqlcomand2.Parameters.AddWithValue("@ProgressivoIscr", dt.Rows(i)("progressivoiscr").ToString.Trim)
                    mysqlcomand2.Parameters.AddWithValue("@Reiscrizione", dt.Rows(i)("reiscrizione").ToString.Trim)
                    ' Rows with no matching Access record are left unchanged and come back on the
                    ' next run, because Piattelli stays empty.
                    mysqlcomand2.ExecuteNonQuery()
                End If
            Next
            Conn.Close()
            MySqlConn.Close()
        Catch ex As Exception
            ' Errors here go only to the error log, with the current time, and not to the
            ' elaborazioni list.
            scrivilogerrori("Recupero piattelli", Now.ToString, "Recupero piattelli", "ERROR - " & ex.Message)
            If MySqlConn.State = ConnectionState.Open Then MySqlConn.Close()
        End Try
    End Sub
#End Region
End Class
