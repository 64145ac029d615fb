''' <summary>
''' The period an export covers: a start and an end picked to the minute, and the texts that
''' describe them.
''' </summary>
Public Class UserControlDateTimePicker
    Inherits UserControl

    Private ReadOnly pickerStart As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy-MM-dd HH:mm", .Location = New Point(25, 3), .Width = 140}
    Private ReadOnly pickerEnd As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy-MM-dd HH:mm", .Location = New Point(195, 3), .Width = 140}

    Public Sub New()
        Controls.Add(New Label With {.Text = "从", .Location = New Point(3, 7), .AutoSize = True})
        Controls.Add(pickerStart)
        Controls.Add(New Label With {.Text = "到", .Location = New Point(173, 7), .AutoSize = True})
        Controls.Add(pickerEnd)
        ' Both pickers default to today's whole day: 00:00 to 23:59:59, one second before
        ' tomorrow's midnight.
        pickerStart.Value = Today
        pickerEnd.Value = Today.AddDays(1).AddSeconds(-1)
        AddHandler pickerStart.ValueChanged, AddressOf UpdateStrings
        AddHandler pickerEnd.ValueChanged, AddressOf UpdateStrings
        ' The handlers are attached only after the defaults are set, so no event has built the
        ' strings yet; without this call they would stay Nothing until a picker changed.
        UpdateStrings(Me, EventArgs.Empty)
    End Sub

    Public Property StartTime As Date
        Get
            Return pickerStart.Value
        End Get
        Set(value As Date)
            pickerStart.Value = value
            ' Setting Value raises ValueChanged only when the value differs, so this call also
            ' covers setting the same value again.
            UpdateStrings(Me, EventArgs.Empty)
        End Set
    End Property

    Public Property EndTime As Date
        Get
            Return pickerEnd.Value
        End Get
        Set(value As Date)
            pickerEnd.Value = value
            UpdateStrings(Me, EventArgs.Empty)
        End Set
    End Property

    ''' <summary>For example 从2017年05月04日00时00分开始.</summary>
    Public Property StartTimeString As String

    ''' <summary>For example 到2017年05月04日23时59分结束.</summary>
    Public Property EndTimeString As String

    ''' <summary>The report's date (today) followed by the period.</summary>
    Public Property ReportTotalString As String

    Private Sub UpdateStrings(sender As Object, e As EventArgs)
        ' A start of 2017-05-04 00:00 gives 从2017年05月04日00时00分开始; seconds are not shown, so an end
        ' of 23:59:59 reads 23时59分.
        StartTimeString = String.Format("从{0:yyyy年MM月dd日HH时mm分}开始", StartTime)
        EndTimeString = String.Format("到{0:yyyy年MM月dd日HH时mm分}结束", EndTime)
        ' The date in front is Today at the moment the strings were last rebuilt, not when the
        ' property is read.
        ReportTotalString = String.Format("报表时间为：{0:yyyy年MM月dd日}，报表数据{1}{2}", Today, StartTimeString, EndTimeString)
    End Sub
End Class
