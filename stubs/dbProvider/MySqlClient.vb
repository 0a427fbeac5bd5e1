' Stand-in for the outside dbProvider assembly, which can't be had here: the connection and command
' classes that GlobalModule.GetDataObjects loads by name, handing every call on to MySqlConnector.

Namespace eInfoDesigns.dbProvider.MySqlClient

    Public Class MySqlConnection
        Implements IDbConnection

        Friend ReadOnly Inner As New MySqlConnector.MySqlConnection

        Public Property ConnectionString As String Implements IDbConnection.ConnectionString
            Get
                Return Inner.ConnectionString
            End Get
            Set(ByVal Value As String)
                Inner.ConnectionString = Value
            End Set
        End Property

        Public ReadOnly Property ConnectionTimeout As Integer Implements IDbConnection.ConnectionTimeout
            Get
                Return Inner.ConnectionTimeout
            End Get
        End Property

        Public ReadOnly Property Database As String Implements IDbConnection.Database
            Get
                Return Inner.Database
            End Get
        End Property

        Public ReadOnly Property State As ConnectionState Implements IDbConnection.State
            Get
                Return Inner.State
            End Get
        End Property

        Public Function BeginTransaction() As IDbTransaction Implements IDbConnection.BeginTransaction
            Return Inner.BeginTransaction()
        End Function

        Public Function BeginTransaction(ByVal Level As IsolationLevel) As IDbTransaction Implements IDbConnection.BeginTransaction
            Return Inner.BeginTransaction(Level)
        End Function

        Public Sub ChangeDatabase(ByVal DatabaseName As String) Implements IDbConnection.ChangeDatabase
            Inner.ChangeDatabase(DatabaseName)
        End Sub

        Public Sub Open() Implements IDbConnection.Open
            Inner.Open()
        End Sub

        Public Sub Close() Implements IDbConnection.Close
            Inner.Close()
        End Sub

        Public Function CreateCommand() As IDbCommand Implements IDbConnection.CreateCommand
            Dim Command As New MySqlCommand
            Command.Connection = Me
            Return Command
        End Function

        ' Disposing closes the connection and leaves it usable: the pages close a connection again
        ' after disposing it (ChangePassword).
        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Close()
        End Sub
    End Class

    Public Class MySqlCommand
        Implements IDbCommand

        Private ReadOnly Inner As New MySqlConnector.MySqlCommand
        Private Outer As MySqlConnection

        Public Property CommandText As String Implements IDbCommand.CommandText
            Get
                Return Inner.CommandText
            End Get
            Set(ByVal Value As String)
                Inner.CommandText = Value
            End Set
        End Property

        Public Property CommandTimeout As Integer Implements IDbCommand.CommandTimeout
            Get
                Return Inner.CommandTimeout
            End Get
            Set(ByVal Value As Integer)
                Inner.CommandTimeout = Value
            End Set
        End Property

        Public Property CommandType As CommandType Implements IDbCommand.CommandType
            Get
                Return Inner.CommandType
            End Get
            Set(ByVal Value As CommandType)
                Inner.CommandType = Value
            End Set
        End Property

        Public Property Connection As IDbConnection Implements IDbCommand.Connection
            Get
                Return Outer
            End Get
            Set(ByVal Value As IDbConnection)
                Outer = Value
                Inner.Connection = If(Outer Is Nothing, Nothing, Outer.Inner)
            End Set
        End Property

        Public ReadOnly Property Parameters As IDataParameterCollection Implements IDbCommand.Parameters
            Get
                Return Inner.Parameters
            End Get
        End Property

        Public Property Transaction As IDbTransaction Implements IDbCommand.Transaction
            Get
                Return Inner.Transaction
            End Get
            Set(ByVal Value As IDbTransaction)
                Inner.Transaction = Value
            End Set
        End Property

        Public Property UpdatedRowSource As UpdateRowSource Implements IDbCommand.UpdatedRowSource
            Get
                Return Inner.UpdatedRowSource
            End Get
            Set(ByVal Value As UpdateRowSource)
                Inner.UpdatedRowSource = Value
            End Set
        End Property

        Public Sub Cancel() Implements IDbCommand.Cancel
            Inner.Cancel()
        End Sub

        Public Sub Prepare() Implements IDbCommand.Prepare
            Inner.Prepare()
        End Sub

        Public Function CreateParameter() As IDbDataParameter Implements IDbCommand.CreateParameter
            Return Inner.CreateParameter()
        End Function

        Public Function ExecuteNonQuery() As Integer Implements IDbCommand.ExecuteNonQuery
            SendParametersAsBinary()
            Return Inner.ExecuteNonQuery()
        End Function

        Public Function ExecuteReader() As IDataReader Implements IDbCommand.ExecuteReader
            SendParametersAsBinary()
            Return Inner.ExecuteReader()
        End Function

        Public Function ExecuteReader(ByVal Behavior As CommandBehavior) As IDataReader Implements IDbCommand.ExecuteReader
            SendParametersAsBinary()
            Return Inner.ExecuteReader(Behavior)
        End Function

        Public Function ExecuteScalar() As Object Implements IDbCommand.ExecuteScalar
            SendParametersAsBinary()
            Return Inner.ExecuteScalar()
        End Function

        ' The program's SQL runs with NO_BACKSLASH_ESCAPES, where MySqlConnector's escaped text form of
        ' a byte array (an encrypted password) arrives altered: a command with parameters is prepared,
        ' so that they travel in the binary protocol, as they are.
        Private Sub SendParametersAsBinary()
            If Inner.Parameters.Count > 0 Then Inner.Prepare()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

End Namespace
