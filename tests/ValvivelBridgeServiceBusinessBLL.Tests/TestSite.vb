Imports System.Configuration
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the folder and stand-in address of App.config, the settings file in its encrypted format,
''' export records in the three formats, and a site run the way the service runs it.
''' </summary>
Public Module TestSite
    Public ReadOnly LogLines As New List(Of String)

    Public ReadOnly ApiUrl As String = ConfigurationManager.AppSettings("APISiteURL")
    Public ReadOnly Folder As String = Directory.CreateDirectory(ConfigurationManager.AppSettings("ConfigFilePath")).FullName

    ''' <summary>Writes the settings file as the window does: JSON, DES-encrypted, Base64.</summary>
    Public Sub WriteSettings(sites As Object())
        For Each oldFile In Directory.GetFiles(Folder)
            File.Delete(oldFile)
        Next
        Dim plain = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(New With {.LogFileName = "bridge.log", .SiteList = sites}))
        Dim key = New PasswordDeriveBytes(EncryptionHelper.INIT_VECTOR, Nothing).GetBytes(8)
        Using ms As New MemoryStream()
            Using cs As New CryptoStream(ms, DES.Create().CreateEncryptor(key, Encoding.UTF8.GetBytes(EncryptionHelper.INIT_VECTOR)), CryptoStreamMode.Write)
                cs.Write(plain, 0, plain.Length)
            End Using
            File.WriteAllText(Path.Combine(Folder, "SLCloudBridgeAppSettings.config"), Convert.ToBase64String(ms.ToArray()))
        End Using
    End Sub

    ''' <summary>A site whose operator token ("1001:admin:secret>" in Base64) holds a "+".</summary>
    Public Function Site(format As String, Optional siteKey As String = "KEY1") As Object
        Return New With {.SiteName = "Main Street", .SiteKey = siteKey, .SiteCode = "1001", .SiteUsername = "admin", .SitePassword = "secret>",
                         .FileFormatType = format, .PMSDataFilePath = Path.Combine(Folder, "pti.dat"), .ResultDataFilePath = Path.Combine(Folder, "Result.dat"),
                         .SuspendUserOnlyAfterAllUnitsSuspended = True, .EnableAddingUnits = True}
    End Function

    ''' <summary>One export record; status is "R" rented, "S" suspended or "V" vacant.</summary>
    Public Function Record(format As String, unit As String, card As String, lastName As String, firstName As String, status As String, Optional userNumber As Integer = 1) As String
        Dim name = If(lastName = "", "", lastName & ", " & firstName)
        Dim tail = vbTab & "0" & vbTab & userNumber.ToString("00")
        Select Case format
            Case "PTI.DAT"
                Return " " & unit.PadRight(6) & card.PadRight(10) & "01" & If(status = "S", "1", "0") & "000000" & "000000" & name.PadRight(20) & "5551234567" & tail
            Case "DIGIGATE.FIL"
                Dim line = New String(" "c, 232).ToCharArray()
                Dim Put = Sub(at As Integer, text As String) text.CopyTo(0, line, at, text.Length)
                Put(0, unit) : Put(6, card) : Put(16, lastName) : Put(35, firstName) : Put(133, "5551234567") : Put(213, "01")
                Put(229, If(status = "S", "2", If(status = "R", "1", "0")))
                Return New String(line)
            Case Else
                Return unit.PadRight(10) & card.PadRight(10) & name.PadRight(30) & "01" & If(status = "S", "2", If(status = "R", "1", "0")) & New String(" "c, 9) & tail
        End Select
    End Function

    Public Sub LogWrite(TypeStr As String, logstr As String, logToFileOnly As Boolean)
        SyncLock LogLines
            LogLines.Add(TypeStr & "," & logstr)
        End SyncLock
    End Sub

    Public Sub LoadSites(statusList As List(Of clsAppStatusSite), processors As List(Of SitePMSDataProcessor))
        Dim logFileName As String = Nothing
        FileParser.LoadAppConfig(logFileName, statusList, processors, Sub(i, name, value, increment) Return, AddressOf LogWrite)
    End Sub

    Public Function RunFile(lines As IEnumerable(Of String)) As String()
        Return RunFiles(lines).Single()
    End Function

    ''' <summary>
    ''' Loads the settings, starts each site's processor as the service does, drops each site's export
    ''' file in place and waits for the result files. Returns each result file's lines.
    ''' </summary>
    Public Function RunFiles(ParamArray files As IEnumerable(Of String)()) As String()()
        Dim processors As New List(Of SitePMSDataProcessor)
        LoadSites(New List(Of clsAppStatusSite), processors)
        Assert.Equal(files.Length, processors.Count)
        For i = 0 To processors.Count - 1
            Dim p = processors(i)
            File.Delete(p.ResultDataFilePath)
            p.StartTask()
            File.WriteAllLines(p.PMSDataFilePath & ".tmp", files(i))
            File.Move(p.PMSDataFilePath & ".tmp", p.PMSDataFilePath)
        Next
        Dim deadline = Now.AddSeconds(60)
        While processors.Any(Function(p) Not File.Exists(p.ResultDataFilePath) Or File.Exists(p.PMSDataFilePath & ".proc") Or File.Exists(p.PMSDataFilePath))
            Assert.True(Now < deadline, "the export file was not processed")
            Threading.Thread.Sleep(200)
        End While
        processors.ForEach(Sub(p) p.CancelTask = True)
        Threading.Thread.Sleep(1500)
        Return processors.Select(Function(p) File.ReadAllLines(p.ResultDataFilePath)).ToArray()
    End Function
End Module
