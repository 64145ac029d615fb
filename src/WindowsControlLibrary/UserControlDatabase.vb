''' <summary>The database server's settings as valueChanged hands them on.</summary>
Public Class dbCfg
    Inherits EventArgs

    Public Property DBAddr As String
    Public Property DBPort As Integer
    Public Property DBUsername As String
    Public Property DBPass As String
End Class

''' <summary>
''' Fields for the database server's address, port, user name and password. A value the user
''' types raises valueChanged; values set through the properties do not.
''' </summary>
Public Class UserControlDatabase
    Inherits UserControl

    Public Event valueChanged(sender As Object, e As dbCfg)

    Private ReadOnly textAddr As New TextBox
    Private ReadOnly textPort As New TextBox
    Private ReadOnly textUser As New TextBox
    Private ReadOnly textPass As New TextBox With {.UseSystemPasswordChar = True}
    Private port As Integer
    Private filling As Boolean

    Public Sub New()
        Dim captions() As String = {"地址", "端口", "用户名", "密码"}
        Dim boxes() As TextBox = {textAddr, textPort, textUser, textPass}
        For i = 0 To boxes.Length - 1
            Controls.Add(New Label With {.Text = captions(i), .Location = New Point(3, 6 + i * 30), .AutoSize = True})
            boxes(i).Location = New Point(60, 3 + i * 30)
            boxes(i).Width = 140
            Controls.Add(boxes(i))
            AddHandler boxes(i).TextChanged, AddressOf BoxTextChanged
        Next
    End Sub

    Public Property DBAddr As String
        Get
            Return textAddr.Text
        End Get
        Set(value As String)
            Fill(textAddr, value)
        End Set
    End Property

    Public Property DBPort As Integer
        Get
            Return port
        End Get
        Set(value As Integer)
            port = value
            Fill(textPort, value.ToString())
        End Set
    End Property

    Public Property DBUsername As String
        Get
            Return textUser.Text
        End Get
        Set(value As String)
            Fill(textUser, value)
        End Set
    End Property

    Public Property DBPass As String
        Get
            Return textPass.Text
        End Get
        Set(value As String)
            Fill(textPass, value)
        End Set
    End Property

    Private Sub Fill(box As TextBox, value As String)
        filling = True
        box.Text = value
        filling = False
    End Sub

    Private Sub BoxTextChanged(sender As Object, e As EventArgs)
        If filling Then Return
        ' While the port is not a whole number nothing is handed on, so the last good settings stay.
        Dim typedPort As Integer
        If Not Integer.TryParse(textPort.Text, typedPort) Then Return
        port = typedPort
        RaiseEvent valueChanged(Me, New dbCfg With {.DBAddr = DBAddr, .DBPort = port, .DBUsername = DBUsername, .DBPass = DBPass})
    End Sub
End Class
