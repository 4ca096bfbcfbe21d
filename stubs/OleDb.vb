' Stand-in for System.Data.OleDb and the Jet 4.0 engine, which Mono does not have: just the members
' that Data.vb and the ADODB stand-in call, doing their work over SQLite (Mono.Data.Sqlite).
' A database X.mdb is a SQLite file, built from the script X.sql beside it when it doesn't exist yet.
' Saved queries are kept in the database's table SavedQueries (Name, SQL). SQLite may keep the side
' files X.mdb-wal and X.mdb-shm beside the database.
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Private Shared ReadOnly buildLock As New Object
        Private ReadOnly fieldPath As String
        Friend ReadOnly Sqlite As SqliteConnection

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(JetInStr))
        End Sub

        Public Sub New(ByVal connectionString As String)
            ' Jet takes a Windows path; a relative one is read against the application's folder.
            fieldPath = Regex.Match(connectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value.Trim().Replace("\", "/")
            fieldPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fieldPath)
            ' Write-ahead logging lets one connection write while another still has a reader open, as Jet does.
            Sqlite = New SqliteConnection("Data Source=" & fieldPath & ";Journal Mode=WAL")
        End Sub

        Public Sub Open()
            SyncLock buildLock
                If Not File.Exists(fieldPath) Then
                    Dim script As String = File.ReadAllText(Path.ChangeExtension(fieldPath, ".sql"))
                    Dim building As String = fieldPath & ".building"
                    Using cnn As New SqliteConnection("Data Source=" & building)
                        cnn.Open()
                        Call New SqliteCommand(script, cnn).ExecuteNonQuery()
                    End Using
                    File.Move(building, fieldPath)
                End If
            End SyncLock
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite.Close()
        End Sub
    End Class

    ' Jet's InStr(start, text, find): the 1-based position of find, 0 when absent, ignoring case.
    <SqliteFunction(Name:="INSTR", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Public Class JetInStr
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If IsDBNull(args(0)) Or IsDBNull(args(1)) Or IsDBNull(args(2)) Then Return DBNull.Value
            Return InStr(CInt(args(0)), CStr(args(1)), CStr(args(2)), CompareMethod.Text)
        End Function
    End Class

    Public Class OleDbParameter
        Public ParameterName As String
        Public Value As Object

        Public Sub New(ByVal name As String, ByVal value As Object)
            ParameterName = name
            Me.Value = value
        End Sub
    End Class

    Public Class OleDbCommand
        Public Connection As OleDbConnection
        Public CommandText As String
        Public CommandType As CommandType = CommandType.Text
        Public ReadOnly Parameters As New List(Of OleDbParameter)

        Public Sub New()
        End Sub

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            CommandText = sql
            Me.Connection = connection
        End Sub

        Public Function ExecuteReader(ByVal behavior As CommandBehavior) As OleDbDataReader
            Return New OleDbDataReader(Prepare().ExecuteReader(behavior))
        End Function

        ' A SQLite command left undisposed keeps its connection from closing.
        Public Function ExecuteNonQuery() As Integer
            Using cmd As SqliteCommand = Prepare()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ' The SQLite command for Jet's SQL; a stored procedure is the saved query of that name.
        ' Parameters are bound by position to the "?" marks, as OLE DB binds them.
        Friend Function Prepare() As SqliteCommand
            Dim sql As String = CommandText
            If CommandType = CommandType.StoredProcedure Then
                Using find As New SqliteCommand("SELECT SQL FROM SavedQueries WHERE Name = ?", Connection.Sqlite)
                    find.Parameters.Add(New SqliteParameter With {.Value = CommandText})
                    sql = TryCast(find.ExecuteScalar(), String)
                End Using
                If sql Is Nothing Then Throw New InvalidOperationException("No saved query named " & CommandText)
            End If
            Dim cmd As New SqliteCommand(sql.Replace("]![", "].["), Connection.Sqlite)
            For Each param As OleDbParameter In Parameters
                cmd.Parameters.Add(New SqliteParameter With {.Value = param.Value})
            Next
            Return cmd
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly fieldReader As SqliteDataReader

        Friend Sub New(ByVal reader As SqliteDataReader)
            fieldReader = reader
        End Sub

        Public Function Read() As Boolean
            Return fieldReader.Read()
        End Function

        Public Sub Close()
            fieldReader.Close()
        End Sub

        Public Function GetOrdinal(ByVal name As String) As Integer
            Return fieldReader.GetOrdinal(name)
        End Function

        Public Function IsDBNull(ByVal ordinal As Integer) As Boolean
            Return fieldReader.IsDBNull(ordinal)
        End Function

        Public Function GetString(ByVal ordinal As Integer) As String
            Return fieldReader.GetString(ordinal)
        End Function

        Public Function GetInt32(ByVal ordinal As Integer) As Integer
            Return fieldReader.GetInt32(ordinal)
        End Function

        Public Function GetDouble(ByVal ordinal As Integer) As Double
            Return fieldReader.GetDouble(ordinal)
        End Function

        Public Function GetBoolean(ByVal ordinal As Integer) As Boolean
            Return fieldReader.GetBoolean(ordinal)
        End Function

        ' As Jet gives it, a time of day alone lies on 1899-12-30.
        Public Function GetDateTime(ByVal ordinal As Integer) As Date
            Dim text As String = fieldReader.GetString(ordinal)
            Dim time As TimeSpan
            If TimeSpan.TryParse(text, CultureInfo.InvariantCulture, time) Then Return #12/30/1899#.Add(time)
            Return Date.Parse(text, CultureInfo.InvariantCulture)
        End Function

        Default Public ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                Return fieldReader(ordinal)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return fieldReader(name)
            End Get
        End Property
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly fieldCommand As OleDbCommand

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            fieldCommand = New OleDbCommand(sql, connection)
        End Sub

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Using cmd As SqliteCommand = fieldCommand.Prepare()
                Return New SqliteDataAdapter(cmd).Fill(dataTable)
            End Using
        End Function
    End Class

End Namespace
