' Exports a user's vehicle track records to Excel workbooks, one per vehicle per calendar month,
' and zips the results into the program directory. The OK button looks up the user and queues
' BatchGenerate on the thread pool. BatchGenerate starts one task per vehicle-month on a shared
' task factory, and each task runs BatchGenerateVehiclePlanetYear to fetch, enrich, geocode and
' write its records. The shared generateVsnList of pending pairs drives the progress bar, and
' userCancel lets the Cancel button stop pending work. Status text and progress updates always
' reach the controls through BeginInvoke on the UI thread.
Imports System.Data.SqlClient
Imports System.Threading
Imports Ionic.Zip
Imports WindowsControlLibrary
Imports WindowsControlLibrary.Mapx

Public Class Form1
    Dim appDatabaseAddress As String
    Dim appDatabasePort As String
    Dim appDatabaseUsername As String
    Dim appDatabasePassword As String
    ''' <summary>
    ''' Catalog name for the main data database; the address lookups use a separate gpsLocation
    ''' catalog.
    ''' </summary>
    Dim dbName As String = "serverDataNew"
    Dim vehicleManager As New ClassVehicleInfoManager
    Dim DatabaseConnectionString As String
    Dim addrDatabaseConnectionString As String
    Dim userinfoManager As New ClassUserInfoManager
    Dim addrManager As New ClassAddrManager
    Dim planetManager As New ClassPlanetDataManager
    Dim myLog As New Logging.Log
    ''' <summary>
    ''' Set by the Cancel button on the UI thread and read by the background batch and its tasks,
    ''' which check it before starting new work.
    ''' </summary>
    Dim userCancel As Boolean = False
    ''' <summary>
    ''' Vehicle serial number and month start pairs still to be generated; filled by BatchGenerate
    ''' and drained by the tasks under SyncLock.
    ''' </summary>
    Dim generateVsnList As New List(Of KeyValuePair(Of Integer, Date))
    ''' <summary>
    ''' Divisor for the progress percentage, replaced by the pair count before any task starts.
    ''' </summary>
    Dim totalCount As Integer = 1

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            With myLog.DefaultFileLogWriter
                .Location = Logging.LogFileLocation.ExecutableDirectory
                .BaseFileName = "ExportPlanetdatalog"
                .LogFileCreationSchedule = Logging.LogFileCreationScheduleOption.Daily
                ' Caps each log file at 500 MB (500 × 1024 × 1024 bytes).
                .MaxFileSize = 500 * 1024 * 1024
                .Append = True
                .AutoFlush = True
                .Delimiter = "---"
                .TraceOutputOptions = TraceOptions.DateTime
            End With
            WriteProcess("load")

            With UserControlDatabase1
                .DBAddr = My.Settings.dbAddr
                .DBPass = My.Settings.dbPass
                .DBPort = My.Settings.dbPort
                .DBUsername = My.Settings.dbUser
            End With
            ' Both connection strings are built the same way again in
            ' UserControlDatabase1_valueChanged, so a format change must be made in both places.
            DatabaseConnectionString = "server=TCP:" & My.Settings.dbAddr & "," & My.Settings.dbPort & ";Initial Catalog=" & dbName & ";Persist Security Info=True;User ID=" & My.Settings.dbUser & ";pwd=" & My.Settings.dbPass
            addrDatabaseConnectionString = "server=TCP:" & My.Settings.dbAddr & "," & My.Settings.dbPort & ";Initial Catalog=gpsLocation;Persist Security Info=True;User ID=" & My.Settings.dbUser & ";pwd=" & My.Settings.dbPass

        Catch ex As Exception
            myLog.WriteException(ex, TraceEventType.Critical, "Form1_Load")
        End Try


    End Sub

    Private Sub ButtonOk_Click(sender As Object, e As EventArgs) Handles YnButtonOK.Click
        Try

            Using myConn As New SqlConnection(DatabaseConnectionString)
                myConn.Open()
                Dim userInfo As ClassUserInfo
                Dim username As String = Trim(TextBoxUserAccount.Text)
                ' The user is looked up by trimmed name on its own short-lived connection; only
                ' the found ClassUserInfo object is passed on to the worker.
                userInfo = userinfoManager.GetUserinfoByUsername(username, myConn, True)

                If userInfo Is Nothing Then
                    MessageBox.Show(String.Format("用户名{0}没有找到，请重新输入", username))
                    Return
                End If

                ' The flag is cleared before queuing so that a cancel from an earlier run does not
                ' stop this one at once.
                userCancel = False
                ' The batch runs on a thread-pool thread, so the click handler returns straight
                ' away and the form stays responsive.
                ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf BatchGenerate), userInfo)
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Public Sub BatchGenerate(ByVal userInfo As ClassUserInfo)


        Try
            WriteProcess("开始生成，调用地址库")
            ' Loads the address table into memory once per batch; GetAddrByDistance later reads
            ' from it.
            addrManager.LoadAddrHash(addrDatabaseConnectionString)

            ' This method runs off the UI thread, so the picker's dates are read through Invoke on
            ' the UI thread.
            Dim startDate As Date = Me.Invoke(New Func(Of Date)(Function() UserControlDateTimePicker1.StartTime))
            Dim endDate As Date = Me.Invoke(New Func(Of Date)(Function() UserControlDateTimePicker1.EndTime))

            WriteProcess("调用地址库结束，开始初始化")

            With My.Computer.FileSystem

                Dim directoryPath As String = My.Application.Info.DirectoryPath()
                Dim sendTime As String
                sendTime = Now().ToString("yyyyMMddHHmmss")
                Dim zippath As String = directoryPath
                ' Each run writes into a new subfolder named with the yyyyMMddHHmmss start time;
                ' the same name is reused for the zip file.
                directoryPath = directoryPath + "\" + sendTime
                If Not .DirectoryExists(directoryPath) Then
                    .CreateDirectory(directoryPath)
                End If
                Dim task As Tasks.Task
                Dim taskList As New List(Of Tasks.Task)
                Dim monthlist As New List(Of DateInMonth)
                ' GetMonthStr fills monthlist with the month periods of the chosen range; each
                ' entry's StartDate and EndDate bound one task.
                GetMonthStr(startDate, endDate, monthlist)
                ' Every task goes through this one factory, whose scheduler is built with a limit
                ' of 10.
                Dim factory As New Tasks.TaskFactory(New LimitedConcurrencyLevelTaskScheduler(10))
                Using myConn As New SqlConnection(DatabaseConnectionString)
                    myConn.Open()
                    Dim vehicleList = vehicleManager.GetVehicleListByUsername(userInfo.UserName, myConn, True, True)

                    For Each v In vehicleList
                        For Each m In monthlist
                            Dim generatePair As New KeyValuePair(Of Integer, Date)(v.Vsn, m.StartDate)
                            ' The key is the vehicle serial number plus the month start date, and
                            ' each task removes the same key when it finishes. A pair that is
                            ' already listed is not added twice.
                            If Not generateVsnList.Contains(generatePair) Then generateVsnList.Add(generatePair)
                        Next
                    Next
                    WriteProcess("初始化完成，开始生成数据....")

                    Me.Invoke(New MethodInvoker(Sub()
                                                    ProgressBar1.Maximum = 100
                                                    ProgressBar1.Minimum = 0
                                                End Sub))

                    ' Example: 4 vehicles over 3 months give 12 pairs, so each finished task
                    ' lowers the bar by about 8 points.
                    totalCount = generateVsnList.Count

                    For Each vi In vehicleList

                        ' Cancelling stops further vehicles from being queued; tasks that are
                        ' already queued check the flag again on their own.
                        If userCancel = True Then
                            WriteProcess("已取消")
                            Exit For
                        End If

                        WriteProcess(String.Format("开始生成{0}的数据", vi.VehicleNO))
                        For Each m In monthlist
                            Dim ErrorMessage As String = String.Empty
                            ' The array order is a contract: BatchGenerateVehiclePlanetYear reads
                            ' the vehicle, connection string, center SN, month start, month end,
                            ' error text, output folder, yyyyMM label and address connection
                            ' string by index 0 to 8.
                            task = factory.StartNew(AddressOf BatchGenerateVehiclePlanetYear, New Object() {vi, DatabaseConnectionString, userInfo.CenterSN, m.StartDate, m.EndDate, ErrorMessage, directoryPath, m.StartDate.ToString("yyyyMM"), addrDatabaseConnectionString})

                            taskList.Add(task)

                            If ErrorMessage.Length > 0 Then
                                WriteProcess(String.Format("生成{0}的数据错误，信息为:{1}", vi.VehicleNO, ErrorMessage))
                            End If
                        Next
                    Next
                End Using
                ' On cancel the method returns without waiting for the queued tasks or building
                ' the zip.
                If userCancel = True Then
                    WriteProcess("已取消")
                    Exit Sub
                End If
                Try
                    ' Blocks until every task ends; faults thrown inside tasks arrive here wrapped
                    ' in an AggregateException, and each inner one is logged.
                    Tasks.Task.WaitAll(taskList.ToArray)
                    WriteProcess("全部生成完成，正在生成压缩文件")
                Catch ae As AggregateException
                    For Each ie In ae.InnerExceptions
                        myLog.WriteException(ie, TraceEventType.Critical, "GetPlanetDataExport2Excel3 " + ie.Message + ie.StackTrace)
                    Next
                Catch ex As Exception
                    myLog.WriteException(ex, TraceEventType.Critical, "GetPlanetDataExport2Excel2 " + ex.Message + ex.StackTrace)
                End Try

                If userCancel = True Then
                    WriteProcess("已取消")
                    Exit Sub
                End If

                Try
                    ' The zip uses the system default text encoding, and the archive is saved
                    ' beside the run folder, not inside it.
                    Using zip As New ZipFile(System.Text.Encoding.Default)
                        zip.AddDirectory(directoryPath)
                        zip.Save(zippath + "\" + sendTime + ".zip")
                    End Using
                    WriteProcess("压缩文件生成完成，文件为：")
                    WriteProcess(zippath + "\" + sendTime + ".zip")
                Catch ex As Exception
                    myLog.WriteException(ex, TraceEventType.Critical, "GetPlanetDataExport2Excel1 " + ex.Message + ex.StackTrace)
                End Try

            End With
            userCancel = False

        Catch ex As Exception
            myLog.WriteException(ex, TraceEventType.Critical, "GetPlanetDataExport2Excel" + ex.Message + ex.StackTrace)
        End Try
    End Sub

    Private Sub BatchGenerateVehiclePlanetYear(ByVal o As Object)
        Try

            If userCancel = True Then
                WriteProcess("已取消")
                Exit Sub
            End If
            ' The casts rely on the index order set by the StartNew call in BatchGenerate.
            Dim vi As ClassVehicleInfo = o(0)
            Dim dbConnAddr As String = o(1)
            Dim centersn As Integer = o(2)
            Dim startTime As Date = o(3)
            Dim endTime As Date = o(4)
            Dim errorMessage As String = o(5)
            Dim directoryPath As String = o(6)
            Dim monthNum As String = o(7)
            Dim addrDatabaseConnString As String = o(8)
            Dim keepEvery As Integer
            Dim sendMsgList As List(Of ClassSendMsg)
            Using myConnSingle As New SqlConnection(dbConnAddr)
                myConnSingle.Open()
                ' Fetches the vehicle's records for this month period on a connection that belongs
                ' to this task, so no connection is shared between concurrent tasks.
                sendMsgList = planetManager.GetPlanetDataByVehicleSn(vi.Vsn, myConnSingle, startTime, endTime, errorMessage, False, True, False)
            End Using

            If Not sendMsgList Is Nothing Then

                ' Months with more than 5000 records are enriched and then thinned; smaller
                ' non-empty months are only enriched.
                If sendMsgList.Count > 5000 Then
                    Dim i As Integer = 0

                    ' The first record starts the running distance at 0, and each later record
                    ' gets the distance from its predecessor added to the total. Oil is scaled by
                    ' the vehicle's fullCostOil factor.
                    sendMsgList(0).Distance = 0
                    sendMsgList(i).Vno = vi.VehicleNO
                    sendMsgList(i).MyRemoteHostIP = vi.groupName
                    sendMsgList(i).Oil = sendMsgList(i).Oil * vi.fullCostOil

                    Dim totalDistance As Decimal = 0

                    For i = 1 To sendMsgList.Count - 1
                        sendMsgList(i).Vno = vi.VehicleNO
                        sendMsgList(i).MyRemoteHostIP = vi.groupName
                        sendMsgList(i).Oil = sendMsgList(i).Oil * vi.fullCostOil
                        Dim centerDistance As Decimal = GetDistance(sendMsgList(i).MyRecLongtitude, sendMsgList(i).MyRecLatitude, sendMsgList(i - 1).MyRecLongtitude, sendMsgList(i - 1).MyRecLatitude)
                        totalDistance = totalDistance + centerDistance
                        ' Distance holds the running total as text with two decimals. For example,
                        ' legs of 1.234 and 2.5 give 1.23 and then 3.73.
                        sendMsgList(i).Distance = totalDistance.ToString("f2")
                    Next

                    Dim targetSendMsgList As New List(Of ClassSendMsg)
                    ' Thins long months to roughly 5000 rows by keeping one record in every
                    ' keepEvery. For example, 12000 records give 12000 \ 5000 = 2, so about 6000
                    ' rows remain, while 5001 records give 1 and all are kept.
                    keepEvery = sendMsgList.Count \ 5000
                    If keepEvery = 0 Then keepEvery = 1
                    For Each sendMsg In sendMsgList
                        ' i is not reset here: it enters the loop equal to Count, the value the
                        ' For loop left behind. The kept records are therefore those where (Count
                        ' + index) Mod keepEvery = 0. For 12001 records, index 1 is the first one
                        ' kept.
                        If i Mod keepEvery = 0 Then
                            targetSendMsgList.Add(sendMsg)
                        End If
                        i += 1
                    Next
                    sendMsgList = targetSendMsgList
                    targetSendMsgList = Nothing
                ElseIf sendMsgList.Count > 0 Then
                    Dim i As Integer = 0
                    sendMsgList(0).Distance = 0
                    sendMsgList(i).Vno = vi.VehicleNO
                    sendMsgList(i).MyRemoteHostIP = vi.groupName
                    sendMsgList(i).Oil = sendMsgList(i).Oil * vi.fullCostOil
                    Dim totalDistance As Decimal = 0
                    For i = 1 To sendMsgList.Count - 1
                        sendMsgList(i).Vno = vi.VehicleNO
                        sendMsgList(i).MyRemoteHostIP = vi.groupName
                        sendMsgList(i).Oil = sendMsgList(i).Oil * vi.fullCostOil
                        Dim centerDistance As Decimal = GetDistance(sendMsgList(i).MyRecLongtitude, sendMsgList(i).MyRecLatitude, sendMsgList(i - 1).MyRecLongtitude, sendMsgList(i - 1).MyRecLatitude)
                        totalDistance = totalDistance + centerDistance
                        sendMsgList(i).Distance = totalDistance.ToString("f2")
                    Next
                End If
            Else
                ' When the query returns Nothing, one placeholder record with the terminal ID,
                ' vehicle number, group name and distance 0 is exported, so the month still gets a
                ' workbook.
                Dim sendMsg As New ClassSendMsg
                sendMsg.MyTerminalID = vi.TId
                sendMsg.Vno = vi.VehicleNO
                sendMsg.MyRemoteHostIP = vi.groupName
                sendMsg.Oil = sendMsg.Oil * vi.fullCostOil
                sendMsg.Distance = 0
                sendMsgList = New List(Of ClassSendMsg)
                sendMsgList.Add(sendMsg)
            End If

            ' Adds an address text to each record's Tag; on failure GetAddr hands back the list it
            ' was given.
            sendMsgList = GetAddr(sendMsgList, addrManager, addrDatabaseConnString)

            Try
                With My.Computer.FileSystem
                    Dim fileYearDirectory As String = directoryPath + "\" + vi.groupName

                    If Not .DirectoryExists(fileYearDirectory) Then
                        .CreateDirectory(fileYearDirectory)
                    End If

                    Dim sendTime As String
                    sendTime = Now().ToString("yyyyMMddHHmmss")
                    Dim filePath As String

                    ' Workbooks are grouped in one folder per vehicle group and named
                    ' VehicleNO-yyyyMM.xlsx. An existing file with that name is deleted first.
                    filePath = fileYearDirectory + "\" + vi.VehicleNO + "-" + monthNum + ".xlsx"

                    If .FileExists(filePath) Then .DeleteFile(filePath)

                    ExportSendmsgListToExcel(sendMsgList, String.Format("从{0}到{1}历史数据", startTime.ToString("yyyyMMddHHmm"), endTime.ToString("yyyyMMddHHmm")), "历史数据", directoryPath, sendTime, filePath)

                End With
            Catch ex As Exception
                myLog.WriteException(ex, TraceEventType.Critical, "BatchGenerateVehiclePlanetYear2 " + ex.StackTrace)
            End Try


            sendMsgList = Nothing

            WriteProcess(String.Format("结束生成{0},从{1}到{2}的数据", vi.VehicleNO, startTime, endTime))


            ' This key must equal the one BatchGenerate added, since startTime holds the month
            ' StartDate passed at index 3.
            Dim generatePair As New KeyValuePair(Of Integer, Date)(vi.Vsn, startTime)
            SyncLock generateVsnList
                If generateVsnList.Contains(generatePair) Then generateVsnList.Remove(generatePair)
                If Not totalCount = 0 Then
                    ' Progress shows the share of pairs still pending, so the bar falls from 100
                    ' toward 0. For example, 30 pending out of 40 sets 75. A task that exits early
                    ' on cancel never removes its pair.
                    SetProcess(generateVsnList.Count / totalCount * 100)
                End If
            End SyncLock

            GC.Collect()
        Catch ex As Exception
            myLog.WriteException(ex, TraceEventType.Critical, "BatchGenerateVehiclePlanetYear" + ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Tags each record with an address and returns a new list holding the same record objects.
    ''' Records without a vehicle number fall back to their MySendInfoSeq.
    ''' </summary>
    Public Function GetAddr(sendMsglist As List(Of ClassSendMsg), addrManager As WindowsControlLibrary.ClassAddrManager, addrDatabaseConnectionString As String) As List(Of ClassSendMsg)
        Try
            Using myConn As New SqlConnection(addrDatabaseConnectionString)
                myConn.Open()
                Dim myList As New List(Of ClassSendMsg)
                For Each sendMsg In sendMsglist
                    If String.IsNullOrEmpty(sendMsg.Vno) Then sendMsg.Vno = sendMsg.MySendInfoSeq
                    Dim addr As String = GetAddrByDistance(addrManager, sendMsg.MyRecLongtitude, sendMsg.MyRecLatitude, myConn, 10)
                    sendMsg.Tag = addr
                    myList.Add(sendMsg)
                Next
                Return myList
            End Using
        Catch ex As Exception
            ' If an error stops the loop, the records already processed keep their changes, and
            ' the caller gets back the original list.
            myLog.WriteException(ex, TraceEventType.Critical, "GetAddr")
        End Try

        Return sendMsglist
    End Function

    Private Function GetAddrByDistance(addrManager As ClassAddrManager, lng As Decimal, lat As Decimal, myConn As SqlConnection, Optional jd As Integer = 10) As String
        Try

            ' A zero longitude or latitude is treated as no fix and gets an empty address without
            ' a lookup.
            If lng = 0 Or lat = 0 Then Return ""

            ' Searches the in-memory table loaded by LoadAddrHash, passing jd (10 by default) as
            ' the search range.
            Dim addr As ClassAddr = addrManager.GetAddrInRectFromHash(lng, lat, jd)

            If addr IsNot Nothing Then
                Return addr.Addr
            End If
            Return ""
        Catch ex As Exception
            myLog.WriteException(ex, TraceEventType.Critical, "GetAddrByDistance")
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Only raises the flag; running tasks finish their current month, and queued ones exit when
    ''' they see it.
    ''' </summary>
    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles YnButtonCancel.Click
        userCancel = True
    End Sub

    Public Sub WriteProcess(ByVal content As String)
        ' Each message is handed to the thread pool, so callers never block on the UI. Messages
        ' queued close together may reach the box in a different order.
        ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf WriteProcessThread), content)
    End Sub

    Public Sub WriteProcessThread(ByVal content As String)
        ' Thread-pool callers reach the UI thread through BeginInvoke, which does not wait for the
        ' update to finish.
        If Me.InvokeRequired Then
            Dim d As New DelegateWriteProcess(AddressOf WriteProcessInvoke)
            Me.BeginInvoke(d, New Object() {content})
        Else
            WriteProcessInvoke(content)
        End If
    End Sub

    Public Sub WriteProcessInvoke(ByVal content As String)
        Try
            With RichTextBox1
                ' Clearing once the box holds more than 1000 lines keeps its memory bounded; the
                ' full history is still written to the log file.
                If .Lines.Count > 1000 Then
                    .Clear()
                End If
                .AppendText(content + vbCrLf)
                .ScrollToCaret()

            End With
            ' Every status line also goes to the daily ExportPlanetdatalog file set up in
            ' Form1_Load.
            myLog.WriteEntry(content)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "WriteProcessInvoke" + ex.StackTrace)
        End Try

    End Sub

    Public Delegate Sub DelegateWriteProcess(ByVal content As String)
    ''' <summary>
    ''' Called from task threads under SyncLock; BeginInvoke posts the update without waiting for
    ''' the UI thread, so the lock is not held during the update.
    ''' </summary>
    Public Sub SetProcess(ByVal content As Integer)
        If Me.InvokeRequired Then
            Dim d As New DelegateSetProcess(AddressOf SetProcessInvoke)
            Me.BeginInvoke(d, New Object() {content})
        Else
            SetProcessInvoke(content)
        End If
    End Sub

    Public Delegate Sub DelegateSetProcess(ByVal content As Integer)

    Public Sub SetProcessInvoke(ByVal content As Integer)

        ' The value must lie within the 0 to 100 range set at the start of BatchGenerate.
        ProgressBar1.Value = content

    End Sub

    ''' <summary>
    ''' Saves the edited database settings and rebuilds both connection strings, so later batches
    ''' use the new server. A batch that is already running keeps the strings it was given.
    ''' </summary>
    Private Sub UserControlDatabase1_valueChanged(sender As Object, e As WindowsControlLibrary.dbCfg) Handles UserControlDatabase1.valueChanged
        Try
            With My.Settings
                .dbAddr = e.DBAddr
                .dbPass = e.DBPass
                .dbPort = e.DBPort
                .dbUser = e.DBUsername
                .Save()
            End With
            DatabaseConnectionString = "server=TCP:" & My.Settings.dbAddr & "," & My.Settings.dbPort & ";Initial Catalog=" & dbName & ";Persist Security Info=True;User ID=" & My.Settings.dbUser & ";pwd=" & My.Settings.dbPass
            addrDatabaseConnectionString = "server=TCP:" & My.Settings.dbAddr & "," & My.Settings.dbPort & ";Initial Catalog=gpsLocation;Persist Security Info=True;User ID=" & My.Settings.dbUser & ";pwd=" & My.Settings.dbPass

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "UserControlDatabase1_valueChanged")
        End Try

    End Sub

End Class
