' Stand-in for System.Data.SqlServerCe (SQL Server Compact), which has no Mono or NuGet build.
' Only the members that GardeNix DataAccess and RenleTro SqlCeConnectionManager call are here.
' They hand on to SQLite through Mono.Data.Sqlite, on the database file that the connection
' string's Data Source names; SQLite errors come back as SqlCeException.
Imports System.Collections.ObjectModel
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    Public Class SqlCeConnection
        Implements IDisposable

        Friend ReadOnly Inner As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Dim cs As New Common.DbConnectionStringBuilder()
            cs.ConnectionString = connectionString
            ' Only Data Source is passed on to SQLite; any other connection string keyword, such
            ' as a password, is ignored here, while SQL Server Compact honors it.
            Inner = New SqliteConnection("Data Source=" & CStr(cs("Data Source")))
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Sub Open()
            SqlCeException.Run(Sub() Inner.Open())
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Function CreateCommand() As SqlCeCommand
            Return New SqlCeCommand() With {.Connection = Me}
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class SqlCeCommand
        Implements IDisposable

        Friend ReadOnly Inner As New SqliteCommand()
        Private mConnection As SqlCeConnection

        ''' <summary>
        ''' Stored only: the text always runs as SQL, whereas the real SqlCeCommand also runs
        ''' TableDirect.
        ''' </summary>
        Public Property CommandType As CommandType = CommandType.Text
        Public Property CommandTimeout As Integer

        Public Property CommandText As String
            Get
                Return Inner.CommandText
            End Get
            Set(ByVal value As String)
                Inner.CommandText = value
            End Set
        End Property

        Public Property Connection As SqlCeConnection
            Get
                Return mConnection
            End Get
            Set(ByVal value As SqlCeConnection)
                mConnection = value
                ' Setting Nothing throws here; the real class accepts it.
                Inner.Connection = value.Inner
            End Set
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return SqlCeException.Run(Function() Inner.ExecuteNonQuery())
        End Function

        Public Function ExecuteScalar() As Object
            Return SqlCeException.Run(Function() Inner.ExecuteScalar())
        End Function

        Public Function ExecuteReader() As SqlCeDataReader
            Return New SqlCeDataReader(SqlCeException.Run(Function() Inner.ExecuteReader()))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class SqlCeDataAdapter
        Implements IDisposable

        Private ReadOnly mInner As SqliteDataAdapter

        Public Sub New(ByVal selectCommand As SqlCeCommand)
            mInner = New SqliteDataAdapter(selectCommand.Inner)
        End Sub

        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Return SqlCeException.Run(Function() mInner.Fill(dataSet))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            mInner.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Not IDisposable here, unlike the real reader; only Close releases it.
    ''' </summary>
    Public Class SqlCeDataReader
        Private ReadOnly mInner As SqliteDataReader

        Friend Sub New(ByVal inner As SqliteDataReader)
            mInner = inner
        End Sub

        Public Function Read() As Boolean
            Return SqlCeException.Run(Function() mInner.Read())
        End Function

        Default Public ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                Return mInner(ordinal)
            End Get
        End Property

        Public Sub Close()
            mInner.Close()
        End Sub
    End Class

    Public Class SqlCeError
        Public ReadOnly Property HResult As Integer
        Public ReadOnly Property NativeError As Integer
        Public ReadOnly Property Message As String

        Friend Sub New(ByVal hResult As Integer, ByVal nativeError As Integer, ByVal message As String)
            Me.HResult = hResult
            Me.NativeError = nativeError
            Me.Message = message
        End Sub
    End Class

    Public Class SqlCeException
        Inherits Common.DbException

        Public ReadOnly Property NativeError As Integer
        Public ReadOnly Property Errors As ReadOnlyCollection(Of SqlCeError)

        Friend Sub New(ByVal inner As SqliteException)
            MyBase.New(inner.Message, inner)
            ' Holds SQLite's error code, not the native error numbers that SQL Server Compact
            ' gives.
            NativeError = inner.ErrorCode
            Errors = New ReadOnlyCollection(Of SqlCeError)({New SqlCeError(inner.HResult, NativeError, inner.Message)})
        End Sub

        Friend Shared Function Run(Of T)(ByVal work As Func(Of T)) As T
            Try
                Return work()
            Catch ex As SqliteException
                Throw New SqlCeException(ex)
            End Try
        End Function

        Friend Shared Sub Run(ByVal work As Action)
            Run(Function()
                    work()
                    Return True
                End Function)
        End Sub
    End Class

End Namespace
