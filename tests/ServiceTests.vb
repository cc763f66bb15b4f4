Imports System.Collections.Specialized
Imports System.IO
Imports System.Reflection
Imports Datacubist.simplebim.Developer.Desktop.Ribbon
Imports Infragistics.Documents.Excel
Imports Seltator.Simplebim.Addon.SeltaDex

''' <summary>The jobs that talk to the LCA service, against the service stand-in.</summary>
Public Class ServiceTests
    Implements IClassFixture(Of ServiceFixture)
    ''' <summary>
    ''' One fixture instance, and so one service process, serves every test of this class.
    ''' </summary>
    Private ReadOnly _service As ServiceFixture

    Public Sub New(service As ServiceFixture)
        _service = service
    End Sub

    Private Shared ReadOnly IniPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Modules", "SeltaDex.ini")

    ''' <summary>
    ''' The settings reader takes its argument ByRef, so the method is found with MakeByRefType.
    ''' Invoke writes the new value back into args, and that value is copied out.
    ''' </summary>
    Private Shared Function LoadSettings(ByRef settings As OneClickSettings) As Boolean
        Dim method = GetType(ModelViewSeltaDex).GetMethod("TryLoadSeltaDexSettingsFromFile", BindingFlags.NonPublic Or BindingFlags.Instance,
                                                          Nothing, {GetType(OneClickSettings).MakeByRefType()}, Nothing)
        Dim args As Object() = {settings}
        Dim result = CBool(method.Invoke(New ModelViewSeltaDex, args))
        settings = DirectCast(args(0), OneClickSettings)
        Return result
    End Function

    Private Shared Function Settings() As OneClickSettings
        Dim result As New OneClickSettings
        Assert.True(LoadSettings(result))
        ' The API type keeps its addresses in shared fields, so each call sets them from the ini
        ' before any upload, login or poll.
        OptimiWebServiceAPI.ApiUrlBase = result.postUrl
        OptimiWebServiceAPI.ApiUrlLogin = result.loginUrl
        Return result
    End Function

    ''' <summary>A material sheet as the export writes it: one row of 2 m³ of brick.</summary>
    Private Shared Function MaterialSheet() As String
        Dim workbook As New Workbook(WorkbookFormat.Excel97To2003)
        Dim sheet = workbook.Worksheets.Add("DATA")
        ' Twelve values laid out six per row: i \ 6 gives the row and i Mod 6 the column, so i = 7
        ' puts "Brick" in row 1, column 1.
        Dim values As Object() = {"CLASS", "IFCMATERIAL", "QUANTITY", "QTY_TYPE", "THICKNESS", "VOLUME_M3", "WALL", "Brick", 2.0, "M3", 200.0, 2.0}
        For i = 0 To values.Length - 1
            sheet.Rows(i \ 6).Cells(i Mod 6).Value = values(i)
        Next
        Dim file = Path.Combine(Host.NewFolder(), "materials.xls")
        workbook.Save(file, Nothing)
        Return file
    End Function

    Private Shared Function Upload(file As String, fileToken As String, calculate As Boolean, login As OptimiWebServiceAPI.LoginResult, ByRef stored As String) As Boolean
        Dim parameters As New NameValueCollection From {{"fileToken", fileToken}, {"securityToken", "<SECURITY_TOKEN>"},
            {"APICalculation", If(calculate, "TRUE", "FALSE")}, {"APIIndicator", "lcaMaterials"}, {"APINoFiltering", "TRUE"}}
        ' calculate only switches APICalculation between TRUE and FALSE; the other parameters are
        ' fixed.
        Return OptimiWebServiceAPI.TryAddModel(parameters, file, "materials.xls", "importFile", "application/vnd.ms-excel", login, Settings(), stored)
    End Function

    <Fact>
    Public Sub LoggingInCalculatesAndLoadsTheResultsAndANewHostRemembersTheUser()
        ' Both runs share this folder, so the second host run sees what the first one remembered.
        Dim config = Host.NewFolder()

        Dim output = Host.Run(config, "sample.model", "text Login_User alice", "text Login_Pwd secret", "check Login_ShowPwd on", "tool LOGIN", "dump")

        ' Each line shows a group with its rows and resolved properties; the window joins two
        ' materials and has no CO2e, so its intensity is No Value.
        Assert.Contains("  EXTERNAL WALL / Brick / 100mm: rows #1; Class=EXTERNAL WALL | Material Name=Brick | CO2e=390 | Impact %=2.6 | CO2e intensity=390 | Intensity=2nd Highest |", output)
        Assert.Contains("  BEAM / Steel S355 / 250mm: rows #10; Class=BEAM | Material Name=Steel S355 | CO2e=9075 | Impact %=60.6 | CO2e intensity=12100 | Intensity=Highest |", output)
        Assert.Contains("  Window / Glass|Timber C24: rows #18 #19; Class=Window | Material Name=Glass|Timber C24 | Impact %=0 | Intensity=No Value |", output)
        ' The password is shown in the clear because the show-password check was set on.
        Assert.Contains("Ribbon: Login_User=alice | Login_Pwd=secret; disabled: " & Environment.NewLine, output)
        ' The new run, which did no login, masks the password and keeps publishing results
        ' disabled.
        Assert.Contains("Ribbon: Login_User=alice | Login_Pwd=******; disabled: PUBLISH_360OPTIMI_RESULTS", Host.Run(config, "sample.model", "dump"))
    End Sub

    <Fact>
    Public Sub PublishingResultsAgainSendsTheEditedTableAndReplacesTheResults()
        ' Row #8 is edited after login, so the second publish sends the edited table.
        Dim output = Host.Run(Host.NewFolder(), "sample.model", "text Login_User alice", "text Login_Pwd secret", "tool LOGIN",
                              "set #8 SOLIDITYUSER 50", "tool PUBLISH_360OPTIMI_RESULTS", "dump")

        Dim floor = output.Split({Environment.NewLine}, StringSplitOptions.None).Where(Function(line) line.StartsWith("  FLOOR / Concrete C30/37")).ToList()
        ' Exactly one floor line must remain, so the new results replaced the old ones rather than
        ' being added.
        Assert.Single(floor)
        Assert.Contains("| CO2e=3900 | Impact %=26 | CO2e intensity=520 |", floor(0))
    End Sub

    <Fact>
    Public Sub SendingUploadsTheMaterialsWithoutCalculationAndRemovesTheTemporaryFile()
        Dim temporary = Path.Combine(Path.GetTempPath(), "Datacubist", "SeltaDex")
        Dim before = If(Directory.Exists(temporary), Directory.GetFiles(temporary), {})
        ' Service lines counted before the run are skipped, so only this upload's line is
        ' considered.
        Dim logged = _service.Lines().Count

        Dim output = Host.Run(Host.NewFolder(), "sample.model", "tool PUBLISH_360OPTIMI")

        ' The run has no login, so the job reports a failure, yet the upload still reaches the
        ' service.
        Assert.Contains("SeltaDex® failed with the following message:", output)
        Dim upload = _service.WaitForLine(logged, "stored ")
        Assert.DoesNotContain("to calculate", upload)
        ' The service's line is "stored " followed by the path; those 7 characters are cut off to
        ' load the stored workbook.
        Assert.Equal("CLASS", Workbook.Load(upload.Substring(7), Nothing).Worksheets(0).Rows(0).Cells(0).Value)
        ' The job's temporary folder must hold the same files as before, so the export was
        ' deleted.
        Assert.Equal(before, Directory.GetFiles(temporary))
    End Sub

    <Fact>
    Public Sub AWrongPasswordShowsTheServiceAnswerAndTheFailedLoginLinkAndKeepsTheResultButtonsDisabled()
        ' A bare view with no player; its ribbon tools exist without any model.
        Dim view As New ModelViewSeltaDex
        Dim tools = view.GetRibbonTabs().SelectMany(Function(tab) tab.Groups).SelectMany(Function(group) group.Tools).ToList()
        tools.OfType(Of RibbonTextBox).Single(Function(box) box.Key = "Login_User").Text = "alice"
        tools.OfType(Of RibbonTextBox).Single(Function(box) box.Key = "Login_Pwd").Text = "wrong"

        ' The closer dismisses the failure dialog while recording its title and link.
        Using closer As New DialogCloser
            view.RibbonToolClick("SELTADEX_RESULTS", "LOGIN")
            Assert.Equal({"(403): Invalid user name or password"}, closer.Titles)
            Assert.Equal({"http://127.0.0.1:8471/login?failed=true"}, closer.Links)
        End Using
        Assert.False(tools.Single(Function(tool) tool.Key = "VISUALIZE").Enabled)
        Assert.False(tools.Single(Function(tool) tool.Key = "PUBLISH_360OPTIMI_RESULTS").Enabled)
    End Sub

    <Fact>
    Public Sub TheServiceReceivesTheUploadedFileAndCalculatingNeedsALogin()
        Dim file = MaterialSheet()
        Dim stored As String = Nothing

        ' Without a login, an upload that does not ask for calculation succeeds, and the service
        ' keeps an exact copy of the bytes.
        Assert.True(Upload(file, "T-UPLOAD", False, Nothing, stored))
        Assert.EndsWith("_materials.xls", stored)
        Assert.Equal(IO.File.ReadAllBytes(file), IO.File.ReadAllBytes(stored))
        Using closer As New DialogCloser
            ' Asking for calculation without a login fails with the service's 401 shown in the
            ' dialog.
            Assert.False(Upload(file, "T-UPLOAD", True, Nothing, stored))
            Assert.Equal({"Automated data sending failed ((401): Unauthorized)"}, closer.Titles)
        End Using
    End Sub

    <Fact>
    Public Sub PollingWaitsWhileTheResultsAreNotReadyAndFailsAtAnUnknownTokenOrAFileItCannotWrite()
        Dim login As OptimiWebServiceAPI.LoginResult = Nothing
        Assert.True(OptimiWebServiceAPI.TryLogin(login, "alice", "secret", Settings()))
        Dim stored As String = Nothing
        Assert.True(Upload(MaterialSheet(), "T-POLL", True, login, stored))
        Dim results = Path.Combine(Host.NewFolder(), "results.xls")
        Dim code As Integer

        ' The call returns True and has written the results, although the last status code it
        ' reports is 404.
        Assert.True(OptimiWebServiceAPI.TryGetResults(Settings(), "T-POLL", "<SECURITY_TOKEN>", results, login, False, code))
        Assert.Equal(404, code)
        Dim row = Workbook.Load(results, Nothing).Worksheets(0).Rows(1)
        ' Columns 3 and 4 are left out of the comparison.
        Assert.Equal({"WALL", "Brick", "200", "Success", "780", "390", "EF-BRICK"},
                     {0, 1, 2, 5, 6, 7, 8}.Select(Function(column) Convert.ToString(row.Cells(column).Value)))
        Using closer As New DialogCloser
            ' An unknown token ends with code 410 and a dialog quoting the service's answer.
            Assert.False(OptimiWebServiceAPI.TryGetResults(Settings(), "T-UNKNOWN", "<SECURITY_TOKEN>", results, login, False, code))
            Assert.Equal(410, code)
            ' The target folder does not exist, so writing fails; that dialog carries no status
            ' code.
            Dim unwritable = Path.Combine(Path.GetDirectoryName(results), "missing", "results.xls")
            Assert.False(OptimiWebServiceAPI.TryGetResults(Settings(), "T-POLL", "<SECURITY_TOKEN>", unwritable, login, False, code))
            Assert.Equal({"Automated data sending failed ((410): No file with this token)", "Automated data sending failed"}, closer.Titles)
        End Using
    End Sub

    <Fact>
    Public Sub TheSettingsFileNeedsEveryAddressAndMessageAndMayLetResultsBeLoadedManually()
        ' The ini is changed in place below, so its text is kept and written back in Finally, with
        ' the console writer restored there too.
        Dim original = IO.File.ReadAllText(IniPath)
        Dim console As New StringWriter
        Dim output = System.Console.Out
        Try
            Dim settings As New OneClickSettings
            Assert.True(LoadSettings(settings))
            Assert.True(settings.loadManually)
            Assert.Equal("http://127.0.0.1:8471/material?id", settings.materialDetailsUrl)
            ' With valid settings the tool goes on to open a page, and that attempt throws
            ' Win32Exception here.
            Assert.Throws(Of ComponentModel.Win32Exception)(Sub() Call New ModelViewSeltaDex().RibbonToolClick("SELTADEX_PREPARE", "GOTO_360OPTIMI"))

            ' Any value other than TRUE turns manual loading off.
            IO.File.WriteAllText(IniPath, original.Replace("load_manually=TRUE", "load_manually=no"))
            settings = New OneClickSettings
            Assert.True(LoadSettings(settings))
            Assert.False(settings.loadManually)

            ' Renaming the key makes loading fail, but values read before the failure, such as the
            ' upload address, are already set.
            IO.File.WriteAllText(IniPath, original.Replace("Commit=", "Commitment="))
            settings = New OneClickSettings
            Assert.False(LoadSettings(settings))
            Assert.Equal("http://127.0.0.1:8471/api/upload", settings.postUrl)
            System.Console.SetOut(console)
            ' With unreadable settings the tool prints a message instead of throwing.
            Call New ModelViewSeltaDex().RibbonToolClick("SELTADEX_PREPARE", "GOTO_360OPTIMI")
            Assert.Contains("SeltaDex® failed to read settings file", console.ToString())
        Finally
            System.Console.SetOut(output)
            IO.File.WriteAllText(IniPath, original)
        End Try
    End Sub

End Class
