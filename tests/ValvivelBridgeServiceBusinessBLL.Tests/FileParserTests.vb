Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Checks how LoadAppConfig turns the encrypted settings file into status entries and processors.
''' </summary>
Public Class FileParserTests
    <Fact>
    Public Sub LoadAppConfig_builds_one_processor_per_site_and_moves_a_shared_export_file_for_the_later_site()
        ' Both sites get the same pti.dat path from Site. The second site differs only in its name
        ' and the vacate flag.
        Dim second = JObject.FromObject(Site("DIGIGATE.FIL"))
        second("SiteName") = "Second Street"
        second("EnableVacateConflictedTenants") = False
        WriteSettings({Site("PTI.DAT"), second})
        Dim statusList As New List(Of clsAppStatusSite)
        Dim processors As New List(Of SitePMSDataProcessor)

        LoadSites(statusList, processors)

        Assert.Equal({"Main Street", "Second Street"}, statusList.Select(Function(s) s.SiteName))
        Assert.All(statusList, Sub(s) Assert.Equal("Idle", s.State))
        ' The first processor keeps the shared export file and gets a copy path with "2" appended.
        ' That copy path is the second processor's input, so the file is handed on to the later
        ' site.
        Dim exportFile = Path.Combine(Folder, "pti.dat")
        Assert.Equal(exportFile, processors(0).PMSDataFilePath)
        Assert.Equal(exportFile & "2", processors(0).StorLogixInterfaceCopyFilePath)
        Assert.Equal(exportFile & "2", processors(1).PMSDataFilePath)
        ' StatusListIndex ties each processor to its status entry by position.
        Assert.Equal({0, 1}, processors.Select(Function(p) p.StatusListIndex))
        Assert.Equal(ApiUrl, processors(1).APISiteURL)
        Assert.Equal({True, False}, processors.Select(Function(p) p.EnableVacateConflictedTenants))
        ' After loading, the settings file on disk must still decrypt to text ending in a JSON
        ' closing brace.
        Assert.EndsWith("}", EncryptionHelper.Decrypt(File.ReadAllText(Path.Combine(Folder, "SLCloudBridgeAppSettings.config"))), StringComparison.Ordinal)
    End Sub
End Class
