Imports System.IO
Imports MySql.Data.MySqlClient
Imports iText.Kernel.Pdf
Imports iText.Layout
Imports iText.Layout.Element
Imports iText.Layout.Properties
Imports iText.Kernel.Geom
Imports iText.Kernel.Font
Imports iText.Kernel.Colors
Imports iText.IO.Image
Imports System.Drawing.Imaging
Imports System.Net


Partial Public Class principale
    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Builds one landscape PDF shooting order for each competition day of each programme entry in
    ''' the date window, uploads it by FTP and records its file name in a MySQL history table. For
    ''' each event and day it finds the day's first serie and uses that serie's distinct campi to
    ''' shape an in-memory grid, dt2. The grid has an Orario column plus five columns per campo,
    ''' with six rows per time slot, and is filled from batterie positions and iscrizioni lookups.
    ''' The PDF pass then prints up to five campi per page group. Upload errors are listed in
    ''' elaborazioni and the loop goes on; other errors are logged through scrivilogerrori and end
    ''' the run.
    ''' </summary>
    Private Sub odt_pdf()
        Dim connStringAccess As String
        Dim datafrom, datato As DateTime
        ' Jet OLEDB reads the Access file named by xDataBase; the connection is never opened here,
        ' because DataAdapter.Fill opens a closed connection and closes it again after each call.
        connStringAccess = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + xDataBase
        Dim connAccess As New OleDb.OleDbConnection(connStringAccess)
        Dim sqlAccess As String
        Dim datar As DateTime = Now
        Try

            Dim ds3 As New DataSet
            Dim da3 As New OleDb.OleDbDataAdapter
            Dim cmd3 As New OleDb.OleDbCommand
            sqlAccess = "Select Anno, Gara, Denominazione1, Nome_Societa,tabspecialita.descrizione, data_inizio, data_fine "
            sqlAccess &= "from Programma, tabspecialita  "
            ' Only entries whose Gara_scorrere is "N" (Chr(34) gives the double quotes) and whose
            ' Data_Inizio lies between datameno2 and data2 are taken; the dates are formatted by
            ' prepara_data_now and wrapped in # as Jet date literals.
            sqlAccess &= "where Gara_scorrere = " + Chr(34) + "N" + Chr(34) + " and tabspecialita.codice = programma.specialita and (programma.Data_Inizio >=#" & prepara_data_now(datameno2) & "# and programma.Data_Inizio <= #" & prepara_data_now(data2) & "#)"


            cmd3.Connection = connAccess
            cmd3.CommandType = CommandType.Text
            cmd3.CommandText = sqlAccess
            da3.SelectCommand = cmd3
            ' Table 0 of ds3 keeps the event list for the whole run; every later query adds or
            ' reuses further named tables in the same DataSet.
            da3.Fill(ds3, "programma")

            If ds3.Tables(0).Rows.Count > 0 Then
                Dim i As Integer

                For i = 0 To ds3.Tables(0).Rows.Count - 1
                    ' Column positions follow the select list: 0 Anno, 1 Gara, 2 Denominazione1, 3
                    ' Nome_Societa, 4 descrizione, 5 data_inizio, 6 data_fine.
                    Dim nomesocieta As String = ds3.Tables(0).Rows(i)(3)
                    Dim nomeevento As String = ds3.Tables(0).Rows(i)(2)
                    Dim specialita As String = ds3.Tables(0).Rows(i)(4)
                    datafrom = ds3.Tables(0).Rows(i)(5)
                    datato = ds3.Tables(0).Rows(i)(6)
                    Dim row2 As DataRow
                    Dim dt2 As New DataTable
                    ' Days are counted inclusively, so an event from the 10th to the 12th gives
                    ' DateDiff 2, plus 1, and j runs through 1, 2 and 3; j is the giorno used in
                    ' every query below.
                    For j As Long = 1 To DateDiff(DateInterval.Day, datafrom, datato) + 1

                        ' TOP 1 with order by serie gives the lowest serie scheduled for that day.
                        sqlAccess = "Select top 1 serie from batterie where anno = ? and Gara = ? and giorno = ?  "
                        sqlAccess &= " order by serie"

                        cmd3.Connection = connAccess
                        cmd3.CommandType = CommandType.Text
                        cmd3.CommandText = sqlAccess
                        ' OleDb binds ? placeholders by position, not by name, so the AddWithValue
                        ' calls must stay in the same order as the placeholders.
                        cmd3.Parameters.Clear()
                        cmd3.Parameters.AddWithValue("anno", ds3.Tables(0).Rows(i)(0).ToString)
                        cmd3.Parameters.AddWithValue("gara", ds3.Tables(0).Rows(i)(1))
                        cmd3.Parameters.AddWithValue("giorno", j.ToString)
                        da3.SelectCommand = cmd3
                        ' A table with this name may be left over from an earlier event; emptying
                        ' its rows and columns makes Fill rebuild it rather than add rows to old
                        ' data.
                        If ds3.Tables("seriemax" + j.ToString) IsNot Nothing Then
                            ds3.Tables("seriemax" + j.ToString).Rows.Clear()
                            ds3.Tables("seriemax" + j.ToString).Columns.Clear()
                        End If
                        da3.Fill(ds3, "seriemax" + j.ToString)

                        ' If the day has no batterie, serie1 stays empty and the campi, orario and
                        ' batteria queries below run with an empty serie.
                        Dim serie1 As String = ""
                        If ds3.Tables("seriemax" & j.ToString).Rows.Count > 0 Then
                            serie1 = ds3.Tables("seriemax" & j.ToString).Rows(0)(0).ToString.Trim


                            'Creazione Elenco PDF Ordine di Tiro da mettere sul FTP GestGare Live e da linkare 

                        End If

                        ' The campi that shape the grid come from the chosen serie only; this
                        ' query does not filter by giorno.
                        sqlAccess = "select distinct(campo) from batterie where anno = ? and Gara = ? and serie = ?    order by campo"

                        cmd3.Connection = connAccess
                        cmd3.CommandType = CommandType.Text
                        cmd3.CommandText = sqlAccess
                        cmd3.Parameters.Clear()
                        cmd3.Parameters.AddWithValue("anno", ds3.Tables(0).Rows(i)(0).ToString)
                        cmd3.Parameters.AddWithValue("gara", ds3.Tables(0).Rows(i)(1))
                        cmd3.Parameters.AddWithValue("serie", serie1)
                        da3.SelectCommand = cmd3
                        If ds3.Tables("campi" + j.ToString) IsNot Nothing Then
                            ds3.Tables("campi" + j.ToString).Rows.Clear()
                            ds3.Tables("campi" + j.ToString).Columns.Clear()
                        End If
                        da3.Fill(ds3, "campi" + j.ToString)

                        Dim k2 As Long
                        ' From the second day on, the grid is cleared and rebuilt from that day's
                        ' campi, because the set of campi can change between days.
                        If j > 1 Then
                            dt2.Rows.Clear()
                            dt2.Columns.Clear()
                            dt2.Columns.Add("Orario")
                            For k As Integer = 0 To ds3.Tables("campi" + j.ToString).Rows.Count - 1
                                ' Each campo adds five columns in a fixed order: Campo, Tiratore,
                                ' Pettorale, CatQual, Serie. With campi in order position p, Campo
                                ' sits at column 1+(p-1)*5, so for three campi the grid has 16
                                ' columns and the Serie of the second campo is column 10.
                                dt2.Columns.Add("Campo " + ds3.Tables("campi" + j.ToString).Rows(k)(0).ToString)
                                dt2.Columns.Add("Tiratore " + ds3.Tables("campi" + j.ToString).Rows(k)(0).ToString)
                                dt2.Columns.Add("Pettorale " + ds3.Tables("campi" + j.ToString).Rows(k)(0).ToString)
                                dt2.Columns.Add("CatQual " + ds3.Tables("campi" + j.ToString).Rows(k)(0).ToString)
                                dt2.Columns.Add("Serie " + ds3.Tables("campi" + j.ToString).Rows(k)(0).ToString)
                            Next
                        Else
                            ' dt2 is declared with New inside the event loop, so each event starts
                            ' from a new table; for day 1 the columns are then added as on the
                            ' other days.
                            If i > 0 Then
                                dt2.Rows.Clear()
                                dt2.Columns.Clear()
                            End If
                            dt2.Columns.Add("Orario")
                            For k As Integer = 0 To ds3.Tables("campi" + j.ToString).Rows.Count - 1
                                dt2.Columns.Add("Campo " + ds3.Tables("campi" + j.ToString).Rows(k)(0).ToString)
                                dt2.Columns.Add("Tiratore " + ds3.Tables("campi" + j.ToString).Rows(k)(0).ToString)
                                dt2.Columns.Add("Pettorale " + ds3.Tables("campi" + j.ToString).Rows(k)(0).ToString)
                                dt2.Columns.Add("CatQual " + ds3.Tables("campi" + j.ToString).Rows(k)(0).ToString)
                                dt2.Columns.Add("Serie " + ds3.Tables("campi" + j.ToString).Rows(k)(0).ToString)
                            Next

                            'creazione Elenco Pdf Ordine di tiro delle varie batterie
                        End If
                        ' Only the distinct time slots of the day's chosen serie become rows in
                        ' the grid.
                        sqlAccess = "Select distinct(orario) from batterie where anno = ? and Gara = ? and giorno = ? and serie = ? "
                        sqlAccess &= " order by orario"

                        cmd3.Connection = connAccess
                        cmd3.CommandType = CommandType.Text
                        cmd3.CommandText = sqlAccess
                        cmd3.Parameters.Clear()
                        cmd3.Parameters.AddWithValue("anno", ds3.Tables(0).Rows(i)(0).ToString)
                        cmd3.Parameters.AddWithValue("gara", ds3.Tables(0).Rows(i)(1))
                        cmd3.Parameters.AddWithValue("giorno", j.ToString)
                        cmd3.Parameters.AddWithValue("serie", serie1)
                        da3.SelectCommand = cmd3
                        If ds3.Tables("orario" + j.ToString) IsNot Nothing Then
                            ds3.Tables("orario" + j.ToString).Rows.Clear()
                            ds3.Tables("orario" + j.ToString).Columns.Clear()
                        End If
                        da3.Fill(ds3, "orario" + j.ToString)
                        For k As Integer = 0 To ds3.Tables("orario" + j.ToString).Rows.Count - 1
                            ' Each time slot gets six consecutive grid rows, one per position
                            ' (Serie1 to Serie6, Progressivo1 to Progressivo6) of a batteria; only
                            ' the Orario cell is set here.
                            For h As Integer = 1 To 6
                                row2 = dt2.Rows.Add()
                                row2(0) = ds3.Tables("orario" + j.ToString).Rows(k)(0).ToString
                            Next

                        Next

                        ' Sorting by Orario and then campo lets the search below move forward
                        ' through the grid, since later batterie never belong to an earlier time
                        ' slot.
                        sqlAccess = "select * from batterie where anno = ? and Gara = ? and giorno = ? and serie = ?  "
                        sqlAccess &= " order by Orario, campo"

                        cmd3.Connection = connAccess
                        cmd3.CommandType = CommandType.Text
                        cmd3.CommandText = sqlAccess
                        cmd3.Parameters.Clear()
                        cmd3.Parameters.AddWithValue("anno", ds3.Tables(0).Rows(i)(0).ToString)
                        cmd3.Parameters.AddWithValue("gara", ds3.Tables(0).Rows(i)(1))
                        cmd3.Parameters.AddWithValue("giorno", j.ToString)
                        cmd3.Parameters.AddWithValue("serie", serie1)
                        da3.SelectCommand = cmd3
                        If ds3.Tables("batteria" + j.ToString) IsNot Nothing Then
                            ds3.Tables("batteria" + j.ToString).Rows.Clear()
                            ds3.Tables("batteria" + j.ToString).Columns.Clear()
                        End If
                        da3.Fill(ds3, "batteria" + j.ToString)
                        ' k2 remembers where the last matching time block began, so each search
                        ' starts there instead of at row 0.
                        k2 = 0
                        For k = 0 To ds3.Tables("batteria" + j.ToString).Rows.Count - 1
                            ' The count shown uses the zero-based k; DoEvents lets the form
                            ' repaint and respond during the long loop.
                            elaborazione.Text = "PDF: Elaborazione Batteria n. " & k.ToString + " di " & ds3.Tables("batteria" + j.ToString).Rows.Count.ToString
                            Application.DoEvents()
                            For k1 = k2 To dt2.Rows.Count - 1
                                ' The first grid row whose Orario equals column 7 of the batteria
                                ' row marks the start of that time slot's six-row block.
                                If dt2.Rows(k1)(0) = ds3.Tables("batteria" + j.ToString).Rows(k)(7) Then

                                    For ii As Integer = 1 To 6

                                        ' Column 3 of the batteria row is the campo value; it
                                        ' picks which group of five columns this batteria fills.
                                        dt2.Rows(k1 + ii - 1)("Campo " + ds3.Tables("batteria" + j.ToString).Rows(k)(3).ToString.Trim) = ds3.Tables("batteria" + j.ToString).Rows(k)(3).ToString.Trim

                                        ' A position whose Serie value is "0" or blank has no
                                        ' shooter, so the Tiratore and Campo cells of that row are
                                        ' blanked instead of looked up.
                                        If ds3.Tables("batteria" + j.ToString).Rows(k)("Serie" + ii.ToString).ToString.Trim <> "0" And ds3.Tables("batteria" + j.ToString).Rows(k)("Serie" + ii.ToString).ToString.Trim <> "" Then

                                            ' The pettorale column name depends on the day, so day
                                            ' 2 reads pettorale2; the shooter is identified by
                                            ' Progressivo and Reiscrizione taken from the same
                                            ' numbered position.
                                            sqlAccess = "select cognome_nome, pettorale" & j.ToString & " , Categoria, Qualifica from iscrizioni where anno = ? and Gara = ? and Progressivo = ? and Reiscrizione = ?"

                                            cmd3.Connection = connAccess
                                            cmd3.CommandType = CommandType.Text
                                            cmd3.CommandText = sqlAccess
                                            cmd3.Parameters.Clear()
                                            cmd3.Parameters.AddWithValue("anno", ds3.Tables(0).Rows(i)(0).ToString)
                                            cmd3.Parameters.AddWithValue("gara", ds3.Tables(0).Rows(i)(1))
                                            cmd3.Parameters.AddWithValue("progressivo", ds3.Tables("batteria" + j.ToString).Rows(k)("Progressivo" + ii.ToString))
                                            cmd3.Parameters.AddWithValue("reiscrizione", ds3.Tables("batteria" + j.ToString).Rows(k)("Reiscrizione" + ii.ToString).ToString)
                                            da3.SelectCommand = cmd3
                                            ' Each lookup gets a table name built from day, grid
                                            ' row, position and campo; if a table with that name
                                            ' already exists, it is emptied before the refill.
                                            If ds3.Tables("tiratore " & j.ToString + k1.ToString + " " + ii.ToString + " " + ds3.Tables("batteria" + j.ToString).Rows(k)(3).ToString.Trim) IsNot Nothing Then
                                                ds3.Tables("tiratore " & j.ToString + k1.ToString + " " + ii.ToString + " " + ds3.Tables("batteria" + j.ToString).Rows(k)(3).ToString.Trim).Rows.Clear()
                                                ds3.Tables("tiratore " & j.ToString + k1.ToString + " " + ii.ToString + " " + ds3.Tables("batteria" + j.ToString).Rows(k)(3).ToString.Trim).Columns.Clear()
                                            End If
                                            da3.Fill(ds3, "tiratore " & j.ToString + k1.ToString + " " + ii.ToString + " " + ds3.Tables("batteria" + j.ToString).Rows(k)(3).ToString.Trim)
                                            If ds3.Tables("tiratore " & j.ToString + k1.ToString + " " + ii.ToString + " " + ds3.Tables("batteria" + j.ToString).Rows(k)(3).ToString.Trim).Rows.Count > 0 Then
                                                ' Nothing is written when no entry matches, so those
                                                ' cells keep whatever the row already held.
                                                dt2.Rows(k1 + ii - 1)("Tiratore " + ds3.Tables("batteria" + j.ToString).Rows(k)(3).ToString.Trim) = ds3.Tables("tiratore " & j.ToString + k1.ToString + " " + ii.ToString + " " + ds3.Tables("batteria" + j.ToString).Rows(k)(3).ToString.Trim).Rows(0)(0).ToString.Trim
                                                dt2.Rows(k1 + ii - 1)("Pettorale " + ds3.Tables("batteria" + j.ToString).Rows(k)(3).ToString.Trim) = ds3.Tables("tiratore " & j.ToString + k1.ToString + " " + ii.ToString + " " + ds3.Tables("batteria" + j.ToString).Rows(k)(3).ToString.Trim).Rows(0)(1).ToString.Trim
                                                ' CatQual joins Categoria and Qualifica with a dash,
                                                ' and leaves out the Qualifica when it is "SSS"; for
                                                ' example, Categoria "A" and Qualifica "B" give
                                                ' "A-B".
                                                dt2.Rows(k1 + ii - 1)("CatQual " + ds3.Tables("batteria" + j.ToString).Rows(k)(3).ToString.Trim) = ds3.Tables("tiratore " & j.ToString + k1.ToString + " " + ii.ToString + " " + ds3.Tables("batteria" + j.ToString).Rows(k)(3).ToString.Trim).Rows(0)(2).ToString.Trim + IIf(ds3.Tables("tiratore " & j.ToString + k1.ToString + " " + ii.ToString + " " + ds3.Tables("batteria" + j.ToString).Rows(k)(3).ToString.Trim).Rows(0)(3).ToString.Trim <> "SSS", "-" + ds3.Tables("tiratore " & j.ToString + k1.ToString + " " + ii.ToString + " " + ds3.Tables("batteria" + j.ToString).Rows(k)(3).ToString.Trim).Rows(0)(3).ToString.Trim, "")
                                                dt2.Rows(k1 + ii - 1)("Serie " + ds3.Tables("batteria" + j.ToString).Rows(k)(3).ToString.Trim) = ds3.Tables("batteria" + j.ToString).Rows(k)("Serie" + ii.ToString)
                                            End If
                                            ds3.Tables("tiratore " & j.ToString + k1.ToString + " " + ii.ToString + " " + ds3.Tables("batteria" + j.ToString).Rows(k)(3).ToString.Trim).Dispose()

                                        Else
                                            dt2.Rows(k1 + ii - 1)("Tiratore " + ds3.Tables("batteria" + j.ToString).Rows(k)(3).ToString.Trim) = ""
                                            dt2.Rows(k1 + ii - 1)("Campo " + ds3.Tables("batteria" + j.ToString).Rows(k)(3).ToString.Trim) = ""
                                        End If
                                        ' k2 is set to the block start, not past it, so the other
                                        ' campi of the same time slot find the same six rows
                                        ' again.
                                        k2 = k1
                                    Next
                                    ' Once its block is filled, a batteria row stops searching and
                                    ' the next one is processed.
                                    Exit For
                                End If
                            Next
                        Next

                        ' The file name is built from codicelicenza, Anno, Gara and day, so each
                        ' event-day has its own file, written to the current working directory and
                        ' overwritten on a rerun.
                        Dim nomefilepdf = codicelicenza + "-" + ds3.Tables(0).Rows(i)(0).ToString + "-" + ds3.Tables(0).Rows(i)(1).ToString + "-" + j.ToString + ".pdf"

                        ' The writer holds the file open until doc.Close; closing it first is
                        ' required before the file is read back for upload.
                        Dim writer = New PdfWriter(nomefilepdf)
                        Dim pdfDoc = New PdfDocument(writer)
                        Dim doc = New Document(pdfDoc)

                        'Adjust the margins
                        doc.SetMargins(0, 36, 0, 36)

                        Dim carattere As PdfFont
                        ' The TrueType font is loaded from the application folder on each day's
                        ' pass; a missing file throws and ends the whole run through the outer
                        ' Catch.
                        carattere = PdfFontFactory.CreateFont(Application.StartupPath + "/javatext.ttf")
                        ' The default page size must be set before content is added, so every page
                        ' is A4 landscape.
                        pdfDoc.SetDefaultPageSize(PageSize.A4.Rotate())


                        'Create a text paragraph
                        Dim celldatasheet As Cell = New Cell().Add(New Paragraph("Copyrigth @ Studio Esempio"))
                        celldatasheet.SetBackgroundColor(ColorConstants.BLUE)
                        celldatasheet.SetFontColor(ColorConstants.WHITE)
                        Dim datasheet As Table = New Table(1).UseAllAvailableWidth().AddCell(celldatasheet)



                        ' z is the number of campi in the grid: 16 columns give (16-1)/5 = 3; the
                        ' division is exact because every campo adds five columns.
                        Dim z As Long = (dt2.Columns.Count - 1) / 5

                        ' jk is the 1-based number of the first campo in each page group, stepping
                        ' by 5: with z = 7, jk takes 1 and 6, giving groups of five campi and then
                        ' two.
                        For jk = 1 To (dt2.Columns.Count - 1) / 5 Step 5
                            If jk <> 1 Then
                                ' Every page group after the first starts on a new page.
                                doc.Add(New AreaBreak(iText.Layout.Properties.AreaBreakType.NEXT_PAGE))
                            End If
                            Dim i4 As Long = 0
                            Dim prima As Boolean = True
                            Dim di As Integer = 0
                            Dim uu As Long


                            ' uu is the number of campi in this group: five if at least five
                            ' remain after jk, otherwise the remainder, so z = 7 and jk = 6 gives
                            ' 7-6+1 = 2.
                            If jk + 5 <= z Then
                                uu = 5
                            Else
                                uu = z - jk + 1
                            End If

                            ' Each campo takes three PDF columns (pettorale, shooter name,
                            ' CatQual), so the table is uu*3 columns wide and full-width cells
                            ' span uu*3.
                            Dim col3 As Table = New Table(uu * 3)

                            ' i4 counts rows within the current six-row time block; di counts
                            ' finished blocks; prima asks for the title block to be printed before
                            ' the next row.
                            For k = 0 To dt2.Rows.Count - 1
                                i4 += 1
                                If prima = True Then
                                    Dim logo As String = Application.StartupPath + "/" + "STUDIO-ESEMPIO.jpg"
                                    Dim larghezzalogo As Single = 50
                                    Dim immaginelogo As Image = New Image(ImageDataFactory.Create(logo))
                                    ' The separator and the two title lines appear only when the
                                    ' title block repeats inside the table, not at its top.
                                    If prima = True And k <> 0 Then
                                        Dim cellnome0 As Cell = New Cell(1, uu * 3).Add(New Paragraph("==============================").SetFontSize(8)).SetBorder(iText.Layout.Borders.Border.NO_BORDER)
                                        col3.AddCell(cellnome0)
                                        Dim cellnome As Cell = New Cell(1, uu * 3).Add(New Paragraph("Studio Esempio - GestGare Software per il tiro a volo").SetFontSize(8)).SetBorder(iText.Layout.Borders.Border.NO_BORDER)
                                        col3.AddCell(cellnome)
                                        Dim cellnome1 As Cell = New Cell(1, uu * 3).Add(New Paragraph("Ordine di Tiro").SetFontSize(8)).SetBorder(iText.Layout.Borders.Border.NO_BORDER)
                                        col3.AddCell(cellnome1)
                                    End If

                                    col3.SetHorizontalAlignment(iText.Layout.Properties.HorizontalAlignment.LEFT)
                                    col3.SetFont(carattere)
                                    col3.SetFontSize(12)

                                    Dim cellimagesocieta As Cell = New Cell(1, uu * 3).Add(immaginelogo.SetWidth(larghezzalogo)).SetBorder(iText.Layout.Borders.Border.NO_BORDER)
                                    col3.AddCell(cellimagesocieta)

                                    ' The title block prints the logo, the club and event name,
                                    ' then the specialty, the start and end dates cut to their
                                    ' first ten characters, and the day number.
                                    Dim cellnomeevento As Cell = New Cell(1, uu * 3).Add(New Paragraph(nomesocieta + " - " + nomeevento).SetFont(carattere).SetFixedLeading(10).SetFontSize(12)).SetBorder(iText.Layout.Borders.Border.NO_BORDER)
                                    col3.AddCell(cellnomeevento)
                                    Dim cdatagara As Cell = New Cell(1, uu * 3).Add(New Paragraph(specialita + " , Data Inizio: " + Strings.Left(datafrom.ToString, 10) + ", Data Fine: " + Strings.Left(datato.ToString, 10) + ", Giorno: " + j.ToString)).SetBorder(iText.Layout.Borders.Border.NO_BORDER)
                                    col3.AddCell(cdatagara)

                                    Dim j2 As Integer
                                    Dim u1 As Long
                                    If jk + 5 <= z Then
                                        u1 = 5 + jk - 1
                                    Else
                                        ' jk+(z-jk) is simply z, so the header row lists campi
                                        ' from jk to the last campo; the other branch stops at
                                        ' jk+4.
                                        u1 = jk + (z - jk)
                                    End If

                                    For j2 = jk To u1
                                        ' Each header cell spans three columns and shows the name
                                        ' of the campo's Campo column, such as "Campo 2", found at
                                        ' column 1+(j2-1)*5.
                                        Dim cellnome As Cell = New Cell(1, 3).Add(New Paragraph(dt2.Columns(1 + (j2 - 1) * 5).ColumnName.ToString))
                                        col3.AddCell(cellnome)
                                    Next
                                    ' The font size 8 applies to the cells added after this point;
                                    ' the title block above uses size 12.
                                    col3.SetFontSize(8)
                                    prima = False
                                End If


                                ' At the first row of each time block, a band with Orario and
                                ' Serie is added for every campo in the group.
                                If i4 = 1 Then
                                    Dim o3 As Long
                                    ' This test reduces to jk+5 <= z, so o3 equals uu.
                                    If jk + 5 <= jk + (z - jk) Then
                                        o3 = 5
                                    Else
                                        o3 = z - jk + 1
                                    End If
                                    For o1 = 1 To o3
                                        ' j0 is the Serie column of the o1-th campo of the group:
                                        ' jk = 1 and o1 = 1 give column 5, the Serie of the first
                                        ' campo, read from the block's first row.
                                        Dim j0 As Integer = 5 * (jk - 1 + o1)
                                        Dim cellnome As Cell = New Cell(1, 3).Add(New Paragraph("Orario: " + dt2.Rows(k)(0).ToString + ", Serie: " + dt2.Rows(k)(j0).ToString)).SetBorderLeft(iText.Layout.Borders.Border.NO_BORDER).SetBorderRight(iText.Layout.Borders.Border.NO_BORDER)
                                        col3.AddCell(cellnome)
                                    Next
                                End If

                                Dim u As Long
                                If jk + 5 <= z Then
                                    u = 5
                                Else
                                    u = z - jk + 1
                                End If
                                ' ht steps through the Campo column of each campo in the group;
                                ' the cells print Pettorale (ht+2), Tiratore (ht+1) and CatQual
                                ' (ht+3) in that order.
                                For ht As Integer = ((jk - 1) * 5) + 1 To ((u + jk - 1) * 5) Step 5
                                    Dim cell0 As Cell = New Cell(1, (1)).Add(New Paragraph(dt2.Rows(k)(ht + 2).ToString()))
                                    col3.AddCell(cell0)
                                    Dim cell1 As Cell = New Cell(1, (1)).Add(New Paragraph(dt2.Rows(k)(ht + 1).ToString()))
                                    col3.AddCell(cell1)
                                    Dim cell2 As Cell = New Cell(1, (1)).Add(New Paragraph(dt2.Rows(k)(ht + 3).ToString()))
                                    col3.AddCell(cell2)
                                Next

                                ' After six rows the block ends; after two blocks prima is set
                                ' again, so the logo and titles repeat every two time slots.
                                If i4 = 6 Then
                                    i4 = 0
                                    di += 1


                                    If di = 2 Then
                                        di = 0
                                        prima = True
                                    End If
                                End If

                            Next
                            ' The whole group is added as one table after all its rows are built,
                            ' and iText carries it across pages as needed.
                            doc.Add(col3)

                        Next

                        ' Closing the document flushes the PDF and releases the file, which must
                        ' happen before File.ReadAllBytes below.
                        doc.Close()

                        'FINE CREAZIONE FILE Ordine DI TIRO PDF DA CARICARE SU FTP DI GESTGARE LIVE

                        'CARICAMENTO FILE Ordine DI TIRO SU FTP DI GESTGARE-LIVE
                        Dim request As FtpWebRequest = DirectCast(FtpWebRequest.Create("ftp://live-server.example/liveresults/odt/" + nomefilepdf), FtpWebRequest)
                        ' The MySQL connection is created for each day's file but opened only
                        ' after the FTP upload has written its data.
                        Dim connection_string As String = "server=" & "live-server.example" & ";" + "database=impostazioni;user id=root;password=<DB_PASSWORD>;port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
                        Dim conn As New MySqlConnection(connection_string)
                        Try
                            request.Method = WebRequestMethods.Ftp.UploadFile
                            request.Credentials = New NetworkCredential("administrator", "<FTP_PASSWORD>")
                            ' The upload runs over FTP with TLS, and the whole PDF is sent in one
                            ' write from an in-memory buffer.
                            request.EnableSsl = True
                            Dim buffer As Byte() = File.ReadAllBytes(nomefilepdf)

                            request.ContentLength = buffer.Length
                            Using dataStream As Stream = request.GetRequestStream()
                                dataStream.Write(buffer, 0, buffer.Length)
                                dataStream.Close()
                                ' The history row is written only after the data stream has been
                                ' written without an exception.
                                conn.Open()
                                ' ON DUPLICATE KEY UPDATE turns a second upload of the same
                                ' event-day into an update of its Pdf file name, provided the
                                ' table has a matching unique key.
                                sqlAccess = "insert into storicopdfodt (CodiceSocieta, Anno, Gara, Giorno, Pdf) Values ("
                                sqlAccess &= "@codicesocieta , @anno , @gara , @giorno , @pdf) ON DUPLICATE KEY UPDATE Pdf = @pdf"

                                Dim cmd As New MySqlCommand(sqlAccess, conn)
                                cmd.Parameters.AddWithValue("@codicesocieta", codicelicenza)
                                cmd.Parameters.AddWithValue("@anno", ds3.Tables(0).Rows(i)(0).ToString)
                                cmd.Parameters.AddWithValue("@gara", ds3.Tables(0).Rows(i)(1).ToString)
                                cmd.Parameters.AddWithValue("@giorno", j)
                                cmd.Parameters.AddWithValue("@pdf", nomefilepdf)
                                cmd.ExecuteNonQuery()
                            End Using
                        Catch ex As Exception
                            ' A failed upload or history insert only adds a line to the
                            ' elaborazioni list; processing goes on with the next day and event.
                            Dim listitem As New ListViewItem
                            listitem.Text = "PDF Ordine di tiro"
                            listitem.SubItems.Add(datar.ToString)
                            listitem.SubItems.Add("Elaborazone PDF Ordine di tiro")
                            listitem.SubItems.Add("ERROR - " + ex.Message)
                            elaborazioni.Items.Add(listitem)
                        End Try
                        ' The connection is closed only when it was opened, since an upload
                        ' failure can happen before conn.Open.
                        If conn.State = ConnectionState.Open Then
                            conn.Close()
                        End If

                    Next
                Next

            End If

        Catch ex As Exception
            ' Any error outside the upload block, such as a failed query, missing font or missing
            ' logo, stops every remaining event and day and is logged here.
            scrivilogerrori("PDF ORDINE DI TIRO", Now.ToString.Trim, "Elaborazone PDF Ordine di tiro", ex.Message)
        End Try
        ' The progress label is cleared and the Access connection closed on both the normal path
        ' and the error path.
        elaborazione.Text = ""
        connAccess.Close()
    End Sub

End Class
