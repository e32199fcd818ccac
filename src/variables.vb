Module variables
    Public site1 As String = "https://updates.example/swissPhone/"
    Public site2 As String = "https://mirror.example/swissPhone/"

End Module
