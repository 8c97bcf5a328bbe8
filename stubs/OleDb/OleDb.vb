' STAND-IN for System.Data.OleDb (Mono's throws NotImplementedException): the members that 001 calls,
' compiled into its project, on the Access engine stand-in (stubs/AccessEngine).
Imports System.Collections.Generic
Imports System.Data
Imports AccessEngine

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Database As AccessDatabase

        Public Sub New(ByVal connectionString As String)
            Database = New AccessDatabase(connectionString)
        End Sub

        Public Sub Open()
            Database.Open()
        End Sub

        Public Sub Close()
            Database.Close()
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(Database.IsOpen, ConnectionState.Open, ConnectionState.Closed)
            End Get
        End Property
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New List(Of Object)

        ''' <summary>
        ''' This stub's AddWithValue returns nothing and drops the name, whereas the library's
        ''' returns the added OleDbParameter; OleDb binds parameters by position, so the order of
        ''' calls still decides which value fills each placeholder.
        ''' </summary>
        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Values.Add(value)
        End Sub

        Public Sub Clear()
            Values.Clear()
        End Sub
    End Class

    Public Class OleDbCommand
        Public Property Connection As OleDbConnection
        Public Property CommandType As CommandType
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Return Connection.Database.Execute(CommandText, Parameters.Values)
        End Function
    End Class

    Public Class OleDbDataAdapter
        Public Property SelectCommand As OleDbCommand

        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Return SelectCommand.Connection.Database.Fill(dataSet, srcTable, SelectCommand.CommandText, SelectCommand.Parameters.Values)
        End Function

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Return SelectCommand.Connection.Database.Fill(dataTable, SelectCommand.CommandText, SelectCommand.Parameters.Values)
        End Function
    End Class

End Namespace
