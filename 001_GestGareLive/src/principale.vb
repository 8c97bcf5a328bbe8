' Holds public settings on this partial class (database names, a path, server login values, a
' licence string and two dates); the constructor only runs InitializeComponent.
Imports MySql.Data.MySqlClient

Imports System.Security.Permissions

Imports Microsoft.Win32

Partial Public Class principale


    Public xDataBase As String
    Public xDataBaseEp As String
    Public XPath As String
    Public XDataBaseEpC As String

    Public GloAbilLive As Integer

    Public GloSocietaLive As String
    Public GloSourceLive As String

    Public GloUser As String
    Public GloPsw As String
    Public GloServer As String

    Public GloLicenza As String

    ''' <summary>
    ''' VB array bounds are inclusive, so this holds 53 strings, indexed 0 to 52.
    ''' </summary>
    Dim rigasetup(52) As String



    Public data2 As Date
    Public datameno2 As Date

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
