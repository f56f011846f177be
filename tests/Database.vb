' Starts the SQL Server stand-in once for the test run, at the port of the connection string in App.config,
' with db/schema.sql and the test seed; and the helpers that the tests share.
Public Class DatabaseFixture
    ''' <summary>
    ''' xUnit creates this fixture once for the db collection, so the server starts and both scripts
    ''' run a single time before the first test of that collection.
    ''' </summary>
    Public Sub New()
        Dim source = New Data.SqlClient.SqlConnectionStringBuilder(ConfigurationManager.AppSettings("DbConnectionStringMain")).DataSource
        ' The folder four levels above the test output is taken as the root that holds db and
        ' tests.
        Dim root = Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..")
        ' The port is the part of Data Source after the comma, so "host,14330" gives 14330; a data
        ' source with no comma makes the index fail.
        SqlServerStandIn.TdsServer.Start(CInt(source.Split(","c)(1)), {Path.Combine(root, "db", "schema.sql"), Path.Combine(root, "tests", "seed.sql")})
    End Sub
End Class

<CollectionDefinition("db")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of DatabaseFixture)
End Class

Public Module Helpers
    Public Function Request(serviceId As String, items As String, Optional dataHead As String = "", Optional password As String = "secret", Optional channel As String = "TESTCH") As String
        Return "<root><Header><ChannelId>" & channel & "</ChannelId><ChannelUserId>tester</ChannelUserId><ChannelPwd>" & password &
               "</ChannelPwd><HostUserId>u1</HostUserId><MachineRef>M1</MachineRef><ServiceId>" & serviceId &
               "</ServiceId></Header><DataBlock><DataHead>" & dataHead & "</DataHead><Data>" & items & "</Data></DataBlock></root>"
    End Function

    ' HostStatus, HostResponseCode and NumofBlocks of a reply
    Public Function Status(reply As String) As String()
        Dim doc As New XmlDocument()
        doc.LoadXml(reply)
        ' Only the first element of each tag is read, and a reply that lacks one of the three tags
        ' throws.
        Return {"HostStatus", "HostResponseCode", "NumofBlocks"}.Select(Function(tag) doc.GetElementsByTagName(tag)(0).InnerText).ToArray()
    End Function

    Public Function Token(reply As String) As Integer
        Dim doc As New XmlDocument()
        doc.LoadXml(reply)
        ' Every FAW in the token text is removed before conversion, so FAW12 gives 12.
        Return CInt(doc.GetElementsByTagName("TokenNo")(0).InnerText.Replace("FAW", ""))
    End Function

    Public Function Query(sql As String) As DataTable
        Return New NewDal().GetTableBySqlQuery(sql)
    End Function

    Public Sub SetSetting(key As String, value As String)
        Dim config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        config.AppSettings.Settings(key).Value = value
        ' Save writes the test host's own config file, and RefreshSection drops the cached
        ' appSettings, so later AppSettings reads, including those in library code, see the new
        ' value.
        config.Save()
        ConfigurationManager.RefreshSection("appSettings")
    End Sub
End Module
