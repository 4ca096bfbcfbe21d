' Stand-in for ADO's Recordset (a COM class that can't be had here): just what Default.aspx.vb
' calls. Open runs the SQL through the OLE DB replacement and keeps the rows for AspMap's AddRelate.
Imports System.Data
Imports System.Data.OleDb

Namespace Global.ADODB

    Public Enum CursorLocationEnum
        adUseServer = 2
        adUseClient = 3
    End Enum

    Public Enum CursorTypeEnum
        adOpenKeyset = 1
    End Enum

    Public Enum LockTypeEnum
        adLockReadOnly = 1
    End Enum

    Public Enum CommandTypeEnum
        adCmdText = 1
    End Enum

    Public Class Recordset
        Public CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer
        ' The rows that Open read.
        Public Rows As DataTable

        Public Sub Open(ByVal source As Object, ByVal activeConnection As Object, ByVal cursorType As CursorTypeEnum, ByVal lockType As LockTypeEnum, ByVal options As CommandTypeEnum)
            Dim cnn As New OleDbConnection(CStr(activeConnection))
            cnn.Open()
            Rows = New DataTable()
            Try
                Call New OleDbDataAdapter(CStr(source), cnn).Fill(Rows)
            Finally
                cnn.Close()
            End Try
        End Sub
    End Class

End Namespace
