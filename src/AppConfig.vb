' Reads this section's name/value settings and caches two connection strings and an HTML district
' banner in shared fields, which the read-only shared properties return. Create must have run
' before the properties are read; until then each returns Nothing. To build the banner, Create
' takes the main connection string and reads the District table through Data and DataReader. The
' ReadSetting overloads turn a missing key or a value that fails conversion into the caller's
' default.
Imports System.Web
Imports System.Configuration
Imports System.Xml
Imports System.Collections.Specialized

Public Class AppConfig
    Implements IConfigurationSectionHandler

    Private Shared fieldConnectionString As String
    Private Shared fieldUserConnectionString As String
    Private Shared fieldDistrictBanner As String

    ''' <summary>
    ''' Results go into the shared fields, so one call sets the values for every caller in the
    ''' application.
    ''' </summary>
    Public Function Create(ByVal parent As Object, ByVal configContext As Object, ByVal input As XmlNode) As Object Implements IConfigurationSectionHandler.Create
        Dim settings As NameValueCollection

        ' Any failure while parsing the section is swallowed, which leaves settings as Nothing and
        ' sends all three fields to an empty string.
        Try
            Dim baseHandler As NameValueSectionHandler = New NameValueSectionHandler
            settings = CType(baseHandler.Create(parent, configContext, input), NameValueCollection)
        Catch
        End Try

        If settings Is Nothing Then
            fieldConnectionString = ""
            fieldUserConnectionString = ""
            fieldDistrictBanner = ""
        Else
            fieldConnectionString = ReadSetting(settings, "MainConnectionString", "")
            fieldUserConnectionString = ReadSetting(settings, "UserConnectionString", "")

            ' Build the district banner
            Dim db As Data = New Data(fieldConnectionString)
            ' Only the first row is used. If the table is empty, the banner keeps whatever value
            ' it had before: Nothing on a first load.
            Dim dr As DataReader = db.GetDataReader("SELECT DistName, DistAddr1, DistAddr2, DistCity, DistState, DistZip, DistPhone FROM District")
            If dr.Read() Then
                fieldDistrictBanner = dr.GetStr(0)
                If Not dr.IsDBNull(1) Then fieldDistrictBanner = fieldDistrictBanner & "<br>" & dr.GetStr(1)
                If Not dr.IsDBNull(2) Then fieldDistrictBanner = fieldDistrictBanner & "<br>" & dr.GetStr(2)
                ' The city line appears only when city, state and zip are all non-null. For
                ' example, Springfield, IL and 62701 give "<br>Springfield, IL. 62701".
                If Not dr.IsDBNull(3) And Not dr.IsDBNull(4) And Not dr.IsDBNull(5) Then
                    fieldDistrictBanner = fieldDistrictBanner & "<br>" & dr.GetStr(3) & ", " _
                    & dr.GetStr(4) & ". " & dr.GetStr(5)
                End If
                If Not dr.IsDBNull(6) Then fieldDistrictBanner = fieldDistrictBanner & "<br>" & dr.GetStr(6)
            End If
            ' GetDataReader opened the reader with CloseConnection, so closing it here also closes
            ' the database connection.
            dr.Close()
        End If
    End Function

    Public Shared ReadOnly Property DistrictBanner() As String
        Get
            DistrictBanner = fieldDistrictBanner
        End Get
    End Property


    Public Shared ReadOnly Property ConnectionString() As String
        Get
            ConnectionString = fieldConnectionString
        End Get
    End Property

    Public Shared ReadOnly Property UserConnectionString() As String
        Get
            UserConnectionString = fieldUserConnectionString
        End Get
    End Property

    ''' <summary>
    ''' A key that is absent yields Nothing and returns the default. Any exception during lookup or
    ''' conversion also returns the default.
    ''' </summary>
    Public Shared Function ReadSetting(ByVal settings As NameValueCollection, ByVal key As String, ByVal defaultValue As String) As String
        Try
            Dim setting As Object = settings(key)
            If setting Is Nothing Then
                ReadSetting = defaultValue
            Else
                ReadSetting = CStr(setting)
            End If
        Catch
            ReadSetting = defaultValue
        End Try
    End Function

    Public Shared Function ReadSetting(ByVal settings As NameValueCollection, ByVal key As String, ByVal defaultValue As Boolean) As Boolean
        Try
            Dim setting As Object = settings(key)
            If setting Is Nothing Then
                ReadSetting = defaultValue
            Else
                ' A value such as "yes" makes CBool throw, and the Catch returns defaultValue.
                ReadSetting = CBool(setting)
            End If
        Catch
            ReadSetting = defaultValue
        End Try
    End Function

    Public Shared Function ReadSetting(ByVal settings As NameValueCollection, ByVal key As String, ByVal defaultValue As Integer) As Integer
        Try
            Dim setting As Object = settings(key)
            If setting Is Nothing Then
                ReadSetting = defaultValue
            Else
                ' A non-numeric value such as "abc" makes CInt throw and falls back to
                ' defaultValue.
                ReadSetting = CInt(setting)
            End If
        Catch
            ReadSetting = defaultValue
        End Try
    End Function

End Class
