Imports System.Data.SqlClient

''' <summary>An account (table UserInfo of serverDataNew).</summary>
Public Class ClassUserInfo
    Public Property UserName As String
    Public Property CenterSN As Integer
End Class

Public Class ClassUserInfoManager

    ''' <summary>
    ''' The account with this user name, or Nothing when there is none. The open connection is
    ''' the caller's and stays open; keepOpen is passed by the callers and read by none.
    ''' </summary>
    Public Function GetUserinfoByUsername(username As String, conn As SqlConnection, keepOpen As Boolean) As ClassUserInfo
        Using cmd As New SqlCommand("SELECT UserName, CenterSN FROM UserInfo WHERE UserName = @UserName", conn)
            cmd.Parameters.AddWithValue("@UserName", username)
            Using reader = cmd.ExecuteReader()
                If Not reader.Read() Then Return Nothing
                Return New ClassUserInfo With {.UserName = reader("UserName"), .CenterSN = reader("CenterSN")}
            End Using
        End Using
    End Function
End Class
