' File kinds; Unknown is 0, so it is the default.
Namespace cyneLin.FileSystems

    Friend Enum FileClassification
        Unknown
        Application
        SystemData
        Script
    End Enum

End Namespace
