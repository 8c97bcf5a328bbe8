Imports MySql.Data.MySqlClient
Imports System.Data.OleDb
Imports System.IO


Partial Public Class principale
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads the settings file, whose first line AES_Decrypt turns into the program version and
    ''' whose second line it turns into the update date, then asks the impostazioni database whether
    ''' a newer update row exists. If the user accepts the prompt, the method starts ca_gglive.exe
    ''' and ends the application. Every exception is swallowed. A settings file with fewer than two
    ''' lines, a failed decryption or an unreachable server leaves the versione label as it was.
    ''' </summary>
    Private Sub controlla_aggiornamenti()
        Try
            If System.IO.File.Exists("C:\gestgare\gglive_impostazioni.dat") Then
                Dim impostazioni() As String
                impostazioni = System.IO.File.ReadAllLines("C:\gestgare\gglive_impostazioni.dat")
                Dim versioneprogramma As String
                versioneprogramma = AES_Decrypt(impostazioni(0), "<AES_KEY>")
                Dim dataaggiornamento As String
                dataaggiornamento = AES_Decrypt(impostazioni(1), "<AES_KEY>")
                versione.Text = "GestGare Live Update Results - Versione " & versioneprogramma & " del " & dataaggiornamento
                Dim connstring As String = "server=db.results.example;database=impostazioni;user id=root;password=<PASSWORD>;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
                Dim conn As MySqlConnection = New MySqlConnection(connstring)
                Try
                    conn.Open()
                    Dim query As String
                    ' Only rows whose progressivo is above the decrypted version qualify, and desc
                    ' with limit 0,1 returns at most the highest one. Only whether a row exists is
                    ' tested, so any newer update triggers the prompt.
                    query = "select * from aggiornamentitestata where progressivo > @versione order by progressivo desc limit 0,1"
                    Dim table As DataTable = New DataTable
                    Dim adapter As New MySqlDataAdapter
                    adapter.SelectCommand = New MySqlCommand(query, conn)
                    adapter.SelectCommand.Parameters.AddWithValue("@versione", versioneprogramma)
                    adapter.Fill(table)

                    If table.Rows.Count > 0 Then
                        Dim res As Integer = MsgBox("E' disponibile una nuova versione del programma Gest Gare Live Results. Vuoi procedere con l'aggiornamento?", vbYesNo, "Messaggio di sistema")
                        If res = vbYes Then
                            ' The Integer 3 is converted to the argument string "3".
                            ' Application.Exit only asks the message loops to end, so this method
                            ' still returns normally and the connection below is closed.
                            Process.Start(Application.StartupPath & "\ca_gglive.exe", 3)
                            Application.Exit()
                        End If
                    End If

                Catch ex As Exception
                End Try
                ' Sits after the inner Try, so the connection is closed whether or not the query
                ' or the prompt failed.
                conn.Close()
            Else
                ' Without the settings file there is no version to compare against. Any row in
                ' aggiornamentitestata therefore triggers the update prompt.
                Dim connstring As String = "server=db.results.example;database=impostazioni;user id=root;password=<PASSWORD>;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
                Dim conn As MySqlConnection = New MySqlConnection(connstring)
                Try
                    conn.Open()
                    Dim query As String
                    query = "select * from aggiornamentitestata order by progressivo desc limit 0,1"
                    Dim table As DataTable = New DataTable
                    Dim adapter As New MySqlDataAdapter
                    adapter.SelectCommand = New MySqlCommand(query, conn)
                    adapter.Fill(table)
                    If table.Rows.Count > 0 Then
                        Dim res As Integer = MsgBox("E' disponibile una nuova versione del programma Gest Gare Live Results. Vuoi procedere con l'aggiornamento?", vbYesNo, "Messaggio di sistema")
                        If res = vbYes Then
                            Process.Start(Application.StartupPath & "\ca_gglive.exe", 3)
                            Application.Exit()
                        End If
                    End If
                    ' FileDateTime resolves LiveGestGare2.exe against the current directory. The
                    ' line is inside the inner Try, so a failed connection or query leaves the
                    ' label unchanged. It is set only after the prompt has been answered.
                    versione.Text = "GestGare Live Update Results - Versione del " & FileDateTime("LiveGestGare2.exe")
                Catch ex As Exception
                End Try
                conn.Close()
            End If

        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Moves every .dll and .xml file in C:\gestgare\ into the sav_dll folder under the startup
    ''' path, except MySql.Data.dll and MySql.Data.xml. Each move is a copy followed by a delete. An
    ''' existing copy in sav_dll is deleted first because File.Copy without overwrite throws when
    ''' the target exists. An exception stops the loop silently, and files already moved stay in
    ''' sav_dll.
    ''' </summary>
    Private Sub cercadll()
        Dim di As IO.DirectoryInfo
        Dim aryFi As IO.FileInfo()
        Dim fi As IO.FileInfo
        Try
            If Not IO.Directory.Exists(Application.StartupPath & "\sav_dll") Then
                IO.Directory.CreateDirectory(Application.StartupPath & "\sav_dll")
            End If
            di = New IO.DirectoryInfo("C:\gestgare\")
            aryFi = di.GetFiles("*.dll")
            For Each fi In aryFi
                If fi.Name <> "MySql.Data.dll" Then
                    If IO.File.Exists(Application.StartupPath & "\sav_dll\" & fi.Name) = True Then
                        IO.File.Delete(Application.StartupPath & "\sav_dll\" & fi.Name)
                    End If
                    File.Copy(fi.FullName, Application.StartupPath & "\sav_dll\" & fi.Name)
                    File.Delete(fi.FullName)
                End If
            Next
            Dim afi As System.IO.FileInfo()
            Dim f As System.IO.FileInfo
            afi = di.GetFiles("*.xml")
            For Each f In afi
                If f.Name <> "MySql.Data.xml" Then
                    If IO.File.Exists(Application.StartupPath & "\sav_dll\" & f.Name) = True Then
                        IO.File.Delete(Application.StartupPath & "\sav_dll\" & f.Name)
                    End If
                    File.Copy(f.FullName, Application.StartupPath & "\sav_dll\" & f.Name)
                    File.Delete(f.FullName)
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adds IDShootingData to iscrizioni in the database named by codicelicenza when the column is
    ''' missing. This happens only if idshootingok is True, so checkidshooting must run first, as
    ''' Principale_Load does.
    ''' </summary>
    Private Sub CheckIDShootingData()
        Dim connstring As String = "server=db.results.example;database=" & codicelicenza & ";user id=root;password=<PASSWORD>;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        Dim conn As MySqlConnection = New MySqlConnection(connstring)
        Try
            Dim query As String
            conn.Open()
            query = "SHOW COLUMNS FROM iscrizioni LIKE 'idshootingdata'"
            Dim adapter As New MySqlDataAdapter
            Dim table As DataTable = New DataTable
            adapter.SelectCommand = New MySqlCommand(query, conn)
            adapter.Fill(table)
            ' SHOW COLUMNS ... LIKE returns one row per matching column, so zero rows means the
            ' column is absent. Once the column has been added, later starts skip the ALTER.
            If table.Rows.Count = 0 And idshootingok = True Then
                query = "ALTER TABLE iscrizioni 
                ADD COLUMN IDShootingData INT NULL AFTER BibNumber"
                Dim tmpcmd As New MySqlCommand(query, conn)
                tmpcmd.ExecuteNonQuery()
            End If
            conn.Close()

        Catch ex As Exception
            ' On failure the connection may already be open, for example when the ALTER fails. It
            ' is closed here so it is not left open.
            If conn.State = ConnectionState.Open Then conn.Close()

        End Try
    End Sub

    ''' <summary>
    ''' Returns True when a query on id_shootingdata in the Access iscrizioni table succeeds and
    ''' False on any exception, including a missing column, table or database file. The connection
    ''' is never opened explicitly because Fill opens and closes it.
    ''' </summary>
    Private Function checkidshooting() As Boolean
        Dim strconnect As String
        Dim strQuery As String
        strconnect = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        Dim data As Date = Now

        Dim oleDbConnection As New OleDbConnection(strconnect)
        Try
            strQuery = "select TOP 1 id_shootingdata from iscrizioni"
            Dim ds As New DataSet
            Dim oledbAdapter As New OleDbDataAdapter
            Dim oledbcommand As New OleDbCommand
            oledbcommand.Connection = oleDbConnection
            oledbcommand.CommandType = CommandType.Text
            oledbcommand.CommandText = strQuery
            oledbAdapter.SelectCommand = oledbcommand
            oledbAdapter.Fill(ds, "programma")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub Principale_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Runs before the single-instance check, so it executes even in a second instance that is
        ' about to exit.
        cercadll()

        okiscrizione = False

        ' Counts the processes sharing this executable's process name. A count above 1 means
        ' another instance is running, and Exit Sub keeps the rest of the setup from running in
        ' this one.
        If System.Diagnostics.Process.GetProcessesByName _
        (System.Diagnostics.Process.GetCurrentProcess.ProcessName).Length > 1 Then
            MessageBox.Show("GestGare Live è già avviato sul computer.", "Multiple Instances Forbidden", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Application.Exit()
            Exit Sub
        End If

        ' importa_classifiche_squadra writes its semicolon files into this csv folder and fails if
        ' the folder is missing. Windows accepts the forward slash as a separator.
        If Not IO.Directory.Exists(Application.StartupPath & "/csv") Then
            IO.Directory.CreateDirectory(Application.StartupPath & "/csv")
        End If
        ' data2 and datameno2 bound the window used by leggi_aggiorna_visualizzazione_orari. A
        ' start at noon on the 10th gives datameno2 as noon on the 8th and data2 as noon on the
        ' 12th. The window is fixed at startup and not refreshed.
        data2 = Now
        data2 = data2.AddDays(2)
        datameno2 = Now
        datameno2 = datameno2.AddDays(-2)

        InitElfipaNew()
        LeggiSetUpNew()
        ControllaDBLucchetto()
        ControllaRisultatiDue()
        ControllaDoppiettoPC()
        ' idshootingok must be set before CheckIDShootingData, which adds the MySQL column only
        ' when the Access column exists.
        idshootingok = checkidshooting()
        CheckIDShootingData()
        ' The label is set here from ProductVersion. controlla_aggiornamenti, which also writes
        ' this label, is not called from this method.
        versione.Text = "Versione: " & System.Windows.Forms.Application.ProductVersion & " - DataBase: " & xDataBase
        LeggiWatchDog()
        ControllaEsistenzaTabellaPremi()

        leggi_cartucce()
        leggi_fucili()
        aggiorna_tipo_serie()
        resetta_controlli()
        ' The timers are enabled last, so their first ticks see the flags, the loaded lists and
        ' the tray setup already in place.
        oktemporizzatore = True
        NotifyIcon1.BalloonTipText = "GestGare Live Results"
        NotifyIcon1.Text = "Example Software"
        Me.ShowInTaskbar = False
        Me.WindowState = FormWindowState.Minimized
        NotifyIcon1.Visible = True
        temporizzatore.Enabled = True
        timerprogrammaiscrizioni.Enabled = True
        wd.Enabled = True
        timerfast.Enabled = True
        timerclassifiche.Enabled = True
        timerisrizioni.Enabled = True
    End Sub

    ''' <summary>
    ''' GareLucchetto starts True and becomes False only if reading programma_finegara throws. It
    ''' therefore tells whether that table can be read in the Access database. The Close after the
    ''' Try runs in both cases.
    ''' </summary>
    Private Sub ControllaDBLucchetto()
        Dim strconnect As String
        Dim strQuery As String
        strconnect = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        Dim data As Date = Now

        Dim oleDbConnection As New OleDbConnection(strconnect)
        GareLucchetto = True
        Try
            strQuery = "select TOP 1 * from programma_finegara"
            Dim ds As New DataSet
            Dim oledbAdapter As New OleDbDataAdapter
            Dim oledbcommand As New OleDbCommand
            oledbcommand.Connection = oleDbConnection
            oledbcommand.CommandType = CommandType.Text
            oledbcommand.CommandText = strQuery
            oledbAdapter.SelectCommand = oledbcommand
            oledbAdapter.Fill(ds, "programma")
        Catch ex As Exception
            GareLucchetto = False

        End Try
        oleDbConnection.Close()

    End Sub

    ''' <summary>
    ''' Same pattern as ControllaDBLucchetto. risultatidue stays True only when the risultati2 table
    ''' can be read.
    ''' </summary>
    Private Sub ControllaRisultatiDue()
        Dim strconnect As String
        Dim strQuery As String
        strconnect = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
        Dim data As Date = Now

        Dim oleDbConnection As New OleDbConnection(strconnect)
        risultatidue = True
        Try
            strQuery = "select TOP 1 * from risultati2"
            Dim ds As New DataSet
            Dim oledbAdapter As New OleDbDataAdapter
            Dim oledbcommand As New OleDbCommand
            oledbcommand.Connection = oleDbConnection
            oledbcommand.CommandType = CommandType.Text
            oledbcommand.CommandText = strQuery
            oledbAdapter.SelectCommand = oledbcommand
            oledbAdapter.Fill(ds, "programma")
        Catch ex As Exception
            risultatidue = False

        End Try
        oleDbConnection.Close()

    End Sub

    ''' <summary>
    ''' Adds DoppiettoPC to programma in the licence database when SHOW COLUMNS finds no match.
    ''' Unlike CheckIDShootingData, no flag gates it.
    ''' </summary>
    Private Sub ControllaDoppiettoPC()
        Dim connstring As String = "server=db.results.example;database=" & codicelicenza & ";user id=root;password=<PASSWORD>;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        Dim conn As MySqlConnection = New MySqlConnection(connstring)
        Try
            Dim query As String
            conn.Open()
            query = "SHOW COLUMNS FROM programma LIKE 'DoppiettoPC'"
            Dim adapter As New MySqlDataAdapter
            Dim table As DataTable = New DataTable
            adapter.SelectCommand = New MySqlCommand(query, conn)
            adapter.Fill(table)
            If table.Rows.Count = 0 Then
                query = "ALTER TABLE programma 
                ADD COLUMN DoppiettoPC INT NULL AFTER SerieMax"
                Dim tmpcmd As New MySqlCommand(query, conn)
                tmpcmd.ExecuteNonQuery()
            End If
            conn.Close()

        Catch ex As Exception
            If conn.State = ConnectionState.Open Then conn.Close()

        End Try
    End Sub


    ''' <summary>
    ''' Runs on every start. IF NOT EXISTS makes repeated runs leave an existing premi table and its
    ''' rows untouched. The five-column primary key rejects a second row with the same Anno, Gara,
    ''' CodiceGruppo, Progressivo and Reiscrizione.
    ''' </summary>
    Private Sub ControllaEsistenzaTabellaPremi()
        Dim connstring As String = "server=db.results.example;database=" & codicelicenza & ";user id=root;password=<PASSWORD>;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        Dim conn As MySqlConnection = New MySqlConnection(connstring)
        Try
            Dim query As String
            conn.Open()
            query = "CREATE TABLE IF NOT EXISTS premi (
                    Anno int(11) NOT NULL,
                    Gara int(11) NOT NULL,
                    CodiceGruppo int(11) NOT NULL,
                    Progressivo int(11) NOT NULL,
                    Reiscrizione int(11) NOT NULL,
                    PRIMARY KEY (Anno,Gara,CodiceGruppo,Progressivo,Reiscrizione)
                ) ENGINE=MyISAM DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_0900_ai_ci;"
            Dim tmpcmd As New MySqlCommand(query, conn)
            tmpcmd.ExecuteNonQuery()
            conn.Close()

        Catch ex As Exception
            If conn.State = ConnectionState.Open Then conn.Close()

        End Try
    End Sub

    ''' <summary>
    ''' Returns the first Orario of the matching BATTERIE rows, sorted ascending, as a string, or ""
    ''' when none match. On an exception it logs the error and returns Nothing, for example when
    ''' CDbl cannot convert gara.
    ''' </summary>
    Private Function leggi_orari_programma(ByVal anno As String, ByVal gara As String, ByVal giorno As String) As String
        Try
            Dim strconnect As String
            Dim strQuery As String
            strQuery = "SELECT Orario FROM BATTERIE WHERE ANNO=? AND GARA=? AND GIORNO=? ORDER BY ORARIO"
            strconnect = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
            Dim oleDbConnection As New OleDbConnection(strconnect)
            Dim oledbAdapter As OleDbDataAdapter
            Dim oledbcommand As OleDbCommand
            Dim ds As DataSet
            ds = New DataSet
            oledbAdapter = New OleDbDataAdapter
            oledbcommand = New OleDbCommand
            oledbcommand.Connection = oleDbConnection
            oledbcommand.CommandType = CommandType.Text
            oledbcommand.CommandText = strQuery
            ' The ? markers are positional, so the three AddWithValue calls must stay in the order
            ' anno, gara, giorno. If(x, "") turns a Nothing anno or giorno into an empty string.
            oledbcommand.Parameters.AddWithValue("@anno", If(anno, ""))
            oledbcommand.Parameters.AddWithValue("@gara", CDbl(gara))
            oledbcommand.Parameters.AddWithValue("@giorno", If(giorno, ""))
            oledbAdapter.SelectCommand = oledbcommand
            oledbAdapter.Fill(ds, "orario")
            If ds.Tables(0).Rows.Count > 0 Then
                Return ds.Tables(0).Rows(0)(0).ToString
            Else
                Return ""
            End If
        Catch ex As Exception
            ' The error row is added to elaborazioni first. scrivilogerrori then receives the
            ' texts of the last item, which is this row.
            Dim li As New ListViewItem
            li.Text = "Orari Programma"
            li.SubItems.Add(Now.ToString)
            li.SubItems.Add("Lettura orari programma")
            li.SubItems.Add("ERROR - " & ex.Message)
            elaborazioni.Items.Add(li)
            scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(3).Text)
        End Try

    End Function

    ''' <summary>
    ''' Copies the OrariOnLine flag of every Access programma row whose Data_Inizio lies within
    ''' datameno2 to data2 into visualizzaorari in the impostazioni database, keyed with
    ''' codicelicenza. It depends on Principale_Load having set both dates. Any exception ends the
    ''' loop silently, and rows already written stay written.
    ''' </summary>
    Public Function leggi_aggiorna_visualizzazione_orari()
        Try
            Dim connstring As String = "server=db.results.example;database=impostazioni;user id=root;password=<PASSWORD>;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
            Dim conn As MySqlConnection = New MySqlConnection(connstring)
            conn.Open()
            Dim query As String
            ' The query text is Jet SQL with # date literals. It runs on the Access connection
            ' below, while conn is used only for the inserts.
            query = "select Anno, Gara, OrariOnLine from programma where (Data_Inizio >=#" & prepara_data_now(datameno2) & "# and Data_Inizio <= #" & prepara_data_now(data2) & "#)"

            Dim strconnect As String
            strconnect = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
            Dim data As Date = Now

            Dim oleDbConnection As New OleDbConnection(strconnect)
            Dim ds As New DataSet
            Dim oledbAdapter As New OleDbDataAdapter
            Dim oledbcommand As New OleDbCommand
            oledbcommand.Connection = oleDbConnection
            oledbcommand.CommandType = CommandType.Text
            oledbcommand.CommandText = query
            oledbAdapter.SelectCommand = oledbcommand
            oledbAdapter.Fill(ds, "programma")

            For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                query = "insert into visualizzaorari values (@codice ,  @anno , @gara , @visualizza) "
                ' On an existing key only Visualizza is rewritten. Repeated runs therefore update
                ' the flag without adding rows.
                query = query + " ON DUPLICATE KEY UPDATE Visualizza = @visualizza"
                Dim dbCommand As New MySqlCommand(query, conn)
                dbCommand.Parameters.AddWithValue("@codice", codicelicenza)
                dbCommand.Parameters.AddWithValue("@anno", ds.Tables(0).Rows(i)(0).ToString.Trim)
                dbCommand.Parameters.AddWithValue("@gara", ds.Tables(0).Rows(i)(1).ToString)
                ' A null OrariOnLine gives "N", a value equal to 1 gives "S", and any other value,
                ' such as 0, gives "N".
                dbCommand.Parameters.AddWithValue("@visualizza", If(IsDBNull(ds.Tables(0).Rows(i)(2)), "N", If(ds.Tables(0).Rows(i)(2) = 1, "S", "N")))
                dbCommand.ExecuteNonQuery()
            Next

            conn.Close()
        Catch ex As Exception

        End Try
    End Function

End Class
