Imports System.Data.SqlClient

''' <summary>A stored address and its position (table AddrInfo of gpsLocation).</summary>
Public Class ClassAddr
    Public Property Lng As Decimal
    Public Property Lat As Decimal
    Public Property Addr As String
End Class

''' <summary>Looks up addresses in an in-memory hash of gpsLocation's addresses.</summary>
Public Class ClassAddrManager

    ' Addresses keyed by the 0.001-degree cell of their longitude and latitude.
    Private addrHash As New Dictionary(Of KeyValuePair(Of Integer, Integer), List(Of ClassAddr))

    Private Shared Function CellOf(degrees As Decimal) As Integer
        Return CInt(Math.Floor(degrees * 1000D))
    End Function

    ''' <summary>Loads every address of the gpsLocation catalog into the hash, replacing what it held.</summary>
    Public Sub LoadAddrHash(connectionString As String)
        Dim hash As New Dictionary(Of KeyValuePair(Of Integer, Integer), List(Of ClassAddr))
        Using conn As New SqlConnection(connectionString)
            conn.Open()
            Using cmd As New SqlCommand("SELECT Lng, Lat, Addr FROM AddrInfo", conn), reader = cmd.ExecuteReader()
                While reader.Read()
                    Dim addr As New ClassAddr With {.Lng = reader("Lng"), .Lat = reader("Lat"), .Addr = reader("Addr")}
                    Dim key As New KeyValuePair(Of Integer, Integer)(CellOf(addr.Lng), CellOf(addr.Lat))
                    If Not hash.ContainsKey(key) Then hash(key) = New List(Of ClassAddr)
                    hash(key).Add(addr)
                End While
            End Using
        End Using
        addrHash = hash
    End Sub

    ''' <summary>
    ''' The nearest address inside the rectangle around the point that reaches jd ten-thousandths
    ''' of a degree (about 11 m each) to every side, so the usual 10 reaches about 110 m; Nothing
    ''' when no address lies inside.
    ''' </summary>
    Public Function GetAddrInRectFromHash(lng As Decimal, lat As Decimal, jd As Integer) As ClassAddr
        Dim reach As Decimal = jd / 10000D
        Dim nearest As ClassAddr = Nothing
        Dim nearestSquare As Decimal = Decimal.MaxValue
        For x = CellOf(lng - reach) To CellOf(lng + reach)
            For y = CellOf(lat - reach) To CellOf(lat + reach)
                Dim cell As List(Of ClassAddr) = Nothing
                If Not addrHash.TryGetValue(New KeyValuePair(Of Integer, Integer)(x, y), cell) Then Continue For
                For Each addr In cell
                    Dim dx = Math.Abs(addr.Lng - lng), dy = Math.Abs(addr.Lat - lat)
                    Dim square = dx * dx + dy * dy
                    If dx <= reach AndAlso dy <= reach AndAlso square < nearestSquare Then
                        nearest = addr
                        nearestSquare = square
                    End If
                Next
            Next
        Next
        Return nearest
    End Function
End Class
