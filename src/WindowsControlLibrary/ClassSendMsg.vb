Imports System.Data.SqlClient

''' <summary>
''' One GPS record (table SendMsg of serverDataNew). Vno, MyRemoteHostIP and Tag are not stored:
''' the export fills them with the vehicle number, the group and the address.
''' </summary>
Public Class ClassSendMsg
    Public Property MySendInfoSeq As Integer
    Public Property MyTerminalID As String
    Public Property MyRecTime As Date
    Public Property MyRecLongtitude As Decimal
    Public Property MyRecLatitude As Decimal
    Public Property Oil As Decimal
    Public Property Distance As Decimal
    Public Property Vno As String
    Public Property MyRemoteHostIP As String
    Public Property Tag As String
End Class

Public Class ClassPlanetDataManager

    ''' <summary>
    ''' The vehicle's records from startTime to endTime in time order, or Nothing when there are
    ''' none. The open connection is the caller's and stays open; errorMessage and the three flags
    ''' are passed by the callers and read by none, and a failed query throws.
    ''' </summary>
    Public Function GetPlanetDataByVehicleSn(vsn As Integer, conn As SqlConnection, startTime As Date, endTime As Date, errorMessage As String,
                                             descending As Boolean, keepOpen As Boolean, onlyValid As Boolean) As List(Of ClassSendMsg)
        Dim records As New List(Of ClassSendMsg)
        Using cmd As New SqlCommand("SELECT SendInfoSeq, TerminalID, RecTime, Longitude, Latitude, Oil, Distance FROM SendMsg " &
                                    "WHERE Vsn = @Vsn AND RecTime >= @StartTime AND RecTime <= @EndTime ORDER BY RecTime", conn)
            cmd.Parameters.AddWithValue("@Vsn", vsn)
            cmd.Parameters.AddWithValue("@StartTime", startTime)
            cmd.Parameters.AddWithValue("@EndTime", endTime)
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    records.Add(New ClassSendMsg With {.MySendInfoSeq = reader("SendInfoSeq"), .MyTerminalID = reader("TerminalID").ToString(),
                                .MyRecTime = reader("RecTime"), .MyRecLongtitude = reader("Longitude"), .MyRecLatitude = reader("Latitude"),
                                .Oil = reader("Oil"), .Distance = reader("Distance")})
                End While
            End Using
        End Using
        Return If(records.Count = 0, Nothing, records)
    End Function
End Class
