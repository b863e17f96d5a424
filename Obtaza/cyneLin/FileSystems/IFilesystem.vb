Imports Obtaza.aiLibrary

Namespace cyneLin.FileSystems

''' <summary>
''' ReLoad defaults to PartialLoad True. Update and FormatFilesystem accept Nothing for the progress
''' callback.
''' </summary>
Friend Interface IFilesystem


    ReadOnly Property NotFormatted() As Boolean

    ReadOnly Property Description() As String

    ReadOnly Property MemoryUsed() As Integer

    ReadOnly Property MemoryTotal() As Integer

    ReadOnly Property FileCount() As Integer

    Function GetFile(ByVal Index As Integer) As File

    ''' <summary>
    ''' Files can be fetched here by FileID, while GetFile takes a plain Integer index instead.
    ''' </summary>
    Default ReadOnly Property Item(ByVal ID As FileID) As File

    Sub FullyLoad(ByVal File As File)

    Sub Add(ByVal File As File)

    Function Delete(ByVal File As File) As Boolean

    ''' <summary>
    ''' The new file's kind is picked by a FileClassification value, whereas Add takes a File object
    ''' that already exists.
    ''' </summary>
    Function CreateNewFile(ByVal FileType As FileClassification) As File

    Sub ReLoad(Optional ByVal PartialLoad As Boolean = True)

    Sub Update(Optional ByVal Callback As TaskProgressCallback = Nothing)

    Sub FormatFilesystem(Optional ByVal Callback As TaskProgressCallback = Nothing)

    ReadOnly Property IsCorrupt() As Boolean

    ''' <summary>
    ''' The messages come back as a ReadOnlyCollection, so callers cannot add or remove entries
    ''' through this property.
    ''' </summary>
    ReadOnly Property CorruptionMessages() As ObjectModel.ReadOnlyCollection(Of String)

End Interface

End Namespace
