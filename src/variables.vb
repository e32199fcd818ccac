''' <summary>
''' Repository base URLs, each taken from environment variables SITE1 and SITE2, with built-in
''' defaults.
''' </summary>
Module variables
    Public site1 As String = If(Environment.GetEnvironmentVariable("SITE1"), "https://updates.example/swissPhone/")
    Public site2 As String = If(Environment.GetEnvironmentVariable("SITE2"), "https://mirror.example/swissPhone/")

End Module
