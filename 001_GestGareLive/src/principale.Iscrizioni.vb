' Copies data from local Access databases into MySQL tables on a remote server. leggi_iscrizioni
' reads registrations for races starting within a date window and sends them as one multi-row
' INSERT that updates rows whose key already exists. importa_societa copies every row of the
' Anagra table into the societa table, one INSERT per row. Both read through an OLE DB adapter
' into a DataSet, then open a MySQL connection only if rows were found. Errors are reported in the
' form, and the MySQL connection is closed on both the success and the error path.
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient
Imports System.Drawing.Printing

Partial Public Class principale
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Builds a single statement whose column list comes from the MySQL iscrizioni table, taken by
    ''' position, so that table's first columns must follow the same order as the Access select.
    ''' </summary>
    Private Sub leggi_iscrizioni()
        elaborazione.Text = "Importazione iscrizioni in corso..."
        Dim stringaConnessione As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        Dim data1 As DateTime = DateTime.Now
        Dim connetti As New OleDbConnection(stringaConnessione)
        Dim connessione As OleDbConnection = connetti
        Dim ssql As String
        Dim sqlinserisci As String = ""
        Dim sqlinserisciClassSpec As String = ""
        Dim sqlClassSpec As String = ""
        Dim sqlUpdate As String = ""
        Dim sqlUpdateClassSpec As String = ""
        Dim datipresenti As Boolean
        ' The target database is named by codicelicenza. Pooling is off, so every Open creates a
        ' new physical connection.
        Dim conndata As String = "server=db.example;database=" & codicelicenza & ";user id=root;password=YOUR_PASSWORD;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        Dim mysql_conn As New MySqlConnection(conndata)
        Dim parametri As New List(Of MySqlParameter)
        Try
            Dim numcampi As Integer
            Dim updatecampi As String
            ' numcampi is the index of the last field copied into iscrizioni. Indexes 0..16 cover
            ' Anno through BibNumber, and the optional ID_ShootingData raises it to 17.
            numcampi = 16
            updatecampi = ""
            If idshootingok Then
                numcampi = 17
                updatecampi = " , ID_ShootingData "
            End If

            ' The nine Class_Spec columns always follow the copied fields, so they start at index
            ' numcampi+1.
            ssql = "Select Iscrizioni.Anno, Iscrizioni.Gara, Progressivo, Iscrizioni.Reiscrizione, 
            Codice, Cognome_Nome, Tessera, Data_Nascita, Nazione, Categoria, Qualifica, 
            Squadra, Cat_Squadra, Fucile, Cartucce, Calibro, Iscrizioni.BibNumber " & updatecampi & ", Class_Spec1, 
            Class_Spec2, Class_Spec3, Class_Spec4, Class_Spec5, Class_Spec6, Class_Spec7, Class_Spec8, 
            Class_Spec9 from Iscrizioni, Programma "
            ' Only registrations joined to a race whose Data_Inizio falls between datameno2 and
            ' data2, inclusive, are read. prepara_data_now formats both dates for the Jet #...#
            ' literal.
            ssql = ssql & " where (programma.Data_Inizio >=#" & prepara_data_now(datameno2) & "# and programma.Data_Inizio <= #" & prepara_data_now(data2) & "#) " & " and Iscrizioni.Anno = Programma.Anno and Iscrizioni.Gara = Programma.Gara"

            Dim cn_dati As New DataSet
            Dim adMaster As New OleDbDataAdapter
            Dim cmd As New OleDbCommand
            cmd.Connection = connessione
            cmd.CommandType = CommandType.Text
            cmd.CommandText = ssql
            adMaster.SelectCommand = cmd
            ' Fill opens and closes the OLE DB connection itself. The result is the first table of
            ' cn_dati, whatever its name.
            adMaster.Fill(cn_dati, "programma")

            If cn_dati.Tables(0).Rows.Count > 0 Then
                mysql_conn.Open()

                'carico la struttura della tabella iscrizioni per MySQL
                ssql = "Select * from iscrizioni limit 0,1"
                ' LIMIT 0,1 is read only to get the column names of the MySQL table.
                Dim daiscr As New MySqlDataAdapter
                daiscr.SelectCommand = New MySqlCommand(ssql, mysql_conn)
                Dim tabellaiscr As New DataTable
                daiscr.Fill(tabellaiscr)

                datipresenti = False
                ' Every row adds one tuple to the same ssql, so a single ExecuteNonQuery sends all
                ' rows together.
                For riga As Integer = 0 To cn_dati.Tables(0).Rows.Count - 1
                    If (mysql_conn.State = System.Data.ConnectionState.Closed) Then
                        mysql_conn.Open()
                    End If

                    elaborazione.Text = "Importazione " & riga.ToString & " di " & cn_dati.Tables(0).Rows.Count.ToString
                    sqlinserisci = " VALUES ("
                    ' The INSERT header and column list are written only while processing the
                    ' first row.
                    If riga = 0 Then
                        ssql = "insert into iscrizioni ("
                    End If
                    ' The update clause is rebuilt identically for each row, and the last copy is
                    ' the one used.
                    sqlUpdate = " ON DUPLICATE KEY UPDATE "
                    For Campo As Integer = 0 To numcampi
                        If riga = 0 Then ssql = ssql & (tabellaiscr.Columns(Campo).ColumnName)
                        sqlUpdate = sqlUpdate & " " & tabellaiscr.Columns(Campo).ColumnName & "=values(" & tabellaiscr.Columns(Campo).ColumnName & ") "
                        ' The row and field indexes keep parameter names unique across the whole
                        ' statement, for example @p3_7 for row 3, field 7.
                        Dim nomeparametro As String = "@p" & riga.ToString & "_" & Campo.ToString
                        ' Field 7 is Data_Nascita. Empty text becomes 1900-01-01, and any other
                        ' value is converted by convertidatasbarra.
                        If Campo <> 7 Then 'data di nascita
                            ' Fields 4, 15, 16 and 17 are sent as "0" when empty. Values are
                            ' turned into trimmed text before the check, so a null field also
                            ' becomes "0".
                            If Not (Campo = 16) And Not (Campo = 4) And Not (Campo = 17) Then
                                If Campo = 15 Then
                                    sqlinserisci += " " + nomeparametro + " "
                                    parametri.Add(New MySqlParameter(nomeparametro, IIf(IsDBNull(cn_dati.Tables(0).Rows(riga).Item(Campo).ToString.Trim) Or cn_dati.Tables(0).Rows(riga).Item(Campo).ToString.Trim = "", "0", cn_dati.Tables(0).Rows(riga).Item(Campo).ToString.Trim)))
                                Else
                                    sqlinserisci += nomeparametro
                                    ' Other fields are sent as trimmed text, so a null becomes an
                                    ' empty string.
                                    parametri.Add(New MySqlParameter(nomeparametro, cn_dati.Tables(0).Rows(riga).Item(Campo).ToString.Trim))
                                End If
                            Else
                                If Campo = 15 Then
                                    sqlinserisci += " " + nomeparametro + " "
                                    parametri.Add(New MySqlParameter(nomeparametro, IIf(IsDBNull(cn_dati.Tables(0).Rows(riga).Item(Campo).ToString.Trim) Or cn_dati.Tables(0).Rows(riga).Item(Campo).ToString.Trim = "", "0", cn_dati.Tables(0).Rows(riga).Item(Campo).ToString.Trim)))
                                Else
                                    sqlinserisci += " " + nomeparametro + " "
                                    parametri.Add(New MySqlParameter(nomeparametro, IIf(IsDBNull(cn_dati.Tables(0).Rows(riga).Item(Campo).ToString.Trim) Or cn_dati.Tables(0).Rows(riga).Item(Campo).ToString.Trim = "", "0", cn_dati.Tables(0).Rows(riga).Item(Campo).ToString.Trim)))
                                End If
                            End If
                        Else
                            sqlinserisci += nomeparametro
                            parametri.Add(New MySqlParameter(nomeparametro, IIf(cn_dati.Tables(0).Rows(riga).Item(Campo).ToString = "", "1900-01-01", convertidatasbarra(cn_dati.Tables(0).Rows(riga).Item(Campo).ToString))))
                        End If
                        ' No separator is added after the MySQL table's last column, which assumes
                        ' the loop ends exactly on it.
                        If Not Campo = tabellaiscr.Columns.Count - 1 Then
                            If riga = 0 Then ssql += " , "
                            sqlinserisci += " , "
                            sqlUpdate += " , "

                        End If
                    Next
                    If riga = 0 Then ssql += ")"
                    sqlinserisci += ")"
                    If riga = 0 Then
                        ssql += sqlinserisci
                    Else
                        ' For later rows, the 8 characters " VALUES " are cut off. For example, "
                        ' VALUES ( @p1_0 , ...)" becomes "( @p1_0 , ...)", which is appended as
                        ' another tuple.
                        sqlinserisci = Microsoft.VisualBasic.Right(sqlinserisci, sqlinserisci.Length - 8)
                        ssql += sqlinserisci
                    End If
                    ' Tuples are separated by commas except after the last row, where the update
                    ' clause follows directly.
                    If riga <> cn_dati.Tables(0).Rows.Count - 1 Then
                        ssql = ssql & " , "
                    End If
                    ' The range covers the nine Class_Spec columns. With numcampi=16 that is
                    ' indexes 17 to 25; with 17 it is 18 to 26.
                    For numclass As Integer = numcampi + 1 To numcampi + 1 + 8
                        If cn_dati.Tables(0).Rows(riga).Item(numclass).ToString.Trim <> "" Then
                            datipresenti = True
                            sqlClassSpec = "Insert into iscrizioniclassspec (Anno, Gara, ProgressivoIscr, Reiscrizione, NumeroClassSpec, Valore) " & " VALUES "
                            sqlinserisciClassSpec = sqlinserisciClassSpec & " (" & cn_dati.Tables(0).Rows(riga).Item(0).ToString.Trim & " , " & cn_dati.Tables(0).Rows(riga).Item(1).ToString.Trim & " , "
                            sqlinserisciClassSpec = sqlinserisciClassSpec & " " & cn_dati.Tables(0).Rows(riga).Item(2).ToString.Trim & " , " & cn_dati.Tables(0).Rows(riga).Item(3).ToString.Trim & " , "
                            sqlinserisciClassSpec = sqlinserisciClassSpec & " " & numclass.ToString & " , '" & cn_dati.Tables(0).Rows(riga).Item(numclass).ToString.Trim & "') , "
                            sqlUpdateClassSpec = " ON DUPLICATE KEY UPDATE  Anno = values(anno), Gara = values(gara), progressivoiscr = values(ProgressivoIscr), 
                                              Reiscrizione = values(Reiscrizione), numeroclassspec = values(NumeroClassSpec), valore = values(Valore)"
                        End If

                    Next

                Next
                If datipresenti Then
                    ' Removes the trailing " , " (3 characters) left after the last tuple.
                    sqlinserisciClassSpec = Microsoft.VisualBasic.Left(sqlinserisciClassSpec, sqlinserisciClassSpec.Length - 3)
                End If

                Dim scmd As MySqlCommand
                ' The update clause sets every copied column to the incoming value, so
                ' registrations that are already present are overwritten, not rejected.
                scmd = New MySqlCommand(ssql & sqlUpdate, mysql_conn)
                scmd.Parameters.AddRange(parametri.ToArray)
                scmd.ExecuteNonQuery()
                If (sqlClassSpec.Trim <> "" And sqlinserisciClassSpec.Trim <> "" And sqlUpdateClassSpec <> "") Then
                End If
            End If

            ' The OLE DB connection is closed here only on the success path.
            connessione.Close()

        Catch ex As Exception
            ' The failure is shown as a row in the elaborazioni list, and that row's four texts
            ' are passed to scrivilogerrori.
            Dim e As ListViewItem
            e = New ListViewItem
            e.Text = "Iscrizioni" ' tabella
            e.SubItems.Add(DateAndTime.Now.ToString)
            e.SubItems.Add("Allineamento Tabella Iscrizioni")
            e.SubItems.Add("ERROR - " & ex.Message)
            elaborazioni.Items.Add(e)
            scrivilogerrori(elaborazioni.Items.Item(elaborazioni.Items.Count - 1).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items.Item(elaborazioni.Items.Count - 1).SubItems(3).Text)
        End Try
        ' Runs after both success and failure, so the MySQL connection is not left open.
        If mysql_conn.State = ConnectionState.Open Then
            mysql_conn.Close()
        End If

    End Sub

    ''' <summary>
    ''' Copies every Anagra row into impostazioni.societa with no duplicate-key handling. A row
    ''' whose key already exists throws, and the rows after it are not copied.
    ''' </summary>
    Private Sub importa_societa()
        Dim stringaConnessione As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & "C:\GestGare\fennotro\societa.mdb"
        Dim data1 As DateTime = DateTime.Now
        Dim connetti As New OleDbConnection(stringaConnessione)
        Dim connessione As OleDbConnection = connetti
        Dim ssql As String

        Dim conndata As String = "server=db.example;database=impostazioni;user id=root;password=YOUR_PASSWORD;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        Dim mysql_conn As New MySqlConnection(conndata)
        Try
            ' The Access column names are used unchanged as MySQL column names, so both tables
            ' must share them.
            ssql = "select * from Anagra"
            Dim cn_dati As New DataSet
            Dim adMaster As New OleDbDataAdapter
            Dim cmd As New OleDbCommand
            cmd.Connection = connessione
            cmd.CommandType = CommandType.Text
            cmd.CommandText = ssql
            adMaster.SelectCommand = cmd
            adMaster.Fill(cn_dati, "programma")

            If cn_dati.Tables(0).Rows.Count > 0 Then
                mysql_conn.Open()
                For riga As Integer = 0 To cn_dati.Tables(0).Rows.Count - 1
                    ssql = "insert into societa ("
                    Dim inserisci As String = ""
                    ' A new parameter list is made for each row, so names @p0, @p1 ... can repeat
                    ' from one row to the next.
                    Dim parametri As New List(Of MySqlParameter)
                    For campo As Integer = 0 To cn_dati.Tables(0).Columns.Count() - 1
                        ssql = ssql & " " & cn_dati.Tables(0).Columns(campo).ColumnName
                        inserisci = inserisci & " @p" & campo.ToString & " "
                        ' Every value is sent as its text form, leaving the conversion to MySQL. A
                        ' null becomes an empty string.
                        parametri.Add(New MySqlParameter("@p" & campo.ToString, cn_dati.Tables(0).Rows(riga).Item(campo).ToString))
                        If Not campo = cn_dati.Tables(0).Columns.Count - 1 Then
                            ssql = ssql & " , "
                            inserisci = inserisci & " , "

                        End If
                    Next
                    ssql = ssql & ") VALUES ("
                    ssql = ssql & inserisci & ")"

                    Dim scmd As MySqlCommand
                    scmd = New MySqlCommand(ssql, mysql_conn)
                    scmd.Parameters.AddRange(parametri.ToArray)
                    ' Each row is its own statement, so rows inserted before a failure stay in the
                    ' table.
                    scmd.ExecuteNonQuery()
                Next
                mysql_conn.Close()
                connessione.Close()
            End If

        Catch ex As Exception
            ' The error is shown in a message box and the rest of the import is abandoned.
            MsgBox(ex.Message)
            If mysql_conn.State = ConnectionState.Open Then mysql_conn.Close()

        End Try

    End Sub


End Class
