Imports System.Collections.Specialized
Imports System.IO
Imports System.Web.UI.WebControls
Imports System.Xml
Imports Xunit

Public Class DataTests
    ''' <summary>
    ''' The relative Data Source is combined with the application's base folder by the OleDb classes
    ''' under stubs, and Test.mdb is built from Test.sql beside it when it does not exist yet.
    ''' </summary>
    Const TestDb As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=Data\Test.mdb"

    ' Once System.Web has started, Mono reads appSettings from web configuration only, so CnnString
    ' reads this test's app.config in a domain of its own.
    Public Class CnnStrings
        Inherits MarshalByRefObject

        ''' <summary>
        ''' Runs in the second domain and returns both strings as plain values, so the caller can
        ''' still check them after unloading that domain.
        ''' </summary>
        Public Function Read() As String()
            Dim cs As New CnnString
            Return {cs.GetDBCnnString(), cs.GetWRDBCnnString()}
        End Function
    End Class

    <Fact>
    Public Sub CnnStringAddsTheFileToEitherFolderForm()
        ' The new domain copies the current setup information, so CnnString reads this test's
        ' app.config rather than web configuration.
        Dim domain As AppDomain = AppDomain.CreateDomain("config", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Dim strings() As String = CType(domain.CreateInstanceAndUnwrap(GetType(CnnStrings).Assembly.FullName, GetType(CnnStrings).FullName), CnnStrings).Read()
        AppDomain.Unload(domain)
        Assert.Equal("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=C:\Data\Routing.mdb", strings(0))
        Assert.Equal("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=C:\Data\WRRouting.mdb", strings(1))
    End Sub

    <Fact>
    Public Sub TypedGettersReadValuesAndTurnNullIntoEmpty()
        Dim d As New Data(TestDb)
        ' SQLite sorts NULL lowest, so DESC puts the "full" row first and the row of nulls second.
        Dim dr As DataReader = d.GetDataReader("SELECT Name, Num, Amount, Flag, Seen FROM Things ORDER BY Name DESC")
        Assert.True(dr.Read())
        Assert.Equal("full", dr.GetStr("Name"))
        Assert.Equal(42, dr.GetInt("Num"))
        ' Ordinal 1 is Num, so the getters take either a column number or a name.
        Assert.Equal(42L, dr.GetLng(1))
        Assert.Equal(2.5, dr.GetDbl("Amount"))
        Assert.True(dr.GetBool("Flag"))
        Assert.Equal(#3/5/2024 8:30:00 AM#, dr.GetDate("Seen"))
        Assert.Equal("2024-03-05", dr.GetDateStr("Seen", "yyyy-MM-dd"))
        Assert.True(dr.Read())
        ' On the row of nulls, each getter gives its type's empty value: "", 0, False, or Nothing
        ' for the date.
        Assert.Equal("", dr.GetStr(0))
        Assert.Equal(0, dr.GetInt(1))
        Assert.Equal(0L, dr.GetLng(1))
        Assert.Equal(0.0, dr.GetDbl(2))
        Assert.False(dr.GetBool(3))
        Assert.Null(dr.GetDate(4))
        Assert.Equal("", dr.GetDateStr(4, "d"))
        Assert.False(dr.Read())
        dr.Close()
        ' The table holds just the two rows read above.
        Assert.Equal(2, d.GetDataTable("SELECT * FROM Things").Rows.Count)
        ' SQLite removes its log once no connection is left open.
        Dim log As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "Test.mdb-wal")
        Assert.False(File.Exists(log))
        ' A write goes through while a reader on the same database is still open, as with Jet.
        dr = d.GetDataReader("SELECT Name FROM Things")
        Assert.True(dr.Read())
        ' The count is 1 even though Num is already 42, because SQLite counts each matched row as
        ' changed.
        Assert.Equal(1, d.ExecuteNonQuery("UPDATE Things SET Num = 42 WHERE Name = 'full'"))
        dr.Close()
        ' Closing the reader removes the log, so the reader's connection closes with it.
        Assert.False(File.Exists(log))
    End Sub

    <Fact>
    Public Sub DropDownListsFillWithOrWithoutPromptAndSetValues()
        Dim d As New Data(TestDb)
        Dim plain As New DropDownList
        d.FillDropDownList("DistCity", "DistZip", "District", plain)
        Assert.Equal("Springfield", plain.Items(0).Text)
        Assert.Equal("62701", plain.Items(0).Value)
        Dim prompted As New DropDownList
        d.FillDropDownList("DistCity", "DistZip", "District", "DistName", prompted, "-- pick --")
        ' One district row plus the prompt item, which comes first with an empty value.
        Assert.Equal(2, prompted.Items.Count)
        Assert.Equal("", prompted.Items(0).Value)
        d.SetDropDownListValue(prompted, "62701")
        ' Index 1, because index 0 is the prompt.
        Assert.Equal(1, prompted.SelectedIndex)
        d.SetDropDownListValue(prompted, "99999")
        ' A value that no item has leaves the earlier match unselected.
        Assert.False(prompted.Items(1).Selected)
    End Sub

    <Fact>
    Public Sub SavedQueryTakesParametersAndFailsToNothing()
        Dim d As New Data(TestDb)
        ' Parameters are bound by position, so the name "@Num" is not used in matching.
        Dim dr As DataReader = d.spExecReader("qThing", New CmdParam() {New CmdParam("@Num", 42)})
        Assert.True(dr.Read())
        Assert.Equal("full", dr.GetStr("Name"))
        dr.Close()
        ' The missing saved query makes the command throw, and spExecReader turns that failure
        ' into Nothing.
        Assert.Null(d.spExecReader("qMissing", New CmdParam() {}))
    End Sub

    <Fact>
    Public Sub AppConfigReadsItsSectionAndBuildsTheBanner()
        Dim doc As New XmlDocument
        doc.LoadXml("<appConfig><add key=""MainConnectionString"" value=""" & TestDb & """ /><add key=""UserConnectionString"" value=""user"" /></appConfig>")
        ' Create gets only the section node and fills AppConfig's shared properties.
        Call New AppConfig().Create(Nothing, Nothing, doc.DocumentElement)
        Assert.Equal(TestDb, AppConfig.ConnectionString)
        Assert.Equal("user", AppConfig.UserConnectionString)
        Assert.Equal("Test District<br>1 School Rd<br>Springfield, IL. 62701<br>555-0100", AppConfig.DistrictBanner)
    End Sub

    <Fact>
    Public Sub ReadSettingFallsBackToTheDefault()
        Dim settings As New NameValueCollection From {{"Text", "abc"}, {"Yes", "yes"}, {"Half", "2.5"}, {"On", "True"}}
        Assert.Equal("abc", AppConfig.ReadSetting(settings, "Text", "x"))
        Assert.Equal("x", AppConfig.ReadSetting(settings, "Missing", "x"))
        Assert.True(AppConfig.ReadSetting(settings, "On", False))
        Assert.True(AppConfig.ReadSetting(settings, "Yes", True))
        ' "2.5" read with an Integer default gives 2, not 3.
        Assert.Equal(2, AppConfig.ReadSetting(settings, "Half", 7))
        ' Text that cannot be converted falls back to the default.
        Assert.Equal(7, AppConfig.ReadSetting(settings, "Text", 7))
    End Sub
End Class
