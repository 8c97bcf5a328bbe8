Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Text
Imports System.Security.Cryptography
Module generale


    ''' <summary>
    ''' Each VBFixedString width sets the exact size of its field in a record read or written with
    ''' the fixed-length file routines, so the order and widths together fix the byte layout, and
    ''' resizing, inserting or reordering a field shifts every field after it.
    ''' </summary>
    Structure ServerDati
        <VBFixedString(1)> Dim Flag As String
        <VBFixedString(2)> Dim Drive As String
        <VBFixedString(180)> Dim Path As String
        <VBFixedString(10)> Dim PassWord As String
        <VBFixedString(4)> Dim Ctrl1 As String
        <VBFixedString(12)> Dim Utente As String
        <VBFixedString(20)> Dim Accessi As String
        <VBFixedString(4)> Dim Ctrl2 As String
        <VBFixedString(2)> Dim DriveBu As String
        <VBFixedString(180)> Dim PathBu As String
        <VBFixedString(8)> Dim stringanulla As String
        <VBFixedString(7)> Dim Licenza As String
        <VBFixedString(39)> Dim stringanulla1 As String
        <VBFixedString(1)> Dim AbilLive As String
        <VBFixedString(1)> Dim AbilLiveLocale As String
        <VBFixedString(4)> Dim SocietaLive As String
        <VBFixedString(1)> Dim SourceLive As String
        <VBFixedString(32)> Dim MySqlUser As String
        <VBFixedString(32)> Dim MySqlPsw As String
        <VBFixedString(32)> Dim MySqlServer As String
        <VBFixedString(7)> Dim MySqlLicenza As String
        <VBFixedString(1)> Dim OnLineLive As String
        <VBFixedString(2)> Dim LicenzaSLV As String
        <VBFixedString(18)> Dim Disponibil1 As String
        <VBFixedString(7)> Dim LicenzaAB As String
        <VBFixedString(2)> Dim LicenzaSAB As String
        <VBFixedString(10)> Dim DataLicAB As String
        <VBFixedString(1)> Dim OnLineAB As String
        <VBFixedString(10)> Dim DisponibileAB As String
        <VBFixedString(7)> Dim LicenzaVG As String
        <VBFixedString(2)> Dim LicenzaSVG As String
        <VBFixedString(10)> Dim DataLicVG As Date
        <VBFixedString(1)> Dim OnLineVG As String
        <VBFixedString(1)> Dim VGlicenzaOK As String
        <VBFixedString(7)> Dim LicenzaSM As String
        <VBFixedString(10)> Dim DataLicSM As String
        <VBFixedString(1)> Dim OnLineSM As String
        <VBFixedString(1)> Dim SMlicenzaOK As String
        <VBFixedString(9)> Dim DisponibileVG As String
        <VBFixedString(7)> Dim LicenzaEL As String
        <VBFixedString(10)> Dim DataLicEL As String

        ' ##Agg00xx Addenda Discipline L.f.
        <VBFixedString(7)> Dim LicenzaAX As String
        <VBFixedString(2)> Dim LicenzaSAX As String
        <VBFixedString(10)> Dim DataLicAX As String

    End Structure
    ''' <summary>
    ''' Fixed-width record of 66 + 1 + 66 + 29 + 2 characters. As with ServerDati, changing a width
    ''' moves every later field.
    ''' </summary>
    Structure Elf
        <VBFixedString(66)> Dim Inviato As String  ' inviato
        <VBFixedString(1)> Dim Separatore As String    ' separatore
        <VBFixedString(66)> Dim Ricevuto As String  ' ricevuto
        <VBFixedString(29)> Dim PiattelliPre As String  'piattelli pre
        <VBFixedString(2)> Dim Carrello As String
    End Structure

    Public SerDat As ServerDati
    Public Elfipa As Elf
    ''' <summary>
    ''' Arrays declared with upper bound 16 have 17 slots, but InitElfipaNew only resets and fills
    ''' indexes 1 to 16, so index 0 is never touched.
    ''' </summary>
    Public GloSospensione(16) As Integer
    Public GloElfipaAbil(16) As Integer
    Public GloEPMode As Integer
    Public GloEP001C As Integer


    ''' <summary>
    ''' Encrypts the UTF-8 bytes of input with Rijndael in ECB mode and returns the result as
    ''' Base64. If any step throws, the exception is swallowed and the unassigned result, Nothing,
    ''' is returned.
    ''' </summary>
    Public Function AES_Encrypt(ByVal input As String, ByVal pass As String) As String

        Dim AES As New RijndaelManaged
        Dim Hash_AES As New MD5CryptoServiceProvider
        Dim hash As String

        Try

            ' The key is built from the 16-byte MD5 of the ASCII pass. The first copy fills bytes
            ' 0 to 15. The second copy writes the same 16 bytes into 15 to 30, so byte 15 ends up
            ' holding res(0) and byte 31 stays zero. The 32-byte key selects a 256-bit key size,
            ' so AES_Decrypt must rebuild it the same way.
            Dim key() As Byte = New [Byte](31) {}
            Dim res() As Byte = Hash_AES.ComputeHash(System.Text.Encoding.ASCII.GetBytes(pass))
            Array.Copy(res, 0, key, 0, 16) : Array.Copy(res, 0, key, 15, 16)

            AES.Key = key : AES.Mode = CipherMode.ECB
            Dim DESEncrypter As ICryptoTransform = AES.CreateEncryptor
            Dim Buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(input)
            hash = System.Convert.ToBase64String(DESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))


        Catch ex As System.Exception

        End Try

        ' Return the encrypted data 
        Return hash

    End Function
    ''' <summary>
    ''' The function's own return variable starts as Nothing, and VB concatenation treats it as
    ''' empty. A length of 3 gives three spaces, and a length of 0 or less skips the loop and
    ''' returns Nothing.
    ''' </summary>
    Public Function spazivuoti(ByVal lunghezza As Integer) As String
        Dim i As Integer
        For i = 1 To lunghezza
            spazivuoti = spazivuoti & " "
        Next
    End Function

    ''' <summary>
    ''' Mirror of AES_Encrypt: same key derivation and mode, Base64 in and UTF-8 text out. Bad
    ''' Base64, a wrong pass or a padding error lands in the empty Catch and returns Nothing.
    ''' </summary>
    Public Function AES_Decrypt(ByVal input As String, ByVal pass As String) As String

        Dim AES As New RijndaelManaged
        Dim Hash_AES As New MD5CryptoServiceProvider
        Dim decrypted As String

        Try
            Dim key() As Byte = New [Byte](31) {}
            Dim rslt() As Byte = Hash_AES.ComputeHash(System.Text.Encoding.ASCII.GetBytes(pass))
            Array.Copy(rslt, 0, key, 0, 16) : Array.Copy(rslt, 0, key, 15, 16)

            AES.Key = key : AES.Mode = CipherMode.ECB
            Dim DESDecrypter As ICryptoTransform = AES.CreateDecryptor
            Dim Buffer As Byte() = Convert.FromBase64String(input)
            decrypted = System.Text.Encoding.UTF8.GetString(DESDecrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))

        Catch ex As System.Exception


        End Try

        Return decrypted

    End Function
    ''' <summary>
    ''' Clears both per-slot flag arrays, then sets flags from the ACQBOX table. Column 0 is the
    ''' slot number, column 1 equal to 1 enables the slot, and column 7 equal to 1 suspends it.
    ''' </summary>
    Sub InitElfipaNew()
        Dim i As Integer
        For i = 1 To 16
            GloElfipaAbil(i) = 0
            GloSospensione(i) = 0
        Next
        Dim sql As String
        sql = "SELECT * FROM ACQBOX ORDER BY CAMPO"
        Dim ConnString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=C:\GestGare\GestGare.mdb"
        Dim Conn As New OleDbConnection(ConnString)
        Dim ds As New DataSet
        Dim daGare As New OleDbDataAdapter
        Dim comGare As New OleDbCommand
        comGare.Connection = Conn
        comGare.CommandType = CommandType.Text
        comGare.CommandText = sql
        daGare.SelectCommand = comGare
        ' Fill opens and closes the connection itself when it finds it closed, so no explicit Open
        ' is needed.
        daGare.Fill(ds, "acqbox")
        If ds.Tables(0).Rows.Count > 0 Then
            For i = 0 To ds.Tables(0).Rows.Count - 1
                Dim n As Integer
                ' Rows with slot 0 or less are skipped. A slot number above 16 would index past
                ' the arrays and throw.
                If ds.Tables(0).Rows(i).Item(0) > 0 Then
                    n = ds.Tables(0).Rows(i).Item(0)
                    If ds.Tables(0).Rows(i).Item(1) = 1 Then
                        GloElfipaAbil(n) = 1
                    End If
                    ' Column 7 may be null; ToString on a DBNull gives "", which avoids comparing
                    ' a null with 1.
                    If ds.Tables(0).Rows(i).Item(7).ToString <> "" Then
                        If ds.Tables(0).Rows(i).Item(7) = 1 Then
                            GloSospensione(n) = 1
                        End If
                    End If
                End If
            Next
        End If


        Conn.Close()
    End Sub
    Public Function prepara_sql(ByVal dato As String) As String
        ' Backslash-escapes single and double quotes in the MySQL style, so O'Neil becomes
        ' O\'Neil.
        Return (dato.Replace("'", "\'").Replace("""", "\"""))
    End Function

    Public Function prepara_data_now(ByVal data As DateTime) As String
        Dim giorno As String, mese As String, anno As String
        anno = data.Year.ToString
        ' Right("00" & n, 2) zero-pads the value: month 3 gives "003" and then "03", while month
        ' 11 gives "0011" and then "11".
        mese = Right("00" & data.Month.ToString, 2)
        giorno = Right("00" & data.Day.ToString, 2)
        Return anno & "/" & mese & "/" & giorno
    End Function
    Public Function prepara_data_now_mysql(ByVal data As DateTime) As String
        Dim giorno As String, mese As String, anno As String
        anno = data.Year.ToString
        mese = Right("00" & data.Month.ToString, 2)
        giorno = Right("00" & data.Day.ToString, 2)
        Return anno & "-" & mese & "-" & giorno
    End Function
    Public Function convertidata(ByVal data As String) As String     'AAAAMMGG
        Dim GloDat As Date
        ' CType parses the string using the current culture and throws on empty or unparsable
        ' text. The result is yyyyMMdd with no separators.
        GloDat = CType(data, DateTime)
        Dim anno As String = GloDat.Year.ToString
        Dim mese As String = Right("00" & GloDat.Month.ToString, 2)
        Dim giorno As String = Right("00" & GloDat.Day.ToString, 2)
        Return anno & mese & giorno
    End Function
    Public Function convertidatasbarra(ByVal data As String) As String    'AAAA-MM-GG
        Dim gldata As DateTime
        Dim giorno As String, mese As String, anno As String
        ' A blank string cannot be parsed, so it is mapped to the fixed fallback below instead of
        ' throwing. Non-blank text still goes through CType and can throw.
        If data.ToString.Trim <> "" Then
            gldata = CType(data, DateTime)
            anno = gldata.Year.ToString
            mese = Right("00" & gldata.Month.ToString, 2)
            giorno = Right("00" & gldata.Day.ToString, 2)
        Else
            anno = "1900"
            mese = "01"
            giorno = "01"
        End If
        Return anno & "-" & mese & "-" & giorno
    End Function

    ''' <summary>
    ''' Maps "N" to "0" and "S" to "1". Any other value, including Nothing (which compares equal to
    ''' ""), gives an empty string.
    ''' </summary>
    Public Function garascorrere(ByVal valore As String) As String
        If valore = "N" Then
            garascorrere = "0"
        ElseIf valore = "S" Then
            garascorrere = "1"
        ElseIf valore <> "S" And valore <> "N" Then
            garascorrere = ""
        End If
    End Function

    Public codicelicenza As String
    Public oktemporizzatore As Boolean
    Public okiscrizione As Boolean
    Public GareLucchetto As Boolean
    Public idshootingok As Boolean
    Public risultatidue As Boolean


End Module
