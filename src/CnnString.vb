' Builds Jet OLE DB connection strings for two Access database files. Each folder path comes from
' appSettings and is given a trailing backslash before the file name is appended.
Imports System.Configuration

Public Class CnnString

    Function GetDBCnnString() As String
        Dim strDBPath As String
        strDBPath = GetDBPath("ROUTING")
        GetDBCnnString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDBPath & "Routing.mdb"
    End Function

    Function GetWRDBCnnString() As String
        Dim strDBPath As String
        strDBPath = GetDBPath("WRROUTING")
        GetWRDBCnnString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDBPath & "WRRouting.mdb"
    End Function

    ''' <summary>
    ''' UCase makes the match case-insensitive. Any name other than ROUTING reads dbWRPath. A
    ''' configured "C:\data" comes back as "C:\data\".
    ''' </summary>
    Function GetDBPath(ByVal strDB As String) As String
        If UCase(strDB) = "ROUTING" Then
            GetDBPath = ConfigurationSettings.AppSettings("dbRoutingPath")
            If Right(GetDBPath, 1) <> "\" Then
                GetDBPath = GetDBPath & "\"
            End If
        Else
            GetDBPath = ConfigurationSettings.AppSettings("dbWRPath")
            If Right(GetDBPath, 1) <> "\" Then
                GetDBPath = GetDBPath & "\"
            End If
        End If
    End Function
  
End Class
