Imports System.Diagnostics
Imports System.Reflection
Imports MySql.Data.MySqlClient

''' <summary>
''' Runs 001's form as the program joins it: a working folder filled by stubs/prepara-001.sh, the
''' live-results server of the stand-ins, timers pumped by the message loop.
''' </summary>
Module Banco
    Public Const Server As String = "server=localhost;user id=root;password=;database=GG01;SslMode=none"

    Public Function Prepara(Optional sorgente As String = "F", Optional epmode As String = "0") As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "gglive-" & Guid.NewGuid().ToString("N"))
        Dim script As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/prepara-001.sh"))
        Dim p = Process.Start(New ProcessStartInfo("bash", """" & script & """ """ & dir & """ " & sorgente & " " & epmode) With {.UseShellExecute = False})
        p.WaitForExit()
        Assert.Equal(0, p.ExitCode)
        Environment.CurrentDirectory = dir
        Return dir
    End Function

    Public Function Esegui(sql As String) As Object
        Using conn As New MySqlConnection(Server)
            conn.Open()
            Return New MySqlCommand(sql, conn).ExecuteScalar()
        End Using
    End Function

    ''' <summary>Pumps the message loop for the given time, so the form's timers tick.</summary>
    Public Sub Attendi(millisecondi As Integer)
        Dim fine = DateTime.Now.AddMilliseconds(millisecondi)
        While DateTime.Now < fine
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    Public Sub Clicca(form As Form, nome As String)
        CType(form.Controls.Find(nome, True).Single(), Button).PerformClick()
    End Sub

    Private gestore As Boolean

    ''' <summary>
    ''' Shows a new form, so that its Load runs. Under Mono a message still queued for the form of an
    ''' earlier test reaches it after its disposal; without a handler that exception ends the application.
    ''' </summary>
    Public Function Avvia() As GestGare_Live.principale
        If Not gestore Then
            AddHandler Application.ThreadException, Sub(o, e) If Not TypeOf e.Exception Is ObjectDisposedException Then Console.WriteLine(e.Exception)
            gestore = True
        End If
        Dim f As New GestGare_Live.principale()
        f.Show()
        Application.DoEvents()
        Return f
    End Function
End Module
