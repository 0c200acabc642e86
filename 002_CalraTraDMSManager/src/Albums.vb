''' <summary>Albums by name, in name order.</summary>
Public Class Albums
    Inherits SortedList
End Class

''' <summary>Artists, each an Album of their tracks, by name in name order.</summary>
Public Class Artists
    Inherits SortedList
End Class

''' <summary>Genres, each an Album of their tracks, by name in name order.</summary>
Public Class Genres
    Inherits SortedList
End Class
