Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Starts the SQL Server stand-in from stubs/ with the schema and the sample data on port 14133
''' for the tests, and stops it after them. All tests share it and run one at a time.
''' </summary>
Public Class StandInFixture
    Implements IDisposable

    Public Const Port As Integer = 14133
    Private ReadOnly standIn As Process

    Public Sub New()
        Dim root = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(root, "stubs"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        End While
        Dim files = {"src/Database/serverDataNew.sql", "src/Database/gpsLocation.sql", "stubs/seed/serverDataNew.sql", "stubs/seed/gpsLocation.sql"}
        standIn = Process.Start(New ProcessStartInfo("dotnet", "stubs/SqlServerStandIn/bin/Debug/net10.0/SqlServerStandIn.dll " & Port & " " & String.Join(" ", files)) With {
                                .WorkingDirectory = root, .UseShellExecute = False})
        For attempt = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", Port)
                    Return
                End Using
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        standIn.Kill()
    End Sub
End Class

<CollectionDefinition("stand-in")>
Public Class StandInCollection
    Implements ICollectionFixture(Of StandInFixture)
End Class

''' <summary>Drives a Form1 as the program shows it, pumping its messages while a test waits.</summary>
Public Module Ui

    ''' <summary>Opens a Form1, first closing the one an earlier test left open and its log file, as the program's exit would.</summary>
    Public Function OpenForm() As Form1
        For Each open In Application.OpenForms.OfType(Of Form1)().ToArray()
            open.Close()
            CType(Field(open, "myLog"), Logging.Log).DefaultFileLogWriter.Close()
        Next
        Dim form As New Form1
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>Pumps messages until the condition holds or the seconds run out; returns the condition.</summary>
    Public Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 60) As Boolean
        Dim deadline = Now.AddSeconds(seconds)
        While Not condition() AndAlso Now < deadline
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Return condition()
    End Function

    ''' <summary>Types into the database control's field for the address, port, user or password (0 to 3).</summary>
    Public Sub TypeDatabaseField(form As Form1, index As Integer, text As String)
        form.UserControlDatabase1.Controls.OfType(Of TextBox)().ElementAt(index).Text = text
    End Sub

    ''' <summary>Points the form at the stand-in through its database control, as a user would.</summary>
    Public Sub UseStandIn(form As Form1)
        TypeDatabaseField(form, 0, "127.0.0.1")
        TypeDatabaseField(form, 1, StandInFixture.Port.ToString())
    End Sub

    Public Function Field(form As Form1, name As String) As Object
        Return GetType(Form1).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form)
    End Function
End Module
