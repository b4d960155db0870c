' Stands in for System.Data.OleDb (.NET Framework): Mono has none ("OleDb is not implemented").
' The program reaches only SQL Server through OLE DB (SQL_CONSTR, Provider=SQLOLEDB), so these
' classes, compiled into the program in place of the framework's, hand each call on to SqlClient.
' Only the members the program calls are here.
Imports System.Data.SqlClient

Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Implements IDisposable
        Friend ReadOnly Inner As New SqlConnection()

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        ''' <summary>An OLE DB string less Provider and Persist Security Info is a SqlClient one.</summary>
        Public Property ConnectionString As String
            Get
                ' Reading the string back gives the SqlClient form held by the inner connection,
                ' with the Provider key already removed, unlike System.Data.OleDb, whose
                ' connection keeps the Provider keyword in the string it returns.
                Return Inner.ConnectionString
            End Get
            Set(ByVal value As String)
                Dim b As New Common.DbConnectionStringBuilder() With {.ConnectionString = value}
                b.Remove("Provider")
                b.Remove("Persist Security Info")
                Inner.ConnectionString = b.ConnectionString
            End Set
        End Property

        Public ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Friend ReadOnly Inner As New SqlCommand()
        Private _connection As OleDbConnection

        Public Property Connection As OleDbConnection
            Get
                Return _connection
            End Get
            Set(ByVal value As OleDbConnection)
                _connection = value
                Inner.Connection = If(value Is Nothing, Nothing, value.Inner)
            End Set
        End Property

        Public Property CommandText As String
            Get
                Return Inner.CommandText
            End Get
            Set(ByVal value As String)
                Inner.CommandText = value
            End Set
        End Property

        Public Property CommandTimeout As Integer
            Get
                Return Inner.CommandTimeout
            End Get
            Set(ByVal value As Integer)
                Inner.CommandTimeout = value
            End Set
        End Property

        Public Function ExecuteScalar() As Object
            Return Inner.ExecuteScalar()
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Inner.ExecuteReader())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable
        Public Property SelectCommand As OleDbCommand

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Return New SqlDataAdapter(SelectCommand.Inner).Fill(dataTable)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataReader
        Private ReadOnly inner As SqlDataReader

        Friend Sub New(ByVal reader As SqlDataReader)
            inner = reader
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return inner(name)
            End Get
        End Property

        Public Function Read() As Boolean
            Return inner.Read()
        End Function

        Public Sub Close()
            inner.Close()
        End Sub
    End Class
End Namespace
