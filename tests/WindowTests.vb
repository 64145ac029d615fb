Imports System.IO

''' <summary>The start, the settings and the window's controls.</summary>
<Collection("stand-in")>
Public Class WindowTests

    ''' <summary>
    ''' The shared default settings object, so whatever the form saves through its controls shows
    ''' here and stays for later tests in the collection.
    ''' </summary>
    Private ReadOnly settings As Global.ExportPlanetdata.My.MySettings = Global.ExportPlanetdata.My.MySettings.Default

    <Fact>
    Public Sub StartOpensTheWindowFilledFromTheSettingsAndLogsLoad()
        Dim form = OpenForm()
        Assert.True(form.Visible)
        Assert.Equal({"操作", "确定", "取消", "账号名称"}, {form.YGroupBox1.Text, form.YnButtonOK.Text, form.YnButtonCancel.Text, form.Label1.Text})
        With form.UserControlDatabase1
            Assert.Equal({settings.dbAddr, settings.dbPort.ToString(), settings.dbUser, settings.dbPass}, {.DBAddr, .DBPort.ToString(), .DBUsername, .DBPass})
        End With
        ' The load entry reaches the box while messages are pumped, so the test waits up to 60
        ' seconds for it.
        Assert.True(WaitFor(Function() form.RichTextBox1.Lines.Contains("load")))
        ' The wildcard after today's date matches any suffix the log writer adds to the file name.
        Dim logs = Directory.GetFiles(Application.StartupPath, "ExportPlanetdatalog-" & Today.ToString("yyyy-MM-dd") & "*.log")
        Assert.Contains(logs, Function(log) File.ReadAllText(log).Contains("load"))
    End Sub

    <Fact>
    Public Sub DatabaseSettingSavedThroughTheControlIsWhatTheNextStartLoads()
        Dim form = OpenForm()
        TypeDatabaseField(form, 2, "exporter")
        ' A new settings object loads what was saved, as the next start does.
        Assert.Equal("exporter", New Global.ExportPlanetdata.My.MySettings().dbUser)
        ' Puts the user back so later tests and the next start see the usual value.
        TypeDatabaseField(form, 2, "sa")
    End Sub

    <Fact>
    Public Sub PickedPeriodIsTheStartAndEndTimeAndTheTextsFollowIt()
        Dim form = OpenForm()
        Dim pickers = form.UserControlDateTimePicker1.Controls.OfType(Of DateTimePicker)().ToArray()
        ' The first picker sets the start time and the second sets the end time.
        pickers(0).Value = New Date(2017, 4, 1, 8, 30, 0)
        pickers(1).Value = New Date(2017, 5, 31, 18, 45, 0)
        With form.UserControlDateTimePicker1
            Assert.Equal(New Date(2017, 4, 1, 8, 30, 0), .StartTime)
            Assert.Equal(New Date(2017, 5, 31, 18, 45, 0), .EndTime)
            Assert.Equal("从2017年04月01日08时30分开始", .StartTimeString)
            Assert.Equal("到2017年05月31日18时45分结束", .EndTimeString)
            ' The total text has today's date as the report date, followed by the start and end
            ' texts joined together.
            Assert.Equal("报表时间为：" & Today.ToString("yyyy年MM月dd日") & "，报表数据从2017年04月01日08时30分开始到2017年05月31日18时45分结束", .ReportTotalString)
        End With
    End Sub

    <Fact>
    Public Sub DatabaseValueTypedReachesTheSettingsAndBothConnectionStringsButAPortThatIsNoNumberDoesNot()
        Dim form = OpenForm()
        TypeDatabaseField(form, 1, "4133")
        TypeDatabaseField(form, 0, "dbhost")
        Assert.Equal("dbhost", settings.dbAddr)
        ' Both strings use the same address, port, user and password and differ only in the
        ' catalog, serverDataNew or gpsLocation.
        Assert.Equal("server=TCP:dbhost,4133;Initial Catalog=serverDataNew;Persist Security Info=True;User ID=" & settings.dbUser & ";pwd=" & settings.dbPass,
                     Field(form, "DatabaseConnectionString"))
        Assert.Equal("server=TCP:dbhost,4133;Initial Catalog=gpsLocation;Persist Security Info=True;User ID=" & settings.dbUser & ";pwd=" & settings.dbPass,
                     Field(form, "addrDatabaseConnectionString"))

        ' "41x" is not a number, so the setting, the connection string and the control's DBPort
        ' keep 4133. The address typed next does not reach the settings either.
        TypeDatabaseField(form, 1, "41x")
        TypeDatabaseField(form, 0, "otherhost")
        Assert.Equal({"dbhost", "4133"}, {settings.dbAddr, settings.dbPort.ToString()})
        Assert.StartsWith("server=TCP:dbhost,4133;", CStr(Field(form, "DatabaseConnectionString")))
        Assert.Equal(4133, form.UserControlDatabase1.DBPort)
        ' Points the form back at the fixture's server on its port, because later tests in the
        ' collection share these settings.
        UseStandIn(form)
    End Sub
End Class
