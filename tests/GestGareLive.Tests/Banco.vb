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

    ''' <summary>Changes a stand-in Access file of the working folder.</summary>
    Public Sub Accesso(file As String, sql As String)
        Dim p = Process.Start(New ProcessStartInfo("sqlite3", """" & file & """") With {.UseShellExecute = False, .RedirectStandardInput = True})
        p.StandardInput.Write(sql & ";" & vbLf)
        p.StandardInput.Close()
        p.WaitForExit()
        Assert.Equal(0, p.ExitCode)
    End Sub

    Public Function Esegui(sql As String) As Object
        Using conn As New MySqlConnection(Server)
            conn.Open()
            Return New MySqlCommand(sql, conn).ExecuteScalar()
        End Using
    End Function

    ''' <summary>Pumps the message loop, so the form's timers tick, for the given time or until the condition holds.</summary>
    Public Sub Attendi(millisecondi As Integer, Optional finche As Func(Of Boolean) = Nothing)
        Dim fine = DateTime.Now.AddMilliseconds(millisecondi)
        While DateTime.Now < fine AndAlso (finche Is Nothing OrElse Not finche())
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>Clicks a button and closes each message box it opens, answering no; returns their texts.</summary>
    Public Function Clicca(form As Form, nome As String) As List(Of String)
        Dim messaggi As New List(Of String)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                       If f.GetType().Name = "MessageBoxForm" Then
                                           messaggi.Add(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                                           f.Close()
                                       End If
                                   Next
                               End Sub
        timer.Start()
        CType(form.Controls.Find(nome, True).Single(), Button).PerformClick()
        Application.DoEvents()
        timer.Stop()
        Return messaggi
    End Function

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
