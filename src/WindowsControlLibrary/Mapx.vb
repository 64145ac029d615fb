Public Module Mapx

    ''' <summary>
    ''' The great-circle distance in kilometres between two longitude/latitude points, by the
    ''' haversine formula on a sphere of the earth's mean radius (6371 km).
    ''' </summary>
    Public Function GetDistance(lng1 As Double, lat1 As Double, lng2 As Double, lat2 As Double) As Decimal
        Dim radians As Double = Math.PI / 180
        Dim sinHalfLat = Math.Sin((lat2 - lat1) * radians / 2)
        Dim sinHalfLng = Math.Sin((lng2 - lng1) * radians / 2)
        Dim a = sinHalfLat * sinHalfLat + Math.Cos(lat1 * radians) * Math.Cos(lat2 * radians) * sinHalfLng * sinHalfLng
        Return CDec(2 * 6371 * Math.Asin(Math.Min(1, Math.Sqrt(a))))
    End Function
End Module
