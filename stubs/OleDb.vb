' STAND-IN for the Jet OLE DB provider (System.Data.OleDb), which Mono does not implement: the
' three classes that Modulo_SQL uses, with only the members it calls, handing on to SQLite through
' Mono.Data.Sqlite. Compiled into the program only where the OS is not Windows; a type declared in
' the project's sources wins over System.Data's, so Modulo_SQL stays as it is. The archive named by
' the connection string's Data Source is a SQLite file made from stubs/archivio.sql.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Public ConnectionString As String
        Friend Sqlite As SqliteConnection

        Public ReadOnly Property State As ConnectionState
            Get
                If Sqlite Is Nothing Then Return ConnectionState.Closed
                Return Sqlite.State
            End Get
        End Property

        ''' <summary>
        ''' As Jet does, fails when Data Source names no existing file (SQLite would create it).
        ''' </summary>
        Public Sub Open()
            Dim builder As New Common.DbConnectionStringBuilder()
            Dim strFile As String
            builder.ConnectionString = ConnectionString
            strFile = If(builder.ContainsKey("Data Source"), CStr(builder("Data Source")), "")
            If Not File.Exists(strFile) Then Throw New FileNotFoundException("Could not find file '" & strFile & "'.", strFile)
            Sqlite = New SqliteConnection("Data Source=" & strFile)
            Sqlite.Open()
        End Sub
    End Class

    Public Class OleDbCommand
        Public Connection As OleDbConnection
        ''' <summary>
        ''' The values of the statement's ? marks, in order; their names count for nothing.
        ''' </summary>
        Public ReadOnly Parameters As SqliteParameterCollection = New SqliteCommand().Parameters
        Private ReadOnly strSQL As String

        Public Sub New(ByVal sql As String)
            strSQL = sql
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Using cmd As New SqliteCommand(ToSqlite(strSQL), Connection.Sqlite)
                For Each p As SqliteParameter In Parameters
                    cmd.Parameters.AddWithValue("", p.Value)
                Next
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' SQLite has no #date# literal: each one outside a quoted string is stored as text.
        ''' </summary>
        Friend Shared Function ToSqlite(ByVal sql As String) As String
            Return Regex.Replace(sql, "('(?:[^']|'')*')|#([^#']*)#", Function(m) IIf(m.Groups(1).Success, m.Value, "'" & m.Groups(2).Value & "'"))
        End Function
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly strSQL As String
        Private ReadOnly cn As OleDbConnection

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            strSQL = sql
            cn = connection
        End Sub

        Public Function Fill(ByVal ds As DataSet) As Integer
            Using da As New SqliteDataAdapter(OleDbCommand.ToSqlite(strSQL), cn.Sqlite)
                Return da.Fill(ds)
            End Using
        End Function
    End Class

End Namespace
