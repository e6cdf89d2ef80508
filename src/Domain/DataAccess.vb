Imports System.Configuration
Imports Mono.Data.Sqlite

Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>
    ''' The data-access helper the BLL classes share: SQLite through Mono.Data.Sqlite, the values of
    ''' each statement bound as parameters @p0, @p1, ... in the order given.
    ''' </summary>
    Public NotInheritable Class DataAccess
        ''' <summary>
        ''' Cached in a shared field, so every caller in the application domain uses the same value
        ''' once it has been read or set.
        ''' </summary>
        Private Shared _connectionString As String

        ''' <summary>The PhysioDb connection string of the configuration, unless one is set.</summary>
        Public Shared Property ConnectionString As String
            Get
                ' Configuration is read on first use only; a value set beforehand through the
                ' setter wins.
                If _connectionString Is Nothing Then
                    _connectionString = ConfigurationManager.ConnectionStrings("PhysioDb").ConnectionString
                End If
                Return _connectionString
            End Get
            Set(ByVal value As String)
                _connectionString = value
            End Set
        End Property

        ''' <summary>
        ''' The caller owns the opened connection and must dispose it.
        ''' </summary>
        Public Shared Function Open() As SqliteConnection
            Dim cn As New SqliteConnection(ConnectionString)
            cn.Open()
            Return cn
        End Function

        ''' <summary>
        ''' Runs on the caller's connection and transaction, so it joins a transaction that is
        ''' already open; tx may be Nothing. Returns the affected row count.
        ''' </summary>
        Public Shared Function Execute(ByVal cn As SqliteConnection, ByVal tx As SqliteTransaction, ByVal sql As String, ByVal ParamArray args() As Object) As Integer
            Using cmd As SqliteCommand = NewCommand(cn, tx, sql, args)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Shared Function ExecuteScalar(ByVal cn As SqliteConnection, ByVal tx As SqliteTransaction, ByVal sql As String, ByVal ParamArray args() As Object) As Object
            Using cmd As SqliteCommand = NewCommand(cn, tx, sql, args)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>
        ''' Opens and disposes its own connection on each call; the table is filled before the
        ''' connection closes.
        ''' </summary>
        Public Shared Function Query(ByVal sql As String, ByVal ParamArray args() As Object) As DataTable
            Dim dt As New DataTable
            Using cn As SqliteConnection = Open(), cmd As SqliteCommand = NewCommand(cn, Nothing, sql, args), da As New SqliteDataAdapter(cmd)
                da.Fill(dt)
            End Using
            Return dt
        End Function

        ''' <summary>
        ''' Like ExecuteScalar but on a connection of its own; gives Nothing when the query yields
        ''' no row.
        ''' </summary>
        Public Shared Function Scalar(ByVal sql As String, ByVal ParamArray args() As Object) As Object
            Using cn As SqliteConnection = Open()
                Return ExecuteScalar(cn, Nothing, sql, args)
            End Using
        End Function

        Private Shared Function NewCommand(ByVal cn As SqliteConnection, ByVal tx As SqliteTransaction, ByVal sql As String, ByVal args() As Object) As SqliteCommand
            Dim cmd As New SqliteCommand(sql, cn, tx)
            For i As Integer = 0 To args.Length - 1
                ' Arguments bind by position, so args(0) becomes @p0, and a statement may use @p0
                ' twice with one value. A Nothing argument is bound as DBNull.
                cmd.Parameters.AddWithValue("@p" & i, If(args(i), DBNull.Value))
            Next
            Return cmd
        End Function
    End Class
End Namespace
