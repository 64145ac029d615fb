Imports OfficeOpenXml

Public Module ClassExcelExport

    ''' <summary>
    ''' Writes the records to filePath as an xlsx file with one worksheet named sheetName: the
    ''' title in its first row, a header row, then a row a record. Returns the path written.
    ''' directoryPath and sendTime are passed by the callers and read by none.
    ''' </summary>
    Public Function ExportSendmsgListToExcel(sendMsgList As List(Of ClassSendMsg), title As String, sheetName As String, directoryPath As String, sendTime As String, filePath As String) As String
        Using package As New ExcelPackage(New IO.FileInfo(filePath))
            Dim sheet = package.Workbook.Worksheets.Add(sheetName)
            sheet.Cells(1, 1).Value = title
            Dim headers() As String = {"时间", "车牌号", "分组", "经度", "纬度", "油量", "里程", "地址"}
            For column = 1 To headers.Length
                sheet.Cells(2, column).Value = headers(column - 1)
            Next
            Dim row = 3
            For Each sendMsg In sendMsgList
                ' The placeholder row of a month without records has no time.
                Dim values() As Object = {If(sendMsg.MyRecTime = Date.MinValue, "", sendMsg.MyRecTime.ToString("yyyy-MM-dd HH:mm:ss")),
                                          sendMsg.Vno, sendMsg.MyRemoteHostIP, sendMsg.MyRecLongtitude, sendMsg.MyRecLatitude, sendMsg.Oil, sendMsg.Distance, sendMsg.Tag}
                For column = 1 To values.Length
                    sheet.Cells(row, column).Value = values(column - 1)
                Next
                row += 1
            Next
            package.Save()
        End Using
        Return filePath
    End Function
End Module
