' Reads shooting results from the fixed-width text file C:\GestGare\elfipa.txt and writes them
' into the risultatiriga table of the MySQL database named by codicelicenza. Each reading routine
' walks up to 16 campo blocks of ten lines. For each block it looks up the competition programme
' and the battery in the Access database at xDataBase to work out the day and the six entrant
' slots. It then scores each slot's 25 characters and updates the matching result row.
' leggi_elfipa checks more fields before using them and keeps going after a failed update. Both
' call leggi_risultati_db only after every block succeeds, and any other error is shown in the
' elaborazioni list and passed to scrivilogerrori.
Imports System.Data.OleDb
Imports System.Text
Imports MySql.Data.MySqlClient
Imports System.Drawing.Printing
Imports System.IO
Imports System.Net.Mail
Imports System.Xml.Serialization
Imports System.Data.Common
Imports System.Runtime.InteropServices

Partial Public Class principale
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Takes the scores from columns 35 to 59 of each slot line. It calls DoEvents so the status
    ''' label repaints, and it logs each raw slice to elaborazioni. A bad previous-result field, a
    ''' short line or a failed update raises an error that ends the whole pass in the outer Catch,
    ''' so later slots and blocks are not written.
    ''' </summary>
    Private Sub leggi_acqbox()

        ' DoEvents lets the status label repaint before the blocking file and database work
        ' starts.
        elaborazione.Text = "Lettura elfipa.txt"
        Application.DoEvents()

        Dim connect As String
        ' Pooling is off, so every call opens a fresh MySQL connection; it is closed after the
        ' loop, or by the state check after the Try when an error interrupts the loop.
        connect = "server=db.example;database=" & codicelicenza & ";user id=root;password=YOUR_DB_PASSWORD;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        Dim con As New MySqlConnection(connect)

        Try
            ' The whole file is loaded with Encoding.Default before the connection opens, so a
            ' missing file goes straight to the Catch and no database work is done.
            Dim righe As String() = System.IO.File.ReadAllLines("C:\GestGare\elfipa.txt", Encoding.Default)
            con.Open()

            Dim AppCampo As Integer

            ' Each campo owns a block of ten lines: for campo 3, x is 20, the header line is at
            ' index 28 and the six slot lines are at indexes 21 to 26. An index past the end of
            ' the file raises an error that ends the pass.
            For AppCampo = 1 To 16

                Dim gara As Integer
                Dim appbatteria As Integer
                Dim sqltext As String

                ' Only a GloElfipaAbil value of 1 enables a campo; any other value skips its block
                ' entirely.
                If GloElfipaAbil(AppCampo) = 1 Then
                    Dim x = (AppCampo - 1) * 10
                    Dim riga1 As String
                    riga1 = righe(0 + x + 8)
                    ' Columns 19 to 22 of the header hold the battery number and columns 12 to 15
                    ' hold the gara number. Val yields 0 for text it cannot read, and a zero gara
                    ' skips the block.
                    appbatteria = Val(Mid$(riga1, 19, 4))
                    gara = Val(Mid$(riga1, 12, 4))
                    If Not gara = 0 Then
                        ' The current year is compared as a string with PROGRAMMA.ANNO, while the
                        ' gara number is inlined as a number.
                        sqltext = "SELECT * FROM PROGRAMMA WHERE ANNO='" & Now.Date.Year.ToString().Trim() & "' AND GARA=" & gara
                        Dim mdbConnectString As String ' This is the MDB connection string we use to connect to the database
                        Dim mdbConnection As OleDbConnection ' This is the actual MDB connection
                        Dim mdbDataSet As DataSet = New DataSet
                        Dim mdbDataAdapter As OleDbDataAdapter = New OleDbDataAdapter
                        Dim mdbCommand As OleDbCommand = New OleDbCommand
                        Dim AppSpecialita As String
                        Dim giorno As Integer

                        ' Connect to the database and fill a dataset with a table
                        mdbConnectString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
                        mdbConnection = New OleDbConnection(mdbConnectString)

                        elaborazione.Text = "Lettura programma"
                        Application.DoEvents()
                        mdbCommand.Connection = mdbConnection
                        mdbCommand.CommandType = System.Data.CommandType.Text
                        mdbCommand.CommandText = sqltext
                        mdbDataAdapter.SelectCommand = mdbCommand
                        ' Fill opens and closes the Access connection itself. This table must be
                        ' filled first so that it is Tables(0), which makes the battery lookup
                        ' below land in Tables(1).
                        mdbDataAdapter.Fill(mdbDataSet, "programma")
                        If mdbDataSet.Tables(0).Rows.Count > 0 Then
                            AppSpecialita = mdbDataSet.Tables(0).Rows(0)("Specialita")
                            ' giorno is the 1-based day of the competition: a Data_Inizio of
                            ' yesterday gives a DateDiff of 1 and so a giorno of 2, and a start of
                            ' today gives 1.
                            giorno = DateDiff(DateInterval.Day, mdbDataSet.Tables(0).Rows(0)("Data_Inizio"), Now) + 1
                            If mdbDataSet.Tables(0).Rows(0)("Tipo_Competizione") <> "" Then
                                Dim tipocompetizione_new As String = mdbDataSet.Tables(0).Rows(0)("Tipo_Competizione")
                            End If
                            ' A Gara_Scorrere of S forces day 1 whatever the start date, so the
                            ' battery is looked up on the first day.
                            If mdbDataSet.Tables(0).Rows(0)("Gara_Scorrere") <> "" Then
                                If mdbDataSet.Tables(0).Rows(0)("Gara_Scorrere") = "S" Then
                                    giorno = 1
                                End If
                            End If

                            ' The battery row is selected by year, gara, the derived day, this
                            ' campo and the battery number read from the header.
                            sqltext = "SELECT * FROM BATTERIE WHERE ANNO='" & Now.Date.Year.ToString().Trim() & "' AND GARA=" & gara
                            sqltext = sqltext & " AND GIORNO='" & giorno & "' AND CAMPO=" & AppCampo & " AND BATTERIA=" & appbatteria
                            mdbCommand.Connection = mdbConnection
                            mdbCommand.CommandType = System.Data.CommandType.Text
                            mdbCommand.CommandText = sqltext
                            mdbDataAdapter.SelectCommand = mdbCommand
                            ' Filling a second named table into the same DataSet reuses the
                            ' command and the adapter; only the first matching battery row is used
                            ' below.
                            mdbDataAdapter.Fill(mdbDataSet, "batterie")
                            If mdbDataSet.Tables(1).Rows.Count > 0 Then
                                Dim flagstato As Integer
                                elaborazione.Text = "Lettura piattelli"
                                Application.DoEvents()
                                flagstato = mdbDataSet.Tables(1).Rows(0)("flag_stato")
                                ' Each battery has six slots. Slot x1 reads the columns
                                ' Progressivo1 to Progressivo6 and Reiscrizione1 to Reiscrizione6,
                                ' where DBNull counts as 0, and it reads line x + x1 of the block.
                                For x1 = 1 To 6
                                    Dim Appprogressivo As Integer
                                    Dim appReiscrizione As Integer
                                    Appprogressivo = IIf(Not IsDBNull(mdbDataSet.Tables(1).Rows(0)("Progressivo" & x1)), mdbDataSet.Tables(1).Rows(0)("Progressivo" & x1), 0)
                                    appReiscrizione = IIf(Not IsDBNull(mdbDataSet.Tables(1).Rows(0)("Reiscrizione" & x1)), mdbDataSet.Tables(1).Rows(0)("Reiscrizione" & x1), 0)

                                    Dim riga As String
                                    riga = righe(0 + x + x1)

                                    ' The inner Mid caps the line at 66 characters, so this slice
                                    ' covers characters 35 to 59. A shorter line gives fewer than
                                    ' 25 characters, and Asc on the missing character then raises
                                    ' an error.
                                    Dim piattelli As String = Mid(Mid(riga, 1, 66), 35, 25)
                                    Dim piattelliW As String = ""
                                    Dim piattelliB As String = "" ' Added for TIRO A SEGNO so that they are not filled in Elfipa
                                    Dim appbuoniw As Integer = 0
                                    Dim appbuonib As Integer = 0 ' Added for TIRO A SEGNO so that they are not filled in Elfipa
                                    Dim appbuoni1 As String = ""
                                    Dim totale As Integer
                                    Dim tbNav As DataTable
                                    Dim risultatoprecedente As Long


                                    ' The raw slice is added to the elaborazioni list before
                                    ' scoring, one entry per slot.
                                    Dim listIni As ListViewItem = New ListViewItem()

                                    listIni.Text = "Elfipa"
                                    listIni.SubItems.Add(Now.ToString)
                                    listIni.SubItems.Add(piattelli)
                                    listIni.SubItems.Add("")
                                    elaborazioni.Items.Add(listIni)

                                    ' For specialita DT each character produces a pair of digits,
                                    ' so appbuoni1 ends up 50 characters long. Codes 156, 162, 163
                                    ' and 161 set the pair and the counters, and any other code
                                    ' leaves two spaces and counts nothing. For example, codes
                                    ' 156, 162 and 161 give 111000, with appbuoniw 3 and appbuonib
                                    ' 3.
                                    If AppSpecialita = "DT" Then
                                        For i As Integer = 1 To 25
                                            Dim ASC1 As Integer = Asc(Mid(piattelli, i, 1))
                                            Dim pw As String = " " ' per forza
                                            Dim pb As String = " " ' per forza
                                            If ASC1 = 156 Then
                                                pw = "1"           'TIRO IN PIU'
                                                pb = "1"
                                                appbuoniw = appbuoniw + 2

                                            End If
                                            'THROWS
                                            If ASC1 = 162 Then
                                                pw = "1"           'THROWS
                                                pb = "0"
                                                appbuoniw = appbuoniw + 1
                                                appbuonib = appbuonib + 1

                                            End If
                                            'BREAKS
                                            If ASC1 = 163 Then
                                                pw = "0"
                                                pb = "1"           'BREAKS
                                                appbuoniw = appbuoniw + 1
                                                appbuonib = appbuonib + 1

                                            End If
                                            If ASC1 = 161 Then
                                                pw = "0"
                                                pb = "0"
                                                appbuonib = appbuonib + 2

                                            End If
                                            piattelliW &= pw
                                            piattelliB &= pb
                                            appbuoni1 &= pw & pb
                                        Next i
                                    Else ' NOT TRAPPOLA DOUBLE  
                                        ' Other specialities produce one digit per character: code
                                        ' 159 writes 1 and adds to appbuoniw, code 160 writes 0
                                        ' and adds to appbuonib, and anything else writes a space.
                                        ' For example, 159, 160, 159 gives 101, with appbuoniw 2
                                        ' and appbuonib 1.
                                        piattelliW = ""
                                        For i As Integer = 1 To 25
                                            Dim ASC1 As Integer = Asc(Mid(piattelli, i, 1))
                                            Dim pp As String = " " ' per forza
                                            If ASC1 = 159 Then
                                                pp = "1"
                                                appbuoniw = appbuoniw + 1 ' Added for TIRO A SEGNO
                                            End If
                                            If ASC1 = 160 Then
                                                pp = "0"
                                                appbuonib = appbuonib + 1 ' Added for TIRO A SEGNO
                                            End If
                                            piattelliW &= pp
                                        Next
                                        appbuoni1 = piattelliW

                                    End If
                                        ' totale counts every scored character or pair: in the DT
                                        ' example appbuoniw 3 plus appbuonib 3 gives 6. It is
                                        ' stored as TotalePiattelli, while appbuoniw alone is
                                        ' stored as TotaleBuoni.
                                        totale = appbuoniw + appbuonib

                                        ' Columns 31 to 33 hold the previous result. CType raises
                                        ' an error on non-numeric text here, which ends the whole
                                        ' pass.
                                        risultatoprecedente = CType(Mid(riga, 31, 3), Long)

                                        ' The result header is found with the year and the gara
                                        ' inlined. Giorno, campo, batteria and serie are passed as
                                        ' parameters taken by position 2, 3, 4 and 6 from the
                                        ' BATTERIE row, with serie trimmed.
                                        sqltext = "Select progressivo From risultatitestata where Anno = " & Now.Date.Year.ToString() & " and Gara = " & gara.ToString() & " and Giorno = @giorno"
                                        sqltext += " and campo = @campo and Batteria = @batteria and Serie = @serie"

                                        Dim mysqlct As New MySqlDataAdapter
                                        mysqlct.SelectCommand = New MySqlCommand(sqltext, con)
                                        mysqlct.SelectCommand.Parameters.AddWithValue("@giorno", mdbDataSet.Tables(1).Rows(0)(2).ToString())
                                        mysqlct.SelectCommand.Parameters.AddWithValue("@campo", mdbDataSet.Tables(1).Rows(0)(3).ToString())
                                        mysqlct.SelectCommand.Parameters.AddWithValue("@batteria", mdbDataSet.Tables(1).Rows(0)(4).ToString())
                                        mysqlct.SelectCommand.Parameters.AddWithValue("@serie", mdbDataSet.Tables(1).Rows(0)(6).trim())
                                        tbNav = New DataTable()
                                        mysqlct.Fill(tbNav)
                                        ' If there is no header, nothing is written for this slot;
                                        ' otherwise only the first header row's progressivo is
                                        ' used.
                                        If tbNav.Rows.Count > 0 Then
                                            Dim progressivo As Long = tbNav.Rows(0)(0)
                                            ' The update targets the row under this header whose
                                            ' ProgressivoIscr, Reiscrizione and Posizione match
                                            ' the slot. If no row matches, the statement simply
                                            ' changes nothing.
                                            sqltext = "update risultatiriga set Piattelli ='" & appbuoni1 & "', TotaleBuoni = " & appbuoniw.ToString() & " , RisultatoPrecedente = " & risultatoprecedente.ToString() & " , "
                                            sqltext += "TotalePiattelli = " & totale.ToString() & " where Progressivo = " & progressivo.ToString() & " and ProgressivoIscr = " & Appprogressivo.ToString() & " and Reiscrizione = " & appReiscrizione.ToString() & " and Posizione = " & x1.ToString()
                                            Dim command As MySqlCommand = New MySqlCommand(sqltext, con)
                                            command.ExecuteNonQuery()
                                        End If
                                Next
                            End If

                            mdbConnection.Close()

                        End If
                    End If
                End If
            Next

            ' The database connection is closed before leggi_risultati_db runs, and that call is
            ' reached only when every enabled block was processed without an error.
            con.Close()

            leggi_risultati_db()

        Catch ex As Exception
            ' Any error in the pass lands here. It is added to elaborazioni, then the four texts
            ' of that just-added entry are read back and handed to scrivilogerrori.
            Dim listIni As ListViewItem = New ListViewItem()

            listIni.Text = "Elfipa"
            listIni.SubItems.Add(Now.ToString)
            listIni.SubItems.Add("Lettura risultati da elfipa")
            listIni.SubItems.Add("ERROR - " & ex.Message)
            elaborazioni.Items.Add(listIni)
            scrivilogerrori(elaborazioni.Items(elaborazioni.Items.Count - 1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(1).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(2).Text, elaborazioni.Items(elaborazioni.Items.Count - 1).SubItems(3).Text)
        End Try


        ' This runs after the Try in every case and closes the connection when an error left it
        ' open.
        If con.State = ConnectionState.Open Then
            con.Close()
        End If

    End Sub

    ''' <summary>
    ''' Follows the same flow as leggi_acqbox but takes the 25 characters starting at column 102 of
    ''' each slot line. It checks the header and previous-result fields with IsNumeric and never
    ''' calls DoEvents. A failed update is trapped, so the remaining slots and blocks still run.
    ''' </summary>
    Private Sub leggi_elfipa()

        ' Without DoEvents the status texts set in this routine are not repainted until the
        ' message loop runs again.
        elaborazione.Text = "Lettura elfipa.txt"

        Dim connect As String
        connect = "server=db.example;database=" & codicelicenza & ";user id=root;password=YOUR_DB_PASSWORD;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        Dim con As New MySqlConnection(connect)


        Try

            Dim righe As String() = System.IO.File.ReadAllLines("C:\GestGare\elfipa.txt", Encoding.Default)
            ' Visual Basic names are not case-sensitive, so the x assigned from the header below
            ' is this same variable and is later used as the battery number.
            Dim X As Integer

            'Apri connessione al database
            con.Open()

            ' AppCampo is declared by the For itself. The blocks are laid out as in leggi_acqbox:
            ' ten lines per campo, with the header at index y + 8.
            For AppCampo = 1 To 16
                If gloelfipaabil(AppCampo) = 1 Then
                    Dim y = (AppCampo - 1) * 10
                    Dim riga1 As String
                    riga1 = righe(0 + y + 8)

                    ' IsNumeric rejects mixed text such as 1A, which Val alone would read as 1. A
                    ' rejected field stays 0, and a zero gara skips the block instead of failing.
                    x = 0
                    If IsNumeric(Mid$(riga1, 19, 4)) Then
                        x = Val(Mid$(riga1, 19, 4))
                    End If

                    Dim gara As Integer = 0
                    If IsNumeric(Mid$(riga1, 12, 4)) Then
                        gara = Val(Mid$(riga1, 12, 4))
                    End If

                    If gara <> 0 Then
                        Dim mdbConnectString As String ' This is the MDB connection string we use to connect to the database
                        Dim mdbConnection As OleDbConnection ' This is the actual MDB connection
                        Dim mdbDataSet As DataSet = New DataSet
                        Dim mdbDataAdapter As OleDbDataAdapter = New OleDbDataAdapter
                        Dim mdbCommand As OleDbCommand = New OleDbCommand
                        Dim sqltext As String
                        Dim AppSpecialita As String
                        Dim giorno As Integer
                        sqltext = "SELECT * FROM PROGRAMMA WHERE ANNO='" & Now.Date.Year.ToString().Trim() & "' AND GARA=" & gara

                        ' Connect to the database and fill a dataset with a table
                        mdbConnectString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xDataBase
                        mdbConnection = New OleDbConnection(mdbConnectString)

                        ' giorno stays 0 unless a PROGRAMMA row is found, and in that case no
                        ' battery lookup happens.
                        giorno = 0
                        elaborazione.Text = "Lettura programma"
                        mdbCommand.Connection = mdbConnection
                        mdbCommand.CommandType = System.Data.CommandType.Text
                        mdbCommand.CommandText = sqltext
                        mdbDataAdapter.SelectCommand = mdbCommand
                        mdbDataAdapter.Fill(mdbDataSet, "programma")
                        If mdbDataSet.Tables(0).Rows.Count > 0 Then
                            AppSpecialita = mdbDataSet.Tables(0).Rows(0)("Specialita")
                            ' This derives the 1-based day from Data_Inizio, and a Gara_Scorrere
                            ' of S below overrides it with 1.
                            giorno = DateDiff(DateInterval.Day, mdbDataSet.Tables(0).Rows(0)("Data_Inizio"), Now) + 1
                            If mdbDataSet.Tables(0).Rows(0)("Tipo_Competizione") <> "" Then
                                Dim tipocompetizione_new As String = mdbDataSet.Tables(0).Rows(0)("Tipo_Competizione")
                            End If
                            If mdbDataSet.Tables(0).Rows(0)("Gara_Scorrere") <> "" Then
                                If mdbDataSet.Tables(0).Rows(0)("Gara_Scorrere") = "S" Then
                                    giorno = 1
                                End If
                            End If

                            sqltext = "SELECT * FROM BATTERIE WHERE ANNO='" & Now.Date.Year.ToString().Trim() & "' AND GARA=" & gara
                            ' The battery is matched on the number parsed from the header into x.
                            sqltext = sqltext & " AND GIORNO='" & giorno & "' AND CAMPO=" & AppCampo & " AND BATTERIA=" & x
                            mdbCommand.Connection = mdbConnection
                            mdbCommand.CommandType = System.Data.CommandType.Text
                            mdbCommand.CommandText = sqltext
                            mdbDataAdapter.SelectCommand = mdbCommand
                            mdbDataAdapter.Fill(mdbDataSet, "batterie")
                            ' Only the first battery row is read; with no row, the block writes
                            ' nothing.
                            If mdbDataSet.Tables(1).Rows.Count > 0 Then
                                Dim flagstato As Integer
                                elaborazione.Text = "Lettura piattelli"
                                flagstato = mdbDataSet.Tables(1).Rows(0)("flag_stato")

                                For x1 = 1 To 6
                                    Dim Appprogressivo As Integer
                                    Dim appReiscrizione As Integer
                                    ' A DBNull slot entry becomes 0 and is used in the update's
                                    ' match.
                                    Appprogressivo = IIf(Not IsDBNull(mdbDataSet.Tables(1).Rows(0)("Progressivo" & x1)), mdbDataSet.Tables(1).Rows(0)("Progressivo" & x1), 0)
                                    appReiscrizione = IIf(Not IsDBNull(mdbDataSet.Tables(1).Rows(0)("Reiscrizione" & x1)), mdbDataSet.Tables(1).Rows(0)("Reiscrizione" & x1), 0)

                                    Dim riga As String
                                    riga = righe(0 + y + x1)


                                    ' Either branch takes the 25 characters starting at column
                                    ' 102. A line too short for that makes Asc raise an error
                                    ' below, which the outer Catch handles and which ends the
                                    ' pass.
                                    Dim piattelli As String = ""
                                    If GloSourceLive = "A" Then
                                        piattelli = Mid(riga, 102, 25)
                                    Else
                                        piattelli = Mid(riga, 102, 25)
                                    End If

                                    Dim piattelliW As String = ""
                                    Dim piattelliB As String = "" ' Added for TIRO A SEGNO so that they are not filled in Elfipa
                                    Dim appbuoniw As Integer = 0
                                    Dim appbuonib As Integer = 0 ' Added for TIRO A SEGNO so that they are not filled in Elfipa
                                    Dim appbuoni1 As String = ""
                                    Dim totale As Integer
                                    Dim tbNav As DataTable
                                    Dim risultatoprecedente As Long = 0



                                    ' The scoring is the same as in leggi_acqbox: a digit pair per
                                    ' character for DT, and a single digit per character
                                    ' otherwise.
                                    If AppSpecialita = "DT" Then
                                        For i As Integer = 1 To 25
                                            Dim ASC1 As Integer = Asc(Mid(piattelli, i, 1))
                                            Dim pw As String = " " ' per forza
                                            Dim pb As String = " " ' per forza
                                            If ASC1 = 156 Then
                                                pw = "1"           'TIRO IN PIU'
                                                pb = "1"
                                                appbuoniw = appbuoniw + 2

                                            End If
                                            'THROWS
                                            If ASC1 = 162 Then
                                                pw = "1"           'THROWS
                                                pb = "0"
                                                appbuoniw = appbuoniw + 1
                                                appbuonib = appbuonib + 1

                                            End If
                                            'BREAKS
                                            If ASC1 = 163 Then
                                                pw = "0"
                                                pb = "1"           'BREAKS
                                                appbuoniw = appbuoniw + 1
                                                appbuonib = appbuonib + 1

                                            End If

                                            If ASC1 = 161 Then
                                                pw = "0"
                                                pb = "0"
                                                appbuonib = appbuonib + 2

                                            End If
                                            piattelliW &= pw
                                            piattelliB &= pb
                                            appbuoni1 &= pw & pb

                                        Next
                                    Else
                                        piattelliW = ""
                                        For i1 As Integer = 1 To 25
                                            Dim ASC1 As Integer = Asc(Mid(piattelli, i1, 1))
                                            Dim pp As String = " " ' per forza
                                            If ASC1 = 159 Then
                                                pp = "1"
                                                appbuoniw = appbuoniw + 1 ' Added for TIRO A SEGNO
                                            End If
                                            If ASC1 = 160 Then
                                                pp = "0"
                                                appbuonib = appbuonib + 1 ' Added for TIRO A SEGNO
                                            End If
                                            piattelliW &= pp
                                        Next
                                        appbuoni1 = piattelliW
                                    End If

                                    totale = appbuoniw + appbuonib

                                    ' Unlike leggi_acqbox, a non-numeric previous result is stored
                                    ' as 0 rather than ending the pass.
                                    If IsNumeric(Mid(riga, 31, 3)) Then
                                        risultatoprecedente = CType(Mid(riga, 31, 3), Long)
                                    Else
                                        risultatoprecedente = 0
                                    End If

                                    ' The header lookup is the same as in leggi_acqbox, by year,
                                    ' gara and four BATTERIE fields taken by position.
                                    sqltext = "Select progressivo From risultatitestata where Anno = " & Now.Date.Year.ToString() & " and Gara = " & gara.ToString() & " and Giorno = @giorno"
                                    sqltext += " and campo = @campo and Batteria = @batteria and Serie = @serie"

                                    Dim mysqlct As New MySqlDataAdapter
                                    mysqlct.SelectCommand = New MySqlCommand(sqltext, con)
                                    mysqlct.SelectCommand.Parameters.AddWithValue("@giorno", mdbDataSet.Tables(1).Rows(0)(2).ToString())
                                    mysqlct.SelectCommand.Parameters.AddWithValue("@campo", mdbDataSet.Tables(1).Rows(0)(3).ToString())
                                    mysqlct.SelectCommand.Parameters.AddWithValue("@batteria", mdbDataSet.Tables(1).Rows(0)(4).ToString())
                                    mysqlct.SelectCommand.Parameters.AddWithValue("@serie", mdbDataSet.Tables(1).Rows(0)(6).trim())
                                    tbNav = New DataTable()
                                    mysqlct.Fill(tbNav)
                                    If tbNav.Rows.Count > 0 Then
                                        Dim progressivo As Long

                                        progressivo = tbNav.Rows(0)(0)
                                        sqltext = "update risultatiriga set Piattelli ='" & appbuoni1 & "', TotaleBuoni = " & appbuoniw.ToString() & " , RisultatoPrecedente = " & risultatoprecedente.ToString() & " , "
                                        ' The extra flagstato <> 2 condition leaves result rows in
                                        ' that state unchanged.
                                        sqltext += "TotalePiattelli = " & totale.ToString() & " where Progressivo = " & progressivo.ToString() & " and ProgressivoIscr = " & Appprogressivo.ToString() & " and Reiscrizione = " & appReiscrizione.ToString() & " and Posizione = " & x1.ToString() & " and flagstato <> 2"
                                        Dim command As MySqlCommand = New MySqlCommand(sqltext, con)
                                        ' A failed update is logged through scrivilogerrori and
                                        ' the loop moves on to the next slot; the error is not
                                        ' added to elaborazioni.
                                        Try
                                            command.ExecuteNonQuery()
                                        Catch ex As Exception
                                            scrivilogerrori("Elfipa", Now.ToString(), "errore SQL update risultati riga", "ERROR - " & ex.Message)
                                        End Try
                                    End If
                                Next

                            End If

                            mdbConnection.Close()
                        End If

                    End If
                End If

            Next

            'Chiudi connessione al database
            con.Close()

            ' This is reached only when no error escaped the loop.
            leggi_risultati_db()

        Catch ex As Exception
            ' Unlike leggi_acqbox, the log call here gets its four texts directly rather than
            ' reading them back from the list entry.
            Dim listIni As ListViewItem = New ListViewItem()

            listIni.Text = "Elfipa"
            listIni.SubItems.Add(Now.ToString)
            listIni.SubItems.Add("Lettura risultati da elfipa")
            listIni.SubItems.Add("ERROR - " & ex.Message)
            elaborazioni.Items.Add(listIni)
            scrivilogerrori("Elfipa", Now.ToString(), "Lettura risultati da elfipa", "ERROR - " & ex.Message)
        End Try

        ' This closes the connection when an error left it open.
        If con.State = ConnectionState.Open Then
            con.Close()
        End If
    End Sub

    ''' <summary>
    ''' Appends one line to LogElfipa.txt in the LogElfipa folder under the application folder,
    ''' prefixed with the current time in day/month/year 12-hour form with AM/PM. StreamWriter does
    ''' not create folders, so the LogElfipa folder must already exist. The method is Shared, so it
    ''' needs no form instance.
    ''' </summary>
    Public Shared Sub WriteToFile(ByVal text As String)
        Dim path As String = Application.StartupPath() + "/LogElfipa/LogElfipa.txt"
        Using writer As New StreamWriter(path, True)
            writer.WriteLine(Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt") & " - " & text)
            writer.Close()
        End Using
    End Sub
End Class
