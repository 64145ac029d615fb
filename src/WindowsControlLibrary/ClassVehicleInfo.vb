Imports System.Data.SqlClient

''' <summary>A vehicle of an account (table VehicleInfo of serverDataNew).</summary>
Public Class ClassVehicleInfo
    Public Property Vsn As Integer
    Public Property VehicleNO As String
    Public Property TId As String
    Public Property groupName As String
    ''' <summary>The factor that turns a record's stored oil value into the exported one.</summary>
    Public Property fullCostOil As Decimal
End Class

Public Class ClassVehicleInfoManager

    ''' <summary>
    ''' The account's vehicles in Vsn order. The open connection is the caller's and stays open;
    ''' the two flags are passed by the callers and read by none.
    ''' </summary>
    Public Function GetVehicleListByUsername(username As String, conn As SqlConnection, keepOpen As Boolean, withGroup As Boolean) As List(Of ClassVehicleInfo)
        Dim vehicles As New List(Of ClassVehicleInfo)
        Using cmd As New SqlCommand("SELECT Vsn, VehicleNO, TId, groupName, fullCostOil FROM VehicleInfo WHERE UserName = @UserName ORDER BY Vsn", conn)
            cmd.Parameters.AddWithValue("@UserName", username)
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    vehicles.Add(New ClassVehicleInfo With {.Vsn = reader("Vsn"), .VehicleNO = reader("VehicleNO"), .TId = reader("TId").ToString(),
                                 .groupName = reader("groupName").ToString(), .fullCostOil = reader("fullCostOil")})
                End While
            End Using
        End Using
        Return vehicles
    End Function
End Class
