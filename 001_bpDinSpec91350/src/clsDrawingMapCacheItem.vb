''' <summary>
''' Holds a drawing's ID and its location as plain public strings.
''' </summary>
Class clsDrawingMapCacheItem

    Public ID As String
    Public location As String


End Class
