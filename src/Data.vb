Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI.WebControls

''' <summary>
''' Each Param call builds a new OleDbParameter from the stored name and value.
''' </summary>
Public Class CmdParam
    Private fieldName As String
    Private fieldValue As Object

    Public Sub New(ByVal name As String, ByVal value As Object)
        fieldName = name
        fieldValue = value
    End Sub

    Public Function Param() As OleDbParameter
        Param = New OleDbParameter(fieldName, fieldValue)
    End Function

End Class

''' <summary>
''' Wraps an OleDbDataReader. The typed getters turn a database null into an empty string, 0, False
''' or Nothing instead of throwing.
''' </summary>
Public Class DataReader

    Private fieldDr As OleDbDataReader

    Public Sub New(ByVal dr As OleDbDataReader)
        fieldDr = dr
    End Sub

    '' Get a string value 
    Public Function GetStr(ByVal field As String) As String
        ' GetOrdinal throws if the column is not in the result set.
        Dim ordinal As Integer
        ordinal = fieldDr.GetOrdinal(field)
        GetStr = GetStr(ordinal)
    End Function

    Public Function GetStr(ByVal ordinal As Integer) As String
        If fieldDr.IsDBNull(ordinal) Then
            GetStr = String.Empty
        Else
            ' GetString does not convert, so the column must be a text type.
            GetStr = fieldDr.GetString(ordinal)
        End If
    End Function

    '' Get an integer value. If field is null
    '' return 0.
    Public Function GetInt(ByVal field As String) As Integer
        Dim ordinal As Integer
        ordinal = fieldDr.GetOrdinal(field)
        GetInt = GetInt(ordinal)
    End Function

    Public Function GetInt(ByVal ordinal As Integer) As Integer
        If fieldDr.IsDBNull(ordinal) Then
            GetInt = 0
        Else
            GetInt = fieldDr.GetInt32(ordinal)
        End If
    End Function

    '' Get a Long value. If field is null
    '' return 0.

    Public Function GetLng(ByVal field As String) As Long
        Dim ordinal As Integer
        ordinal = fieldDr.GetOrdinal(field)
        GetLng = GetLng(ordinal)
    End Function

    Public Function GetLng(ByVal ordinal As Integer) As Long
        If fieldDr.IsDBNull(ordinal) Then
            GetLng = 0
        Else
            ' The value is read as a 32-bit integer, so the column must be Int32. Any other type
            ' throws.
            GetLng = fieldDr.GetInt32(ordinal)
        End If
    End Function

    '' Get a double value. If field is null
    '' return 0.
    Public Function GetDbl(ByVal field As String) As Double
        Dim ordinal As Integer
        ordinal = fieldDr.GetOrdinal(field)
        GetDbl = GetDbl(ordinal)
    End Function

    Public Function GetDbl(ByVal ordinal As Integer) As Double
        If fieldDr.IsDBNull(ordinal) Then
            GetDbl = 0
        Else
            GetDbl = fieldDr.GetDouble(ordinal)
        End If
    End Function

    '' Get a boolean value. If field is null
    '' return False.
    Public Function GetBool(ByVal field As String) As Boolean
        Dim ordinal As Integer
        ordinal = fieldDr.GetOrdinal(field)
        GetBool = GetBool(ordinal)
    End Function

    Public Function GetBool(ByVal ordinal As Integer) As Boolean
        If fieldDr.IsDBNull(ordinal) Then
            GetBool = False
        Else
            GetBool = fieldDr.GetBoolean(ordinal)
        End If
    End Function

    Public Function GetBytes(ByVal field As String) As Byte()
        ' Unlike the other getters there is no null check, so the column must not be null.
        GetBytes = CType(fieldDr(field), Byte())
    End Function 'GetBytes

    '' Get a date value as a formatted date. If field is null
    '' return a zero length string.
    Public Function GetDateStr(ByVal field As String, ByVal format As String) As String
        Dim ordinal As Integer
        ordinal = fieldDr.GetOrdinal(field)
        GetDateStr = GetDateStr(ordinal, format)
    End Function

    Public Function GetDateStr(ByVal ordinal As Integer, ByVal format As String) As String
        If fieldDr.IsDBNull(ordinal) Then
            GetDateStr = ""
        Else
            GetDateStr = fieldDr.GetDateTime(ordinal).ToString(format)
        End If
    End Function

    '' Get a date value. If field is null
    '' return NULL.
    Public Function GetDate(ByVal field As String)
        Dim ordinal As Integer
        ordinal = fieldDr.GetOrdinal(field)
        GetDate = GetDate(ordinal)
    End Function

    ''' <summary>
    ''' Returns an Object: Nothing for null, otherwise a boxed DateTime. Callers must test for
    ''' Nothing.
    ''' </summary>
    Public Function GetDate(ByVal ordinal As Integer)
        If fieldDr.IsDBNull(ordinal) Then
            GetDate = Nothing
        Else
            GetDate = fieldDr.GetDateTime(ordinal)
        End If
    End Function

    Public Function Read() As Boolean
        Read = fieldDr.Read()
    End Function

    Public Sub Close()
        fieldDr.Close()
    End Sub

    Public Function IsDBNull(ByVal ordinal As Integer) As Boolean
        IsDBNull = fieldDr.IsDBNull(ordinal)
    End Function
End Class

Public Class Data

    Private fieldConnectionString As String

    Public Sub New(ByVal ConnectionString As String)
        fieldConnectionString = ConnectionString
    End Sub

    Public Function FillDropDownList(ByVal DisplayField As String, ByVal ValueField As String, ByVal SqlFrom As String, ByVal ctrl As DropDownList)
        ' Sorts by the display field.
        FillDropDownList(DisplayField, ValueField, SqlFrom, DisplayField, ctrl)
    End Function


    Public Function FillDropDownList(ByVal DisplayField As String, ByVal ValueField As String, ByVal SqlFrom As String, ByVal OrderField As String, ByVal ctrl As DropDownList)
        Dim dr As OleDbDataReader
        Dim sqlstr As String

        ' The arguments are pasted into the SQL text as written, so they must be valid column
        ' names and table expressions.
        sqlstr = "SELECT " & DisplayField & ", " & ValueField & " FROM " & SqlFrom & _
                    " ORDER BY " & OrderField
        dr = GetOleDbDataReader(sqlstr)

        Try
            Do While (dr.Read())
                ' Column 0 becomes the item text and column 1 the value. Items are appended after any
                ' the list already holds.
                ctrl.Items.Add(New ListItem(dr(0), dr(1)))
            Loop
        Finally
            dr.Close()
        End Try
        dr = Nothing

    End Function

    ''' <summary>
    '''     Fills the drop down list.
    ''' </summary>
    ''' <param name="DisplayField">Field to display in the text for the list items</param>
    ''' <param name="ValueField">Field to serve at the value for the list items.</param>
    ''' <param name="SqlFrom">Table name and any JOIN.</param>
    ''' <param name="OrderField">Field or group of fields to sort by.</param>
    ''' <param name="ctrl">dtopdown list object.</param>
    ''' <param name="BlankPrompt">message to display as the blank selection. i.e. --select a juristiction--.</param>
    ''' ----------------------------------------------------------------
    Public Function FillDropDownList(ByVal DisplayField As String, ByVal ValueField As String, ByVal SqlFrom As String, ByVal OrderField As String, ByVal ctrl As DropDownList, ByVal BlankPrompt As String)
        ' Nothing adds no prompt, while an empty string adds a blank first item. The prompt's
        ' value is empty, so it can be told apart from real rows.
        If Not (BlankPrompt Is Nothing) Then
            ctrl.Items.Add(New ListItem(BlankPrompt, String.Empty))
        End If
        Me.FillDropDownList(DisplayField, ValueField, SqlFrom, OrderField, ctrl)
    End Function

    ''' <summary>
    ''' Sets the drop down list.
    ''' </summary>
    ''' <param name="ctrl">The DropDownList object.</param>
    ''' <param name="value">The value to set the list value to</param>
    ''' ----------------------------------------------------------------
    Public Sub SetDropDownListValue(ByVal ctrl As DropDownList, ByVal value As String)
        ' We use this to reset the dropdownlist values as stored values
        ' may not be in the dropdownlist (query may return rows we don't want
        ' added to the dropdownlist, for example.)
        Dim resultItem As ListItem
        resultItem = ctrl.Items.FindByValue(value)
        ' When the value is not in the list, the selection is cleared rather than left as it was.
        If Not resultItem Is Nothing Then
            ctrl.SelectedIndex = ctrl.Items.IndexOf(resultItem)
        Else
            ctrl.SelectedIndex = -1
        End If
    End Sub

    ''' <summary>
    '''     Execute a SQL statement and return a DataReader object.
    ''' </summary>
    Public Function GetDataReader(ByVal sql As String) As DataReader
        Dim cmd As OleDbCommand
        Dim dr As DataReader

        cmd = New OleDbCommand(sql, Me.GetConnection())
        ' With CloseConnection, calling Close on the returned reader also closes the connection
        ' opened for it.
        dr = New DataReader(cmd.ExecuteReader(CommandBehavior.CloseConnection))
        GetDataReader = dr

    End Function

    Public Function GetOleDbDataReader(ByVal sql As String) As OleDbDataReader
        Dim cmd As OleDbCommand
        Dim dr As OleDbDataReader

        cmd = New OleDbCommand(sql, Me.GetConnection())
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        GetOleDbDataReader = dr

    End Function

    ''' <summary>
    '''     Execute a SQL statement.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal sql As String) As Integer
        Dim cmd As OleDbCommand

        cmd = New OleDbCommand(sql, Me.GetConnection())
        Try
            ExecuteNonQuery = cmd.ExecuteNonQuery()
        Finally
            cmd.Connection.Close()
        End Try

    End Function

    ''' <summary>
    '''     Return a OleDbConnect object.
    ''' </summary>
    Public Function GetConnection() As OleDbConnection
        Dim cnn As OleDbConnection

        ' Each call opens a new connection, and the caller owns it.
        cnn = New OleDbConnection(fieldConnectionString)
        cnn.Open()

        GetConnection = cnn
    End Function

    ''' <summary>
    '''     Return a OleDbCommand object hsving a valid connection.
    ''' </summary>
    Public Function GetCommand() As OleDbCommand
        Dim cmd As OleDbCommand

        cmd = New OleDbCommand
        cmd.Connection = Me.GetConnection

        GetCommand = cmd
    End Function

    ''' <summary>
    '''     Execute a stored procedure and return the DataReader object.
    ''' </summary>
    Public Function spExecReader(ByVal sql As String, ByVal params() As CmdParam) As DataReader
        ' Any failure, including a Nothing params array, is caught, the connection closed, and the
        ' method returns Nothing. Callers must check for Nothing.
        Dim cmd As OleDbCommand
        Dim param As CmdParam
        Dim rv As DataReader
        Dim ex As Exception

        Try

            cmd = GetCommand()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = sql

            ' OLE DB binds parameters by position, so the array order must match the procedure's
            ' parameter order.
            For Each param In params
                cmd.Parameters.Add(param.Param())
            Next

            rv = New DataReader(cmd.ExecuteReader(CommandBehavior.CloseConnection))
        Catch ex
            If Not cmd Is Nothing Then cmd.Connection.Close()
        Finally
            spExecReader = rv
        End Try

    End Function

    'Convert a sql string into a Data Table.
    Public Function GetDataTable(ByVal sqlStr As String) As DataTable
        ' Create an OleDbDataAdapter to execute the SQLstring.
        Dim cnn As OleDbConnection = GetConnection()
        Dim da As OleDbDataAdapter = New OleDbDataAdapter(sqlStr, cnn)

        ' Create a DataTable object to hold the data returned by the adapter's Fill method.
        Dim dt As DataTable = New DataTable()
        ' Fill loads every row into memory, so the table can be used after the reader is gone.
        Try
            da.Fill(dt)
        Finally
            cnn.Close()
        End Try
        GetDataTable = dt
    End Function

End Class
