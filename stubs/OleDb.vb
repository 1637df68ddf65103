' Stand-in for System.Data.OleDb and the Access engine behind it, which Mono does not implement:
' only what EcAnagCnv calls. The .mdb archives here are SQLite databases, read through Mono.Data.Sqlite.
Imports Mono.Data.Sqlite

Namespace OleDb

    Public Class OleDbConnection
        Friend Inner As SqliteConnection

        Public Property ConnectionString As String = ""

        ' Only Data Source is read. As Access, it does not open a missing file.
        Public Sub Open()
            Dim aBuilder As New Data.Common.DbConnectionStringBuilder
            aBuilder.ConnectionString = ConnectionString
            Dim aSqlite As New SqliteConnectionStringBuilder
            aSqlite.DataSource = CStr(aBuilder("Data Source")).Replace("\"c, IO.Path.DirectorySeparatorChar)
            aSqlite.FailIfMissing = True
            Inner = New SqliteConnection(aSqlite.ConnectionString)
            Inner.Open()
        End Sub

        Public Sub Close()
            If Inner IsNot Nothing Then Inner.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly Inner As SqliteCommand

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            Inner = New SqliteCommand(cmdText, connection.Inner)
            Parameters = New OleDbParameterCollection(Inner)
        End Sub

        Public ReadOnly Property Parameters As OleDbParameterCollection

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Inner.ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Inner.ExecuteNonQuery()
        End Function
    End Class

    Public Class OleDbParameterCollection
        Private ReadOnly Command As SqliteCommand

        Friend Sub New(ByVal aCommand As SqliteCommand)
            Command = aCommand
        End Sub

        ' OLE DB binds the parameters to the "?" of the SQL by their order, whatever their names.
        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As Data.Common.DbParameter
            Dim aParam As New SqliteParameter
            aParam.Value = value
            Command.Parameters.Add(aParam)
            Return aParam
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly Inner As SqliteDataReader
        Private ReadOnly Names() As String

        ' As Jet does, a column whose name stands in more than one of the tables read is named
        ' "table.column", any other by its name alone.
        Friend Sub New(ByVal aReader As SqliteDataReader)
            Inner = aReader
            Dim aSchema As Data.DataTable = aReader.GetSchemaTable()
            Dim aBare(aReader.FieldCount - 1) As String
            For i As Integer = 0 To aBare.Length - 1
                aBare(i) = aReader.GetName(i)
            Next
            Names = CType(aBare.Clone(), String())
            For i As Integer = 0 To aBare.Length - 1
                Dim aName As String = aBare(i)
                If Array.FindAll(aBare, Function(n) String.Equals(n, aName, StringComparison.OrdinalIgnoreCase)).Length > 1 Then
                    Names(i) = CStr(aSchema.Rows(i)("BaseTableName")) & "." & aName
                End If
            Next
        End Sub

        Public Function Read() As Boolean
            Return Inner.Read()
        End Function

        Public ReadOnly Property HasRows As Boolean
            Get
                Return Inner.HasRows
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer
            Get
                Return Names.Length
            End Get
        End Property

        Public Function GetName(ByVal ordinal As Integer) As String
            Return Names(ordinal)
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return Inner.GetValue(Array.FindIndex(Names, Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase)))
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                Return Inner.GetValue(ordinal)
            End Get
        End Property

        Public Sub Close()
            Inner.Close()
        End Sub
    End Class

End Namespace
