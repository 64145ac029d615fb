Imports System.Data.SqlClient
Imports System.IO
Imports Ionic.Zip
Imports OfficeOpenXml
Imports WindowsControlLibrary

''' <summary>The account lookup, the reads and the export, through Form1 and the SQL Server stand-in.</summary>
<Collection("stand-in")>
Public Class ExportTests

    ''' <summary>
    ''' Every test starts here, so the form reads from the test server's catalogs with the given
    ''' account typed into its user field.
    ''' </summary>
    Private Shared Function OpenFormOnStandIn(account As String) As Form1
        Dim form = OpenForm()
        UseStandIn(form)
        form.TextBoxUserAccount.Text = account
        Return form
    End Function

    ''' <summary>Presses 确定 and returns the text of the message box it shows, closing it; Nothing when none shows.</summary>
    Private Shared Function PressOkAndReadMessageBox(form As Form1) As String
        Dim message As String = Nothing
        ' The message box is modal, so PerformClick does not return until it closes; this timer
        ' ticks inside the loop the box runs on the UI thread, finds the box and closes it.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   ' Any open form other than Form1 is taken to be the message
                                   ' box.
                                   Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) TypeOf f IsNot Form1)
                                   If box Is Nothing Then Return
                                   timer.Stop()
                                   ' The box's text is taken from its private string fields,
                                   ' picking the one that starts with 用户名, the prefix of the
                                   ' not-found message.
                                   message = box.GetType().GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                                       Select(Function(f) TryCast(f.GetValue(box), String)).FirstOrDefault(Function(text) text?.StartsWith("用户名"))
                                   box.Close()
                               End Sub
        timer.Start()
        form.YnButtonOK.PerformClick()
        ' When no box showed, the timer is still running and Dispose stops it, so message stays
        ' Nothing.
        timer.Dispose()
        Return message
    End Function

    Private Shared Function ZipLine(form As Form1) As String
        ' The zip's path is logged as a line of its own, so its presence marks that the export
        ' finished.
        Return form.RichTextBox1.Lines.FirstOrDefault(Function(line) line.EndsWith(".zip"))
    End Function

    Private Shared Function ReadRows(path As String) As List(Of Object())
        Using package As New ExcelPackage(New FileInfo(path))
            Dim sheet = package.Workbook.Worksheets("历史数据")
            ' Reads row 1 to the last used row, eight columns each, so rows(0) is the title,
            ' rows(1) the header, and data start at rows(2).
            Return Enumerable.Range(1, sheet.Dimension.End.Row).Select(Function(row) Enumerable.Range(1, 8).Select(Function(column) sheet.Cells(row, column).Value).ToArray()).ToList()
        End Using
    End Function

    <Fact>
    Public Sub UnknownOrEmptyAccountIsReportedAndNothingIsExported()
        ' An empty account must be refused just like an unknown one.
        For Each account In {"nobody", ""}
            Dim form = OpenFormOnStandIn(account)
            Assert.Equal(String.Format("用户名{0}没有找到，请重新输入", account), PressOkAndReadMessageBox(form))
            ' Seeing the first export step within the wait would mean the export ran despite the
            ' refusal.
            Assert.False(WaitFor(Function() form.RichTextBox1.Text.Contains("开始生成"), 2))
        Next
    End Sub

    <Fact>
    Public Sub VehiclesRecordsAndAddressesAreReadFromTheCatalogs()
        Dim form = OpenFormOnStandIn("demo")
        Using conn As New SqlConnection(CStr(Field(form, "DatabaseConnectionString")))
            conn.Open()
            Dim vehicles = New ClassVehicleInfoManager().GetVehicleListByUsername("demo", conn, True, True)
            Assert.Equal({"1 粤A10001 一队 0.5", "2 粤A10002 二队 2"}, vehicles.Select(Function(v) $"{v.Vsn} {v.VehicleNO} {v.groupName} {v.fullCostOil:0.##}"))
            Dim planet As New ClassPlanetDataManager
            ' April 2017 holds vehicle 1's three records, returned in time order.
            Dim april = planet.GetPlanetDataByVehicleSn(1, conn, New Date(2017, 4, 1), New Date(2017, 4, 30, 23, 59, 59), "", False, True, False)
            Assert.Equal({"T1001 2017-04-10 08:00 113.264 23.129 10", "T1001 2017-04-10 08:10 113.274 23.129 12", "T1001 2017-04-10 08:20 113.274 23.139 14"},
                         april.Select(Function(m) $"{m.MyTerminalID} {m.MyRecTime:yyyy-MM-dd HH:mm} {m.MyRecLongtitude} {m.MyRecLatitude} {m.Oil}"))
            ' A month without records gives Nothing, not an empty list.
            Assert.Null(planet.GetPlanetDataByVehicleSn(2, conn, New Date(2017, 5, 1), New Date(2017, 5, 31, 23, 59, 59), "", False, True, False))

            Dim addrManager As New ClassAddrManager
            addrManager.LoadAddrHash(CStr(Field(form, "addrDatabaseConnectionString")))
            ' The second record lies 0.01 degree from every stored address, outside the rectangle.
            Assert.Equal({"广州市越秀区解放中路", "", "广州市越秀区东风中路"},
                         form.GetAddr(april, addrManager, CStr(Field(form, "addrDatabaseConnectionString"))).Select(Function(m) m.Tag))
        End Using
    End Sub

    <Fact>
    Public Sub ExportWritesAnXlsxPerVehicleAndMonthInGroupFoldersAndZipsThem()
        Dim form = OpenFormOnStandIn("demo")
        ' April to May covers two months, so each of the two vehicles gets one file per month:
        ' four files.
        form.UserControlDateTimePicker1.StartTime = New Date(2017, 4, 1)
        form.UserControlDateTimePicker1.EndTime = New Date(2017, 5, 31, 23, 59, 59)
        form.ProgressBar1.Value = 100
        Control.CheckForIllegalCrossThreadCalls = True ' as under a debugger: the export must touch the window from its thread only
        form.YnButtonOK.PerformClick()
        Assert.True(WaitFor(Function() ZipLine(form) IsNot Nothing), form.RichTextBox1.Text)

        Dim zipPath = ZipLine(form).Replace("\", "/")
        Dim folder = zipPath.Substring(0, zipPath.Length - ".zip".Length)
        Dim files = {"一队/粤A10001-201704.xlsx", "一队/粤A10001-201705.xlsx", "二队/粤A10002-201704.xlsx", "二队/粤A10002-201705.xlsx"}
        Assert.All(files, Sub(f) Assert.True(File.Exists(Path.Combine(folder, f)), f))
        Using zip = ZipFile.Read(zipPath)
            Assert.Equal(files, zip.Entries.Where(Function(e) Not e.IsDirectory).Select(Function(e) e.FileName).OrderBy(Function(name) name, StringComparer.Ordinal))
        End Using

        Dim rows = ReadRows(Path.Combine(folder, files(0)))
        ' The title uses the month piece's own bounds: the April piece ends at 2017-04-30
        ' 23:59:59, shown to the minute as 2359.
        Assert.Equal("从201704010000到201704302359历史数据", rows(0)(0))
        Assert.Equal({"时间", "车牌号", "分组", "经度", "纬度", "油量", "里程", "地址"}, rows(1))
        ' Five rows: the title, the header and the three April records.
        Assert.Equal(5, rows.Count)
        ' Oil is scaled by fullCostOil 0.5; the distance runs on from the first point (1.0228 km, then 1.1119 km more).
        Assert.Equal({"2017-04-10 08:00:00", "粤A10001", "一队", "5", "0", "广州市越秀区解放中路"}, {rows(2)(0), rows(2)(1), rows(2)(2), rows(2)(5), rows(2)(6), rows(2)(7)}.Select(AddressOf Convert.ToString))
        ' The distance is cumulative: 1.0228 rounds to 1.02, and 1.0228 + 1.1119 = 2.1347 rounds
        ' to 2.13.
        Assert.Equal({"1.02", "2.13"}, {rows(3)(6), rows(4)(6)}.Select(Function(v) CDec(v).ToString("0.00")))
        Assert.Equal("广州市越秀区东风中路", rows(4)(7))
        ' A month without records gets one placeholder row.
        Dim placeholder = ReadRows(Path.Combine(folder, files(3)))
        ' Three rows: the title, the header and the placeholder, since vehicle 2 has no May
        ' records.
        Assert.Equal(3, placeholder.Count)
        ' The placeholder's time cell is empty and its distance is 0.
        Assert.Equal({"", "粤A10002", "二队", "0"}, {placeholder(2)(0), placeholder(2)(1), placeholder(2)(2), placeholder(2)(6)}.Select(AddressOf Convert.ToString))

        Dim steps = {"开始生成，调用地址库", "调用地址库结束，开始初始化", "初始化完成，开始生成数据....", "全部生成完成，正在生成压缩文件", "压缩文件生成完成，文件为："}
        Assert.All(steps, Sub(s) Assert.Contains(s, form.RichTextBox1.Lines))
        Dim logs = Directory.GetFiles(Application.StartupPath, "ExportPlanetdatalog-*.log")
        Assert.Contains(logs, Function(log) File.ReadAllText(log).Contains(ZipLine(form)))
        Assert.Equal(0, form.ProgressBar1.Value) ' no vehicle-month is left pending
    End Sub

    <Fact>
    Public Sub CancelStopsTheExportWithoutAZipAndTheNextOkExportsAgain()
        Dim form = OpenFormOnStandIn("demo")
        Dim exeFolder = Path.GetDirectoryName(GetType(Form1).Assembly.Location)
        Dim zipsBefore = Directory.GetFiles(exeFolder, "*.zip").Length
        form.YnButtonOK.PerformClick()
        ' Cancel is pressed right after OK, while the export is still under way.
        form.YnButtonCancel.PerformClick()
        Assert.True(WaitFor(Function() form.RichTextBox1.Lines.Contains("已取消")))
        ' No zip line may appear during the wait that follows the cancel.
        Assert.False(WaitFor(Function() ZipLine(form) IsNot Nothing, 3))
        ' The count of zip files beside the assembly must not change, so a cancelled export leaves
        ' no zip behind.
        Assert.Equal(zipsBefore, Directory.GetFiles(exeFolder, "*.zip").Length)

        ' A second OK must run a full export to the zip, so cancelling has to leave the form able
        ' to start again.
        form.YnButtonOK.PerformClick()
        Assert.True(WaitFor(Function() ZipLine(form) IsNot Nothing), form.RichTextBox1.Text)
    End Sub
End Class
