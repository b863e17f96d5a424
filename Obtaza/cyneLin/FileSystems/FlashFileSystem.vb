Imports Obtaza.aiLibrary

Namespace cyneLin.FileSystems
''' <summary>
''' File System use to store Files on a flash-based non-volatile storage system
''' </summary>
''' <remarks>This class is used as the file system for SHARC DSP devices, but it could also be used for other processor
''' architecture without too many modifyiactions. It could also be used to store DSP application code in a PC's filesystem
''' and should work without too much trouble.
''' The filesystem is divided into two distinct parts: the directory layer and the file layer.
''' 
''' The Directory provides a basic mechanism to store up to 
''' "MaxFiles" references to files, each consisting of a Directory entry of 16 bytes that identifies the file location and the file type and number.
''' This means that the directory can store a maximum of 127 entries and will occupy a max space of 2k. The directory is stored starting at the DirBaseAddr flash address
''' in a format as follows:
''' 
''' Offset            Length      Item
''' --------          ------      -------------------------------------------------------------------------------------------
''' DirBaseAddr       4           Number of Files in the directory
'''                   2k          A minimum of "MaxFiles" entries, each consisting of 4 x Int32 (16 bytes) . Any directory entry with a FileID of -1 is considered invalid.
'''                               The first Int32 consists of the FileID and the other three are FileOffset, FileLength and extra. The extra int32 might be used one day for a proper date stamp
'''                               and is for now ignored.
''' --------------------------------------------------------------------------------------------------------------------------------------------------------------------
''' 
''' </remarks>
Friend Class FlashFileSystem
    Inherits FileSystem

    Protected ReadOnly _FFSVersion As Int32 = 2       'Version of this file 2 = first version supporting file types
    Protected ReadOnly _FlashSizeBytes As Int32 = 128 * 1024  'Size of the flash memory sold by ADI
    Protected ReadOnly _FlashSectorSize As Int32 = 16 * 1024  'Size of a flash sector in bytes
    ''' <summary>
    ''' 4 bytes of count plus 127 entries of 16 bytes is 2036 bytes, inside the 2048-byte directory
    ''' area.
    ''' </summary>
    Protected ReadOnly _MaxFiles As Int32 = 127        'Maximum of files 7f, max size of directory -> 16*(maxfiles+1)
    ''' <summary>
    ''' 16 KB is the start of sector 1; sector 0 is outside the file system.
    ''' </summary>
    Protected ReadOnly _DirBaseAddr As Int32 = 16 * 1024  'Address of the start of the FFS directory. 
    Protected ReadOnly _DirMaxlength As Int32 = 2048  'max length of directory -> First file must be at address > DirBaseAddr + DirMaxLength
    ''' <summary>
    ''' Every device read and write command carries at most this many bytes, and _GetDataCache
    ''' rounds misses up to it.
    ''' </summary>
    Protected ReadOnly _MaxTransferSize As Int32 = 128         'Maximum number of bytes to transfer at once when reading from or writing to flash. This is for purely compatibility reasons.
    ''' <summary>
    ''' _FindBestLocationForFile and MemoryUsed round file starts and ends to this size.
    ''' </summary>
    Protected ReadOnly _BlockSize As Int32 = 256   'Flash transfer block size -- must always start with an address which is a multiple of this number

    Private _CacheSectorNumber As Int32 = -1
    Private _CacheFlashAddress As Int32 = -1
    Private _CacheData() As Byte = {}

    Private _Directory As DirectoryTable = Nothing
    Private _Files As FileList = New FileList(_MaxFiles)
    Private _FilesPublic As FileList = New FileList(_MaxFiles)

    Protected _Device As cyneLin.HAL.HalDevice = Nothing

    ''' <summary>
    ''' Enumerates filesystem specific APF items.
    ''' </summary>
    ''' <remarks></remarks>
	Friend Enum UPD_Items
		File_Name = 0
        UnitID = 1  'Unit ID (Binary Value (1))
		Model_Description = 2   'Model and Description  (String Value (19))
		Serial_Number = 3   'Serial Number (String Value (20))
        Hardware_Version = 4    'Hardware Version (String Value (21))
        Options = 5 'Specific Options  Reserved for future use -- leave 0
        Birth_Date = 6  'Date of Birth (Unix Date)
        Calibration_Date = 7    'Date of Calibration (Unix Date)
	End Enum

    Friend Enum Flash_Version_Items
		File_Name = 0
		Setup_Date = 2
		Image = 3
		Version = 4
		Release_Type = 5
	End Enum

    
    ''' <summary>
    ''' Creates a new Flash Filesystem using the device interface provided
    ''' </summary>
    ''' <param name="HALDev"></param>
    ''' <param name="FileSystemVersion"></param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal HALDev As cyneLin.HAL.HalDevice, ByVal FileSystemVersion As Version)
        ' _Directory stays Nothing until ReLoad, so members that use it, FormatFilesystem
        ' included, need a ReLoad first.
        _Device = HALDev
    End Sub

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Flash File System"
        End Get
    End Property 

    Protected ReadOnly Property NumSectors() As Int32
        Get
            ' 131072 / 16384 = 8 sectors, numbered 0 to 7.
            Return _FlashSizeBytes \ _FlashSectorSize
        End Get
    End Property

    ''' <summary>
    ''' Loads directory and files from flash
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub ReLoad(Optional ByVal PartiallyLoadFiles As Boolean = True)
        ' Cached bytes are dropped before the directory is read, and files are read only after the
        ' directory that locates them.
        ResetCorruptionStatus()
        FlushCache()
        _ReadDirectory()
        ReadFilesFromFlash(PartiallyLoadFiles)
    End Sub

    ''' <summary>
    ''' Reads the directory from flash
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub _ReadDirectory()
        Try
            If Not _Device.IsConnected Then Throw New CommunicationException("Device not connected", , ExceptionSeverity.Critical)
            _Directory = New DirectoryTable(_MaxFiles)
            ' ForceReload bypasses any cached bytes, so the count comes straight from flash.
            Dim Bytes() As Byte = _GetData(_DirBaseAddr, 4, "Read Directory Length", True)
            Dim FileCount As Int32 = BitConverter.ToInt32(Bytes, 0)
            ' Four erased bytes of 0xFF decode to -1, which marks the flash as unformatted.
            If FileCount = -1 Then
                _NotFormatted = True
                Corrupted("File system is not formatted")
                Exit Sub
            End If
            ' A count above 127 would run the entries past the 2048-byte directory area; the most
            ' allowed is 4 + 127 * 16 = 2036 bytes.
            If FileCount < 0 Or FileCount > _MaxFiles Then
                Corrupted("Invalid directory entry count=" & FileCount)
                Exit Sub
            End If
            Dim Index As Int32
            If FileCount > 0 Then
                Bytes = _GetData(_DirBaseAddr + 4, FileCount * DirectoryEntry.SizeInBytes, "Read Directory", False)
                Dim ArrayIndex As Int32 = 0
                For Index = 0 To FileCount - 1
                    ' The fourth Int32 of each 16-byte entry is not read.
                    Dim DEntry As New DirectoryEntry(BitConverter.ToInt32(Bytes, ArrayIndex), BitConverter.ToInt32(Bytes, ArrayIndex + 4), BitConverter.ToInt32(Bytes, ArrayIndex + 8))
                    ' DirectoryTable is keyed by offset, so two entries with the same offset make
                    ' the add throw, which surfaces as the FileSystemException below.
                    _Directory.Add(DEntry)
                    ArrayIndex += DirectoryEntry.SizeInBytes ' 4 bytes ID, 4 bytes offset, 4bytes FileLength, 4 bytes extra
                Next
            End If
            'This code section is a bit thorough but of questionable usefulness -- basically we are checking the directory for blatant errors here
            With _Directory
                Dim Index2 As Int32
                ' Entries are in offset order, so comparing each with its successor is enough to
                ' find an overlap.
                For Index2 = 0 To .Count - 1 'Check that there are no "overlapping files"
                    Dim FEntry As DirectoryEntry = .Item(Index2)
                    If FEntry.FileLength <= 0 Or FEntry.FileLength > 1000000 Then
                        Corrupted("Flash directory entry " & Index2 & " has an illegal length " & FEntry.FileLength)
                    ElseIf FEntry.FileOffset < _DirBaseAddr + _DirMaxlength Then 'An error occured while writing flash
                        Corrupted("Flash directory entry " & Index2 & " indicates a file offset " & Hex(FEntry.FileOffset) & " which is in an invalid sector")
                    ElseIf FEntry.FileOffset + FEntry.FileLength > _FlashSizeBytes Then
                        Corrupted("Flash directory entry " & Index2 & " indicates a file length which extends beyond the size of flash")
                    Else
                        FEntry = Nothing
                        ' Ends are inclusive: a file at 18432 of 1000 bytes ends at 19431, so a
                        ' successor at 19432 does not overlap.
                        If Index2 < .Count - 1 AndAlso .Item(Index2).FileOffset + .Item(Index2).FileLength - 1 >= .Item(Index2 + 1).FileOffset Then
                            Corrupted("Flash directory entry " & Index2 & " indicates a file length which overlaps with another flash file")
                        End If
                    End If
                Next
            End With
        Catch ex As Exception
            Throw New FileSystemException("Unable to load flash directory", ex, ExceptionSeverity.Critical)
        End Try
    End Sub

  
    ''' <summary>
    ''' Read all the FlashFiles from Flash
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub ReadFilesFromFlash(Optional ByVal PartialLoad As Boolean = True)
        FlushCache()
        Dim DentryTable As DirectoryTable = _Directory
        _Files.Clear()
        _FilesPublic.Clear()
        If IsCorrupt Then Exit Sub
        With DentryTable
            Dim Index As Int32
            For Index = 0 To .Count - 1
                If IsCorrupt Then Exit Sub 'Might have become corrupt as a result of the previous cycle
                Dim F As FlashFile = _ReadFile(DentryTable(Index), PartialLoad)
                If F IsNot Nothing Then
                    F.Locked = True 'Only added files can be unlocked
                    ' The flash-loaded instance stays private for comparison; callers only see the
                    ' copy, so their edits show up as differences in Update.
                    _Files.Add(F)
                    _FilesPublic.Add(F.CopyFile)
                End If
            Next
        End With
    End Sub

    Public Overrides ReadOnly Property FileCount() As Integer
        Get
            Return _FilesPublic.Count
        End Get
    End Property

    Public Overrides Function GetFile(ByVal Index As Integer) As File
        Return FileByIndex(Index)
    End Function

    Public Function FileByIndex(ByVal Index As Int32) As FlashFile
        Return _FilesPublic(Index)
    End Function

    Default Public Overloads Overrides ReadOnly Property Item(ByVal ID As FileID) As File
        Get
            With _FilesPublic
                Dim Index As Int32
                For Index = 0 To .Count - 1
                    ' Linear search of the public list; it returns the caller-visible instance,
                    ' not a copy.
                    If .FileByIndex(Index).FileID = ID Then Return .FileByIndex(Index)
                Next
            End With
            Return Nothing  'Not found
        End Get
    End Property

    Default Public Overloads ReadOnly Property Item(ByVal FileType As Byte, ByVal Number As Int32) As File
        Get
            Return Item(New FileID(FileType, Number))
        End Get
    End Property

    Default Public Overloads ReadOnly Property Item(ByVal FileType As FileClassification, ByVal Number As Int32) As File
        Get
            Return Item(Convert.ToByte(FileType), Number)
        End Get
    End Property

    ''' <summary>
    ''' Reads a specific file's data from flash into memory
    ''' </summary>
    ''' <param name="Dir"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function _ReadFile(ByVal Dir As DirectoryEntry, Optional ByVal PartialLoad As Boolean = True) As FlashFile
        Try
            Dim f As FlashFile = FlashFile.Create(Dir.FileID)
            ' File layout: an Int32 item count, then for each item a 12-byte header of three
            ' Int32s followed by that many data bytes.
            Dim FileBytes() As Byte = _GetDataCache(Dir.FileOffset, 4, "Read File Item Count", False)
            Dim NumItems As Int32 = BitConverter.ToInt32(FileBytes, 0)
            Dim StartPos As Int32 = 4
            If NumItems > 0 Then
                Dim Index As Int32
                For Index = 0 To NumItems - 1
                    FileBytes = _GetDataCache(Dir.FileOffset + StartPos, 12, "Read File Item", False)
                    Dim ItemNumber As Int32 = BitConverter.ToInt32(FileBytes, 0)
                    Dim ItemType As Int32 = BitConverter.ToInt32(FileBytes, 4)
                    Dim ItemLength As Int32 = BitConverter.ToInt32(FileBytes, 8)
                    StartPos += 12
                    ' An item longer than its whole file, less its header, marks corruption;
                    ' returning Nothing leaves this file out of both lists.
                    If ItemLength <= 0 Or ItemLength + 12 > Dir.FileLength Then
                        Corrupted("File Item with ID=" & ItemNumber & " has invalid file length " & ItemLength)
                        Return Nothing
                    End If
                    'Now we must create the item... This works by looking up the item corresponding to the item ID
                    Dim NewItem As FileItem
                    Try
                        NewItem = FileItem.Create(ItemType, ItemNumber)
                    Catch ex As Exception
                        Corrupted("Cannot create flash file item for item " & ItemNumber & ":" & ex.Message)
                        Return Nothing
                    End Try
                    ' With partial loading, items over 100 bytes keep only their first 100 bytes
                    ' plus their full length; FullyLoad fetches the rest later.
                    If ItemLength > 100 And PartialLoad Then
                        FileBytes = _GetDataCache(Dir.FileOffset + StartPos, 100, "Read File Item Data", False) 'Load the header first
                        NewItem.LoadData(FileBytes, ItemLength, True)
                    Else
                        FileBytes = _GetDataCache(Dir.FileOffset + StartPos, ItemLength, "Read File Item Data", False) 'Load the entire item
                        NewItem.LoadData(FileBytes, ItemLength, False)
                    End If
                    f.AddReplaceValue(NewItem) 'Add the item to the file
                    ' StartPos advances by the full length even after a partial read, so the next
                    ' header is found at the right place.
                    StartPos += ItemLength
                Next
            End If
            Return f
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    

    ''' <summary>
    ''' Saves the updated Filesystem directory after any changes have been made in the contents
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub _SaveDirectory()
        Try
            If Not _Device.IsConnected Then Throw New CommunicationException("Device not connected", , ExceptionSeverity.Critical)
            Dim NumFiles As Int32 = _Directory.Count
            ' Only the used part is written: 3 files give 4 + 3 * 16 = 52 bytes, and the fourth
            ' Int32 of each entry stays 0. Older entries beyond the count stay in flash but are
            ' never read, because the count bounds the read.
            Dim DirBytes(4 + NumFiles * DirectoryEntry.SizeInBytes - 1) As Byte 'directory table is an Int32 + max of 127 entries of each 16 bytes
            Dim I() As Byte = BitConverter.GetBytes(NumFiles)
            I.CopyTo(DirBytes, 0)
            With _Directory
                If NumFiles > 0 Then
                    Dim ByteIndex As Int32 = 4
                    Dim Index As Int32
                    For Index = 0 To NumFiles - 1
                        With .Item(Index)
                            I = BitConverter.GetBytes(.FileID.ID)
                            I.CopyTo(DirBytes, ByteIndex)
                            I = BitConverter.GetBytes(.FileOffset)
                            I.CopyTo(DirBytes, ByteIndex + 4)
                            I = BitConverter.GetBytes(.FileLength)
                            I.CopyTo(DirBytes, ByteIndex + 8)
                            ByteIndex += DirectoryEntry.SizeInBytes '4 bytes ID, 4 bytes offset, 4bytes FileLength, 4 bytes extra
                        End With
                    Next
                End If
            End With
            ' Entries are written in offset order, the order DirectoryTable keeps.
            _PutData(_DirBaseAddr, DirBytes, "Save Flash Directory")
        Catch ex As Exception
            Throw New FileSystemException("Unable to save flash file directory", ex, ExceptionSeverity.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Formats the filesystem
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub FormatFilesystem(Optional ByVal Callback As TaskProgressCallback = Nothing)
        If Not _Device.IsConnected Then Throw New CommunicationException("Unable to perform flash format: Device not connected", , ExceptionSeverity.Critical)
        ' Sector 0 lies below DirBaseAddr and is never erased here; sectors 1 to 7 hold the
        ' directory and all files.
        For SectorNum As Int32 = 1 To NumSectors - 1
            ' Sector 1 reports 100 * 1 / 7, about 14 percent, and sector 7 reports 100.
            If Callback IsNot Nothing Then Callback(100 * SectorNum / (NumSectors - 1), New String() {"Formatting flash sector " & SectorNum})
            _EraseSector(SectorNum, "Formatting sector " & SectorNum)
        Next
        _Directory.Clear()
        _Files.Clear()
        _FilesPublic.Clear()
        FlushCache()
        ResetCorruptionStatus()
        ' With the tables empty this writes a count of 0, replacing the -1 left by the erase with
        ' a formatted, empty directory.
        _SaveDirectory()
    End Sub

    ''' <summary>
    ''' Reloads a file from Flash if it only partially loads it.
    ''' </summary>
    ''' <param name="FileToLoad"></param>
    ''' <remarks></remarks>
    Public Overrides Sub FullyLoad(ByVal FileToLoad As File)
        Try
            If FileToLoad Is Nothing Then Throw New ArgumentNullException
            Dim ffTarget As FlashFile = TryCast(FileToLoad, FlashFile)
            If ffTarget Is Nothing Then Throw New FileSystemException("Unable to reload file of type " & TypeName(FileToLoad) & " with this filesystem", , ExceptionSeverity.Critical)
            If Not ffTarget.IsPartiallyLoaded Then Exit Sub 'Nothing to load
            ' The location comes from _Directory, the last saved layout, so this must run before
            ' Update reuses that space.
            Dim dirEntry As DirectoryEntry = _Directory(ffTarget.FileID) 'Find out where the file is
            If dirEntry Is Nothing Then Throw New IO.FileNotFoundException("File " & FileToLoad.Name & " doesn't exist in flash")
            Dim Bytes() As Byte = _GetDataCache(dirEntry.FileOffset, 4, "Reload file " & ffTarget.FileID.ID)
            Dim NumItems As Int32 = BitConverter.ToInt32(Bytes, 0)
            Dim Index As Int32
            Dim StartPos As Int32 = 4
            If NumItems > 0 Then
                For Index = 0 To NumItems - 1
                    Bytes = _GetDataCache(dirEntry.FileOffset + StartPos, 12, "Reload file " & ffTarget.FileID.ID)
                    Dim ItemNumber As Int32 = BitConverter.ToInt32(Bytes, 0)
                    Dim ItemType As Int32 = BitConverter.ToInt32(Bytes, 4)
                    Dim ItemLength As Int32 = BitConverter.ToInt32(Bytes, 8)
                    StartPos += 12
                    If ItemLength <= 0 Or ItemLength + 12 > dirEntry.FileLength Then
                        Corrupted("File with ID=" & ItemNumber & " has invalid file length " & ItemLength)
                        Exit Sub
                    End If
                    Dim itmTarget As FileItem = ffTarget.ItemByNumber(ItemNumber)
                    ' Only items still partial and of the same type are replaced; fully loaded
                    ' items keep any in-memory edits.
                    If itmTarget IsNot Nothing AndAlso itmTarget.IsPartiallyLoaded AndAlso CInt(itmTarget.ItemType) = ItemType Then
                        'Only reload those items that are partially loaded and have the right type
                        Bytes = _GetDataCache(dirEntry.FileOffset + StartPos, ItemLength, "Reload file " & ffTarget.FileID.ID)
                        itmTarget.LoadData(Bytes, ItemLength, False)
                    End If
                    StartPos += ItemLength
                Next
            End If
        Catch ex As Exception
            Throw New FileSystemException("Unable to fully load file " & FileToLoad.Name & ":" & ex.Message, ex, ExceptionSeverity.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Updates the flash contents so that the changed files are effectively written to it
    ''' </summary>
    ''' <param name="Callback"></param>
    ''' <remarks></remarks>
    Public Overrides Sub Update(Optional ByVal Callback As TaskProgressCallback = Nothing)
        Try
            Dim UpdateRequired As Boolean = False

            ' Updates are refused while corruption is flagged; in this class only ReLoad and
            ' FormatFilesystem reset the flag.
            If IsCorrupt Then Throw New FileSystemException("Cannot perform flash update since corruption has been detected", , ExceptionSeverity.Critical)
            Dim TProgress As New TaskProgressMediator(Callback)
            TProgress.FirstTask(1, "Initializing filesystem access")
            If Callback IsNot Nothing Then Callback(0, New String() {"Preparing filesystem update"})
            'Work on a copy of the directory
            Dim DirCopy As DirectoryTable = _Directory.Copy
            'Ok change list
            Dim DelayedChange As New FileList(_MaxFiles) 'List of files that are changed/deleted as soon as we are able to build up a new directory...
            'Start by checking that all files that were deleted or changed are no longer in the _Files collection
            With _Files 'All private files in flash currently
                ' _Files mirrors what flash holds and _FilesPublic is what callers edited. A file
                ' is rewritten when its public copy differs, dropped when only the private one
                ' exists, and newly written when only the public one exists.
                Dim Index As Int32
                For Index = 0 To .Count - 1
                    Dim Modified As Boolean = False
                    Dim PFile As FlashFile = .FileByIndex(Index) 'Active private file
                    Dim PublicFile As FlashFile = _FilesPublic.File(PFile.FileID) 'This is in the public files which are only included in flash if changed
                    If PublicFile IsNot Nothing Then
                        If PFile <> PublicFile Then 'It's been modified
                            UpdateRequired = True
                            DelayedChange.Add(PublicFile)
                            ' Removing the old entry from the working directory frees its space,
                            ' so the new placement may reuse or overlap the old location.
                            DirCopy.Remove(PFile.FileID)
                            ' The rest of a partially loaded file must be read now, through
                            ' _Directory, which still points at the old location, before any write
                            ' below can reuse that space and before Encode runs.
                            If PublicFile.IsPartiallyLoaded Then FullyLoad(PublicFile)
                        End If
                    Else
                        UpdateRequired = True
                        ' A deleted file only loses its directory entry; its bytes stay in flash
                        ' until overwritten.
                        DirCopy.Remove(PFile.FileID) 'File was deleted
                    End If
                Next
            End With
            'Now check what changes we need to add
            With _FilesPublic 'All public files on flash currently
                Dim Index As Int32
                For Index = 0 To .Count - 1
                    Dim PublicFile As FlashFile = .FileByIndex(Index)
                    Dim PrivateFile As FlashFile = _Files.File(PublicFile.FileID)
                    If PrivateFile Is Nothing Then
                        UpdateRequired = True
                        DelayedChange.Add(PublicFile)
                    End If
                Next
            End With
            ' A deletion alone sets UpdateRequired with an empty DelayedChange, so the directory
            ' is still rewritten in that case.
            If Not UpdateRequired AndAlso DelayedChange.Count = 0 Then Exit Sub 'Nothing needs be done anyway
            'Now we have a pure set of updates that must be applied to the directory. This cannot (and will not be mixed) with completely deleted files.
            'Keep the deletes in the directory and merge the updates into the directory
            Try

                With DelayedChange 'Find a good spot in the directory for the new or modified files
                    Dim Index As Int32
                    ' Placement runs in list order and each entry is added at once, so later files
                    ' in the same update avoid the space just given to earlier ones.
                    For Index = 0 To .Count - 1
                        Dim FFile As FlashFile = .FileByIndex(Index)
                        ' The directory area holds at most _MaxFiles entries.
                        If DirCopy.Count >= _MaxFiles Then Throw New FileSystemFullException
                        Dim NewOffset As Int32 = _FindBestLocationForFile(DirCopy, FFile)
                        DirCopy.Add(New DirectoryEntry(FFile.FileID, NewOffset, FFile.Size))
                    Next
                End With
            Catch ex As FileSystemFullException 'We are basically into deep shit here...
                Throw ex

            End Try
            'And once here, we can finally get to writing to the files that have changed
            With DelayedChange
                ' One task per written file, plus the initial task and the directory task.
                TProgress.TaskCount = .Count + 2
                Dim Index As Int32
                For Index = 0 To .Count - 1
                    Dim FFile As FlashFile = .FileByIndex(Index)
                    Dim DirEntry As DirectoryEntry = DirCopy(FFile.FileID)
                    If DirEntry Is Nothing Then Throw New IO.FileNotFoundException("Unable to locate directory entry for modified file " & FFile.FileID.ID)
                    TProgress.NewTask("Writing " & FFile.Name)
                    Dim Bytes() As Byte = FFile.Encode
                    ' The slot was sized from Size(), so an encoding of any other length would not
                    ' fit the space reserved for it.
                    If Bytes.Length <> DirEntry.FileLength Then Throw New ArgumentException("Encoded file length for file " & FFile.Name & " " & Bytes.Length & " doesn't match directory " & DirEntry.FileLength)
                    _PutData(DirEntry.FileOffset, Bytes, "Writing file " & FFile.Name, AddressOf TProgress.TaskProgress)
                Next
            End With
            'Now we can simply dump the directory and wrap up...
            TProgress.NewTask("Updating flash directory")
            ' The in-memory directory and private list change only after every file write has
            ' succeeded, and the flash directory is written last.
            _Directory = DirCopy
            _Files.Clear()
            With _FilesPublic
                Dim Index As Int32
                For Index = 0 To .Count - 1
                    ' Rebuilding _Files from copies of the public files makes the next Update see
                    ' no differences, and later edits to public files do not reach the private
                    ' list.
                    _Files.Add(.FileByIndex(Index).CopyFile)
                Next
            End With
            _SaveDirectory()
        Catch ex As Exception
            Throw New FileSystemException("Unable to update flash contents:" & ex.Message, ex, ExceptionSeverity.Critical)
        End Try
    End Sub

    Private Function _FindBestLocationForFile(ByVal Directory As DirectoryTable, ByVal File As FlashFile) As Int32
        'Basically, this tries to find a free area of flash that is big enough to place the file in. Of course there is no real space allocation algorithm
        'it basically starts in the free area of the directory and keeps going up until is finds a location that can accomodate the file
        Dim NextOffset As Int32 = _DirBaseAddr + _DirMaxlength
        Dim UpperLimit As Int32 = _FlashSizeBytes - 1
        With Directory
            If .Count <= 0 Then
                ' With no files the whole area from 18432 to 131071 is free; the file must be
                ' smaller than 131071 - 18432 - 1 = 112638 bytes.
                If File.Size < UpperLimit - NextOffset - 1 Then Return NextOffset
                Throw New FileSystemFullException
            End If
            Dim Index As Int32
            For Index = 0 To .Count - 1
                If NextOffset > UpperLimit Then Exit For 'Nothing free anymore
                Dim ExistingFileBase As Int32 = .Item(Index).FileOffset
                ' A gap ends at the existing file's offset, rounded down to a 256-byte block.
                ExistingFileBase = ExistingFileBase \ _BlockSize * _BlockSize
                If ExistingFileBase - NextOffset >= File.Size Then Return NextOffset 'Found a free slot
                With .Item(Index)
                    ' The next candidate is the end of this file rounded up to a 256-byte
                    ' boundary: a file at 18432 of 1000 bytes ends at 19432, so the next candidate
                    ' is 19456.
                    NextOffset = .FileOffset + .FileLength
                    If NextOffset Mod _BlockSize <> 0 Then
                        NextOffset = (NextOffset \ _BlockSize + 1) * _BlockSize
                    Else
                        NextOffset = NextOffset \ _BlockSize * _BlockSize
                    End If
                End With
            Next
            ' Space after the last file runs to 131071, the last flash byte.
            If UpperLimit - NextOffset >= File.Size Then Return NextOffset 'We found a free slot at the end of the list
        End With
        Throw New FileSystemFullException()
    End Function

    ''' <summary>
    ''' Adds a file to the collection of files to be updated on the device.
    ''' </summary>
    ''' <param name="NewFile"></param>
    ''' <remarks></remarks>
    Public Overrides Sub Add(ByVal NewFile As File)
        Dim NF As FlashFile = TryCast(NewFile, FlashFile)
        If NF Is Nothing Then Throw New FileSystemException("This filesystem does not support " & TypeName(NewFile), , ExceptionSeverity.Critical)
        NF.Locked = True
        Me.Add(NF)
    End Sub
    
    ''' <summary>
    ''' Adds a file to the collection of files to be updated on the device.
    ''' </summary>
    ''' <param name="NewFile"></param>
    ''' <remarks></remarks>
    Public Overloads Sub Add(ByVal NewFile As FlashFile)
        NewFile.Locked = True
        ' An ID already present is replaced in the public list, and Update then rewrites that
        ' file.
        _FilesPublic.Add(NewFile)
    End Sub

    ''' <summary>
    ''' Deletes the File specified from the flash.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Delete(ByVal File As File) As Boolean
        Dim FF As FlashFile = TryCast(File, FlashFile)
        If FF Is Nothing Then Throw New FileSystemException("This filesystem does not support " & TypeName(File), , ExceptionSeverity.Critical)
        Return Delete(FF)
    End Function

    Public Overloads Function Delete(ByVal File As FlashFile) As Boolean
        ' Only the public list changes; flash follows on the next Update.
        Return _FilesPublic.Remove(File)
    End Function

    Public Overrides ReadOnly Property MemoryUsed() As Int32
        Get
            Dim Total As Int32 = 0
            With _Directory
                Dim Index As Int32
                For Index = 0 To .Count - 1
                    Dim TmpLength As Int32 = .Item(Index).FileLength
                    ' Each file counts as whole 256-byte blocks, so 1000 bytes count as 1024.
                    If TmpLength Mod _BlockSize <> 0 Then
                        TmpLength = (TmpLength \ _BlockSize + 1) * _BlockSize
                    Else
                        TmpLength = TmpLength \ _BlockSize * _BlockSize ' Space occupied by the blocks
                    End If
                    Total += TmpLength
                Next
            End With
            Return Total
        End Get
    End Property

    Public Overrides ReadOnly Property MemoryTotal() As Int32
        Get
            ' 131072 - 16384 - 2048 = 112640 bytes.
            Return _FlashSizeBytes - _DirBaseAddr - _DirMaxlength
        End Get
    End Property

    ''' <summary>
    ''' Converts a flash address to sector/offset pair
    ''' </summary>
    ''' <param name="FlashAddress"></param>
    ''' <param name="Sector"></param>
    ''' <param name="Offset"></param>
    ''' <remarks></remarks>
    Protected Sub AddressToSectorAndOffset(ByVal FlashAddress As Int32, ByRef Sector As Int32, ByRef Offset As Int32)
        ' Address 20000 gives sector 1, offset 3616.
        Sector = FlashAddress \ _FlashSectorSize
        Offset = FlashAddress - Sector * _FlashSectorSize
    End Sub
    ''' <summary>
    ''' Reads a number of bytes from a specific address in the flash memory.
    ''' </summary>
    ''' <param name="FlashAddr"></param>
    ''' <param name="Count"></param>
    ''' <param name="data"></param>
    ''' <param name="Index"></param>
    ''' <param name="HighLevelOperation"></param>
    ''' <remarks></remarks>
    Protected Overloads Sub _GetData(ByVal FlashAddr As Int32, ByVal Count As Int32, ByRef Data() As Byte, ByVal Index As Int32, ByVal HighLevelOperation As String, Optional ByVal ForceReload As Boolean = False)
        Dim TmpData() As Byte = _GetData(FlashAddr, Count, HighLevelOperation, ForceReload)
        If Index + Count - 1 > UBound(Data) Then ReDim Data(Index + Count - 1)
        TmpData.CopyTo(Data, Index)
    End Sub

    ''' <summary>
    ''' Holds one window of flash bytes in memory; a read wholly inside the window is copied from it
    ''' without device traffic. Treat the returned array as read-only, since a miss whose read
    ''' length equals Count returns the cache array itself.
    ''' </summary>
    Protected Function _GetDataCache(ByVal FlashAddress As Int32, ByVal Count As Int32, ByVal HighLevelOperation As String, Optional ByVal ForceReload As Boolean = False) As Byte()
        Try
            Dim ReadLength As Int32 = 0
            Dim returnVal() As Byte = {} 'Initialize a dummy value
            If Count <= 0 Then Return returnVal

            If ForceReload Then FlushCache()
            If _CacheFlashAddress >= 0 AndAlso _CacheData.Count > 0 AndAlso FlashAddress >= _CacheFlashAddress AndAlso FlashAddress + Count <= _CacheFlashAddress + _CacheData.Length Then
                'The sector is already in the cache
                ReDim returnVal(Count - 1)
                Array.Copy(_CacheData, FlashAddress - _CacheFlashAddress, returnVal, 0, Count)
                Return returnVal
            End If
            'We did not find it in the cache.

            'Round the transfer length up to a multiple of the transfer size
            ReadLength = Count
            ' A miss reads the request rounded up to a multiple of 128 bytes, but not past the end
            ' of flash. A 12-byte item header read fetches 128 bytes, so the next header or a small
            ' item usually comes from memory.
            If ReadLength Mod _MaxTransferSize <> 0 Then ReadLength = (ReadLength \ _MaxTransferSize + 1) * _MaxTransferSize
            If FlashAddress + ReadLength > _FlashSizeBytes Then ReadLength = _FlashSizeBytes - FlashAddress
            _CacheData = _GetData(FlashAddress, ReadLength, HighLevelOperation, ForceReload)
            ' The window always starts at the requested address, so the copy below starts at index
            ' 0.
            _CacheFlashAddress = FlashAddress
            If _CacheData.Length = Count Then  'No Extra Byte
                Return _CacheData
            Else
                ReDim returnVal(Count - 1)
                Array.Copy(_CacheData, FlashAddress - _CacheFlashAddress, returnVal, 0, Count)
                Return returnVal
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Private Sub FlushCache()
        _CacheFlashAddress = -1
        ReDim _CacheData(-1)
        _CacheSectorNumber = -1
    End Sub

    ''' <summary>
    ''' Retrieves data from flash memory
    ''' </summary>
    ''' <param name="FlashAddr"></param>
    ''' <param name="Count"></param>
    ''' <param name="HighLevelOperation"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Overloads Function _GetData(ByVal FlashAddr As Int32, ByVal Count As Int32, ByVal HighLevelOperation As String, Optional ByVal ForceReload As Boolean = False) As Byte()
        ' Reads in chunks of at most 128 bytes that never cross a 16 KB sector end, loading each
        ' sector into the device buffer first. Example: 200 bytes at address 16300 read 84 bytes
        ' from sector 0 at offset 16300, then 116 bytes from sector 1 at offset 0.
        Try
            Dim Sector As Int32, Offset As Int32
            Dim FlashData() As Byte = {}
            If Count <= 0 Then Return FlashData
            ReDim FlashData(Count - 1)
            If ForceReload Then FlushCache()
            AddressToSectorAndOffset(FlashAddr, Sector, Offset)
            'Now come the different cases here. We know how many fullblocks must be read as well as the number of items contained
            'in the first partial block. If Offset <> 0 then the Sector in which the data begins has already been loaded -- otherwise we must load it
            'General approach is to read from each sector one _MaxTransferSize block at a time
            Dim BytesReadSoFar As Int32 = 0
            While BytesReadSoFar < Count
                ' _LoadSector sends nothing when this sector is already in the buffer, so
                ' consecutive reads in one sector load it once.
                _LoadSector(Sector, HighLevelOperation)
                Do
                    Dim NumToRead As Int32 = Count - BytesReadSoFar
                    If NumToRead > _MaxTransferSize Then NumToRead = _MaxTransferSize
                    If Offset + NumToRead > _FlashSectorSize Then NumToRead = _FlashSectorSize - Offset
                    _ReadBlock(Offset, NumToRead, FlashData, BytesReadSoFar, HighLevelOperation)
                    BytesReadSoFar += NumToRead
                    If BytesReadSoFar >= Count Then Exit Do 'This sector is read, jump back to while block then.
                    Offset += NumToRead 'Go to the next side
                    If Offset >= _FlashSectorSize Then 'Go to the next sector
                        Offset = 0
                        Sector += 1
                        Exit Do 'The sector must be loaded which is handled in the beginning of outer while block
                    End If
                Loop Until False 'We'll exit this within the loop :)
            End While
            Return FlashData
        Catch ex As Exception
            Throw New FileSystemException("Unable to read " & Count & " bytes from address " & Hex(FlashAddr), ex, ExceptionSeverity.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Writes data into the flash at a specific location
    ''' </summary>
    ''' <param name="FlashAddr"></param>
    ''' <param name="Data"></param>
    ''' <param name="HighLevelOperation"></param>
    ''' <param name="CallBack"></param>
    ''' <remarks></remarks>
    Protected Sub _PutData(ByVal FlashAddr As Int32, ByVal Data() As Byte, ByVal HighLevelOperation As String, Optional ByVal CallBack As TaskProgressCallback = Nothing)
        ' Each sector is written as read-modify-write. The sector is loaded into the device
        ' buffer, only the bytes in range are overwritten, then the sector is erased and the
        ' buffer saved back, so data outside the range in the same sector is kept. Example: 300
        ' bytes at address 32640 give sector 1, offset 16256. The first 128 bytes fill that sector
        ' to its end, then sector 2 takes 128 and 44 bytes from offset 0.
        Dim numBytes As Int32 = Data.Count
        Try
            Dim Sector As Int32, Offset As Int32
            ' Cached read bytes may no longer match flash once this write lands, so the cache is
            ' dropped before anything is sent.
            FlushCache()
            If numBytes <= 0 Then Exit Sub
            Dim NumTransferred As Int32 = 0
            AddressToSectorAndOffset(FlashAddr, Sector, Offset)
            'We start by loading a sector. It is assumed that we'll find it in good condition. Then we write to it until we either overflow the sector
            'or we run out of data. When this happens, we save the sector, get ready to load the next sector in.
            Dim MsgList() As String = {}
            Dim CallbackTimer As Stopwatch = Nothing
            If CallBack IsNot Nothing Then
                CallbackTimer = New Stopwatch()
                CallbackTimer.Start()
            End If
            While NumTransferred < numBytes
                ' Offset reaches the sector size only when the previous sector was filled to its
                ' end, so the next write starts at offset 0 of the following sector.
                If Offset >= _FlashSectorSize Then
                    Offset = 0
                    Sector += 1
                End If
                ' ForceReload makes the buffer hold the sector's current flash contents before the
                ' partial overwrite, even when the sector number matches the last one loaded.
                _LoadSector(Sector, HighLevelOperation, True)
                While Offset < _FlashSectorSize
                    Dim NumToWrite As Int32 = numBytes - NumTransferred
                    If NumToWrite > _MaxTransferSize Then NumToWrite = _MaxTransferSize
                    ' A block never crosses the sector end; the remainder goes to the next sector
                    ' on the next outer pass.
                    If Offset + NumToWrite > _FlashSectorSize Then NumToWrite = _FlashSectorSize - Offset
                    _WriteBlock(Offset, NumToWrite, Data, NumTransferred, HighLevelOperation)
                    NumTransferred += NumToWrite
                    If NumTransferred >= numBytes Then Exit While 'We reached the end of the data array
                    Offset += NumToWrite 'Move to end of last block
                    ' Progress is reported at most every 800 ms inside a sector and every 400 ms
                    ' after a sector save, as the percentage of bytes transferred; MsgList is
                    ' always empty.
                    If CallBack IsNot Nothing And CallbackTimer IsNot Nothing AndAlso CallbackTimer.ElapsedMilliseconds > 800 Then
                        CallBack(100.0 * NumTransferred / numBytes, MsgList)
                        CallbackTimer.Reset()
                        CallbackTimer.Start()
                    End If
                End While
                ' Erase only after every write for this sector is in the buffer and just before
                ' the save; the buffer, loaded before the erase, still holds the sector's old
                ' bytes outside the written range.
                _EraseSector(Sector, HighLevelOperation)
                _SaveSector(Sector, HighLevelOperation)
                If CallBack IsNot Nothing And CallbackTimer IsNot Nothing AndAlso CallbackTimer.ElapsedMilliseconds > 400 Then
                    CallBack(100.0 * NumTransferred / numBytes, MsgList)
                    CallbackTimer.Reset()
                    CallbackTimer.Start()
                End If
            End While
        Catch ex As Exception
            Throw New FileSystemException("Unable to write " & numBytes & " bytes from address " & Hex(FlashAddr), ex, ExceptionSeverity.Critical)
        End Try
    End Sub
 
    Private Sub _LoadSector(ByVal Sector As Int32, ByVal HighLevelOperation As String, Optional ByVal ForceReload As Boolean = False)
        ' _CacheSectorNumber tracks which sector the device buffer holds; FlushCache and
        ' _EraseSector set it to -1 to force the next load.
        If Not ForceReload And Sector = _CacheSectorNumber Then Exit Sub 'The Sector is already in the Cache
        _CacheSectorNumber = Sector
        _Device.Send("FL" & Sector, False, True, HighLevelOperation & ": Load Flash Sector " & Sector, True)
    End Sub


    Private Sub _ReadBlock(ByVal Offset As Int32, ByVal NumBytes As Int32, ByVal ByteData() As Byte, ByVal Index As Int32, ByVal HighLevelOperation As String)
        Try
            Dim ReceivedData As String = _Device.Send("FR" & Offset & "|" & NumBytes, "", False, HighLevelOperation & ":Flash Read " & NumBytes & " bytes @ " & Hex(Offset), False, Nothing, True)
            ' The device answers with two hex characters per byte, so a 128-byte read must return
            ' exactly 256 characters.
            If ReceivedData.Length <> 2 * NumBytes Then Throw New IncorrectResponseException("Invalid response from device during buffer read: Expected " & 2 * NumBytes & " bytes but got " & ReceivedData.Length)
            For b As Int32 = 0 To NumBytes - 1
                ByteData(b + Index) = Convert.ToByte(Int32.Parse(ReceivedData.Substring(b * 2, 2), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture))
            Next
        Catch ex As Exception
            Throw New FileSystemException("Unable to read " & NumBytes & " bytes from data buffer at offset " & Offset, ex, ExceptionSeverity.Critical)
        End Try
    End Sub

    Private Sub _WriteBlock(ByVal Offset As Int32, ByVal NumBytes As Int32, ByVal ByteData() As Byte, ByVal Index As Int32, ByVal HighLevelOperation As String)
        Try
            ' The offset goes in decimal and the data as a quoted run of two hex digits per byte.
            Dim Cmd As String = "FW" & Offset & "|""" 'This assumes we write Hex
            For b As Int32 = Index To Index + NumBytes - 1
                ' Hex gives no leading zero, so the padding turns 10 into "0A" and keeps every
                ' byte at two characters.
                Cmd &= Right("000" & Hex(ByteData(b)), 2)
            Next
            Cmd &= """"
            _Device.Send(Cmd, False, True, HighLevelOperation & ":Flash Write " & NumBytes & " bytes @ " & Hex(Offset), True)
        Catch ex As Exception
            Throw New FileSystemException("Unable to write " & NumBytes & " bytes to flash buffer at offset " & Offset, ex, ExceptionSeverity.Critical)
        End Try
    End Sub

    Private Sub _EraseSector(ByVal Sector As Int32, ByVal HighLevelOperation As String)
        Try
            ' Erased bytes no longer match anything cached, so both the read window and the loaded
            ' sector number are dropped.
            FlushCache()
            _Device.Send("FERASE" & Sector, False, True, HighLevelOperation & ":Erase Flash Sector " & Sector, True)
        Catch ex As Exception
            Throw New FileSystemException("Unable to erase flash sector " & Sector, ex, ExceptionSeverity.Critical)
        End Try
    End Sub
    'Saves the contents of the flash buffer to flash
    Private Sub _SaveSector(ByVal Sector As Int32, ByVal HighLevelOperation As String)
        Try
            _Device.Send("FS" & Sector, False, True, HighLevelOperation & ":Save Flash Sector " & Sector, True)
        Catch ex As Exception
            Throw New FileSystemException("Unable to save flash sector " & Sector, ex, ExceptionSeverity.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Instantiates an appropriate flash file based on the file type requested
    ''' </summary>
    ''' <param name="FileType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function CreateNewFile(ByVal FileType As FileClassification) As File
        Return FlashFile.Create(FileType)
    End Function


#Region "Additional classes"

    ''' <summary>
    ''' Class reserved for DSP Application Files
    ''' </summary>
    ''' <remarks></remarks>
Friend Class ApplicationFile
        Inherits FlashFile

        Friend Sub New(ByVal FileNumber As Integer)
            MyBase.New(FileClassification.Application, FileNumber)
        End Sub

        Friend Sub New()
            Me.New(0)
        End Sub

        Public Overrides ReadOnly Property FileTypeDescription() As String
            Get
                Return "DSP Application File"
            End Get
        End Property

        Public ReadOnly Property SourceFileName() As String
            Get
                Return ItemValue(1, "[Unknown]")
            End Get
        End Property

        Public ReadOnly Property SourceFileDate() As String
            Get
                Return ItemValue(2, "[Unknown]")
            End Get
        End Property

        Public Overrides ReadOnly Property IsSystemFile() As Boolean
            Get
                Return True 'Applications are always system files
            End Get
        End Property

        Public Overrides ReadOnly Property IsCalibrationFile() As Boolean
            Get
                Return False 'Application files are never calibration files.
            End Get
        End Property

    End Class


    ''' <summary>
    ''' Class reserved for SysCon scripts. SysCon scripts handle the bootup process.
    ''' </summary>
    ''' <remarks></remarks>
Friend Class ScriptFile
        Inherits FlashFile

        Friend Sub New(ByVal FileNumber As Integer)
            MyBase.New(FileClassification.Script, FileNumber)
        End Sub
        Friend Sub New()
            Me.New(0)
        End Sub

        Public Overrides ReadOnly Property FileTypeDescription() As String
            Get
                Return "Script File"
            End Get
        End Property

        Public ReadOnly Property SourceFileName() As String
            Get
                Return ItemValue(1, "[Unknown]")
            End Get
        End Property

        Public ReadOnly Property SourceFileDate() As String
            Get
                Return ItemValue(2, "[Unknown]")
            End Get
        End Property

        Public Overrides ReadOnly Property IsSystemFile() As Boolean
            Get
                ' Script numbers below 100 are system files; 100 and above are not.
                Return (Number < 100)
            End Get
        End Property

        Public Overrides ReadOnly Property IsCalibrationFile() As Boolean
            Get
                Return False 'Script files are never calibration files.
            End Get
        End Property
    End Class


    ''' <summary>
    ''' Class reserved for system data files.
    ''' </summary>
    ''' <remarks></remarks>
Friend Class SystemDataFile
        Inherits FlashFile

        Friend Sub New(ByVal FileNumber As Integer)
            MyBase.New(FileClassification.SystemData, FileNumber)
        End Sub
        Friend Sub New()
            Me.New(0)
        End Sub

        Public Overrides ReadOnly Property FileTypeDescription() As String
            Get
                Return "System Data File"
            End Get
        End Property

        Public Overrides ReadOnly Property IsSystemFile() As Boolean
            Get
                Return True 'System data files are always system files
            End Get
        End Property

        Public Overrides ReadOnly Property IsCalibrationFile() As Boolean
            Get
                ' Only system data file number 0 counts as calibration.
                Return Number = 0
            End Get
        End Property
    End Class


    ''' <summary>
    ''' Represents an individual file entry in Flash
    ''' </summary>
    ''' <remarks></remarks>
Private Class DirectoryEntry

        Public ReadOnly FileID As FileID
        Public ReadOnly FileOffset As Int32 = -1
        Public ReadOnly FileLength As Int32 = -1

        Public Sub New(ByVal FileID As FileID, ByVal FileOffset As Int32, ByVal FileLength As Int32)
            Me.FileID = FileID.Copy
            Me.FileOffset = FileOffset
            Me.FileLength = FileLength
        End Sub

        Public Sub New(ByVal FileID As Int32, ByVal FileOffset As Int32, ByVal FileLength As Int32)
            Me.FileID = New FileID(FileID)
            Me.FileOffset = FileOffset
            Me.FileLength = FileLength
        End Sub

        Public Function Copy() As DirectoryEntry
            Return New DirectoryEntry(Me.FileID, FileOffset, FileLength)
        End Function

        Public Shared ReadOnly Property SizeInBytes() As Int32
            Get
                Return 16
            End Get
        End Property

    End Class


    ''' <summary>
    ''' A directory table is a symbol table of DirectoryENtries sorted on offset.
    ''' </summary>
    ''' <remarks></remarks>
Private Class DirectoryTable
        Private _Table As New Generic.SortedList(Of Int32, DirectoryEntry)
        Public ReadOnly MaxLength As Int32 = 128 'This is the maximum permissible length based on filesystem limitations

        Public Sub New(ByVal MaxLength As Integer)
            Me.MaxLength = MaxLength
        End Sub

        ''' <summary>
        ''' One entry per FileID: an existing entry for the same ID is removed first. A different ID
        ''' at an offset already in use makes SortedList.Add throw ArgumentException.
        ''' </summary>
        Public Sub Add(ByVal Item As DirectoryEntry)
            Dim DE As DirectoryEntry = Me(Item.FileID) 'See if there's an existing
            If DE IsNot Nothing Then Remove(DE) 'Remove existing ID
            _Table.Add(Item.FileOffset, Item)
        End Sub

        Public Sub Remove(ByVal Item As DirectoryEntry)
            Dim I As Int32 = _Table.IndexOfValue(Item)
            If I >= 0 Then _Table.RemoveAt(I)
        End Sub

        Public Sub Remove(ByVal ID As FileID)
            With _Table
                Dim I As Int32
                For I = 0 To .Count - 1
                    If .Values(I).FileID = ID Then
                        ' Exit For right after RemoveAt keeps the loop from running over the
                        ' shifted indices.
                        .RemoveAt(I)
                        Exit For
                    End If
                Next
            End With
        End Sub


        Public ReadOnly Property Count() As Int32
            Get
                Return _Table.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Int32) As DirectoryEntry
            Get
                Return _Table.Values(Index)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal ID As FileID) As DirectoryEntry
            Get
                With _Table
                    Dim I As Int32
                    For I = 0 To .Count - 1
                        If .Values(I).FileID = ID Then Return .Values(I)
                    Next
                End With
                Return Nothing
            End Get
        End Property

        Public Sub Clear()
            _Table.Clear()
        End Sub

        ''' <summary>
        ''' The copy shares the entry objects; their fields are ReadOnly, so neither table can
        ''' change the other's entries.
        ''' </summary>
        Public Function Copy() As DirectoryTable
            Dim T As New DirectoryTable(Me.MaxLength)
            Dim I As Int32
            For I = 0 To Count - 1
                T.Add(Item(I))
            Next
            Return T
        End Function
    End Class

    ''' <summary>
    ''' A File List is a symbol table of FFSFiles indexed by file ID
    ''' </summary>
    ''' <remarks></remarks>
    Private Class FileList
        Private _Files As New Generic.SortedList(Of Int32, FlashFile)
        Public ReadOnly MaxLength As Int32 = 128
        Public Sub New(ByVal MaxFileCount As Int32)
            MaxLength = MaxFileCount
        End Sub

        Public ReadOnly Property Count() As Int32
            Get
                Return _Files.Count
            End Get
        End Property

        Public Sub Clear()
            _Files.Clear()
        End Sub

        Public Sub Add(ByVal File As FlashFile)
            With _Files
                ' One file per FileID.ID; adding an ID already present replaces the earlier file.
                If .ContainsKey(File.FileID.ID) Then .Remove(File.FileID.ID)
                .Add(File.FileID.ID, File)
            End With
        End Sub

        Default Public ReadOnly Property FileByIndex(ByVal Index As Int32) As FlashFile
            Get
                Return _Files.Values(Index)
            End Get
        End Property

        Public ReadOnly Property File(ByVal ID As FileID) As FlashFile
            Get
                If Not _Files.ContainsKey(ID.ID) Then Return Nothing
                Return _Files.Item(ID.ID)
            End Get
        End Property

        Public Function Remove(ByVal File As FlashFile) As Boolean
            Return _Files.Remove(File.FileID.ID)
        End Function

        Public Overloads Shared Operator =(ByVal V1 As FileList, ByVal V2 As FileList) As Boolean
            If V1 Is Nothing AndAlso V2 Is Nothing Then Return True 'Equal
            If (V1 Is Nothing) Xor (V2 Is Nothing) Then Return False 'One is defined, the other is not.
            ' Both lists stay sorted by ID, so when the ID sets match, comparing by position
            ' compares files with the same ID.
            If V1.Count <> V2.Count Then Return False 'One has more files than the other
            Dim Index As Int32
            For Index = 0 To V1.Count - 1
                If V1.FileByIndex(Index) <> V2.FileByIndex(Index) Then Return False 'Two referenced files are not the same.
            Next
            Return True
        End Operator

        Public Overloads Shared Operator <>(ByVal V1 As FileList, ByVal V2 As FileList) As Boolean
            Return Not V1 = V2
        End Operator

    End Class

#Region "Additional classes for Via Filesystem"

''' <summary>
''' FlashFiles contain information about files supported by the obtaza filesystem and are a stepping stone between filesTables and Files.
''' FlashFiles delegate responsibility for conversion of data into binary to FileItems, which are manipulated in this class. FlashFiles exist before and
''' after they are written into Flash. FlashFiles are never exposed to the user directly and only their FileINterface interface will be exposed.
''' </summary>
''' <remarks></remarks>
Friend MustInherit Class FlashFile
    Inherits File
#Region "Class Inner workings"
    '*********************************************************************************************************************************************
    ' CLASS INNER WORKINGS --------------------------------------------------------------------------------------------------------------------------
    '*********************************************************************************************************************************************
    Protected _FileType As Byte = 0
    Protected _FileNumber As Int32 = 0
    Private _Locked As Boolean = False                          'Locked files cannot be modified when added to the filesystem and cannot be unlocked if they are
    'Contains a list of file Items indexed by the number associated with the item. Each item number can exist once and only one.
    Protected _Items As New Generic.SortedList(Of Int32, FileItem)

    Public ReadOnly Property FileID() As FileID
        Get
            Return (New FileID(_FileType, _FileNumber))
        End Get
    End Property

    Public Property Number() As Integer
        Get
            Return _FileNumber
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then Throw New FileSystemException("Negative file numbers are not allowed", , ExceptionSeverity.Critical)
            ' The lock keeps FileID, which keys the file lists, from changing once the file has
            ' been added.
            If _Locked Then Throw New FileSystemException("Cannot modify the file number once the file has been added to the filesystem.", , ExceptionSeverity.Critical)
            _FileNumber = value
        End Set
    End Property

    Friend Property Locked() As Boolean
        Get
            Return _Locked
        End Get
        Set(ByVal value As Boolean)
            _Locked = value
        End Set
    End Property

    Public Overrides ReadOnly Property FileType() As FileClassification
        Get
            For Each f As FileClassification In [Enum].GetValues(GetType(FileClassification))
                ' A byte with no matching FileClassification yields Unknown rather than an error.
                If f = CInt(_FileType) Then Return f
            Next
            Return FileClassification.Unknown
        End Get
    End Property

    '                                                    *****************************************
    'Protected constructor for new instances of the class by its inherited classes onl
    '                                                    *****************************************
    Protected Sub New(ByVal FileType As Byte, Optional ByVal FileNumber As Int32 = 0)
        If FileNumber < 0 Then Throw New ArgumentException("Illegal file number " & FileNumber)
        _FileNumber = FileNumber
        _FileType = FileType
        _Locked = False
    End Sub

    Protected Sub New(ByVal FileType As FileClassification, Optional ByVal FileNumber As Int32 = 0)
        Me.New(Convert.ToByte(FileType), FileNumber)
    End Sub


#End Region

    ''' <summary>
    ''' Returns the number of items contained within the file
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property ItemCount() As Integer
        Get
            Return _Items.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns the indexed FileItem from the file.
    ''' </summary>
    ''' <param name="index"></param>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Function ItemByIndex(ByVal index As Integer) As FileItem
        Return _Items.Values(index)
    End Function

    ''' <summary>
    ''' Returns the item corresponding to an item number or Nothing if there is no item with the required number
    ''' </summary>
    ''' <param name="ItemNumber"></param>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Overrides Function ItemByNumber(ByVal ItemNumber As Integer) As FileItem
        Dim It As FileItem = Nothing
        If Not _Items.TryGetValue(ItemNumber, It) Then Return Nothing
        Return It
    End Function

    'Returns the value of the string item corresponding to a particular number
    Public Overrides Function ItemValue(ByVal Number As Integer, ByVal DefaultValue As String) As String
        Dim It As FileItem = Me.ItemByNumber(Number)
        If It Is Nothing Then Return DefaultValue
        Return It.GetValue(DefaultValue)
    End Function

    ''' <summary>
    ''' Returns the value of the item corresponding to a particular number in integer format or DefaultValue if there is no such item.
    ''' </summary>
    ''' <param name="Number"></param>
    ''' <param name="DefaultValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ItemValue(ByVal Number As Integer, ByVal DefaultValue As Integer) As Integer
        Dim It As FileItem = Me.ItemByNumber(Number)
        If It Is Nothing Then Return DefaultValue
        Return It.GetValue(DefaultValue)
    End Function

    ''' <summary>
    ''' Returns the value of the item correspondong to a particular number in floating point format or DefaultValue if there is no such item
    ''' )</summary>
    ''' <param name="Number"></param>
    ''' <param name="DefaultValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ItemValue(ByVal Number As Integer, ByVal DefaultValue As Double) As Double
        Dim It As FileItem = Me.ItemByNumber(Number)
        If It Is Nothing Then Return DefaultValue
        Return It.GetValue(DefaultValue)
    End Function

    ''' <summary>
    ''' Returns a string that represents the FlashFile
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        Return Name & " [" & Size() & " bytes " & ItemCount & " items ]" & IIf(IsPartiallyLoaded, " Partial", "").ToString
    End Function

    'Adds or replaces an existing item with a new item
    Public Sub AddReplaceValue(ByVal Item As FileItem)
        With _Items
            If .ContainsKey(Item.Number) Then .Remove(Item.Number)
            .Add(Item.Number, Item)
        End With
    End Sub

    'Adds or replaces an existing item with a new string value item 
    Public Sub AddReplaceValue(ByVal Number As Int32, ByVal Value As String)
        If Value.Length >= 64 Then 'Necessary to treat special case of large string item overwhelming subsequent strings
            AddReplaceValue(New ItemBigString(Number, Value))
        Else
            AddReplaceValue(New ItemString(Number, Value))
        End If
    End Sub

    'Adds or replaces an existing item with a new floating point item
    Public Sub AddReplaceValue(ByVal Number As Int32, ByVal Value As Double)
        AddReplaceValue(New ItemFloat(Number, Value))
    End Sub

    'Adds or replaces an existing item with a new integer item
    Public Sub AddReplaceValue(ByVal Number As Integer, ByVal Value As Integer)
        AddReplaceValue(New ItemInteger(Number, Value))
    End Sub

    'Adds or replaces an existing item with a new binary value item 
    Public Sub AddReplaceValue(ByVal Number As Integer, ByVal Value() As Byte)
        AddReplaceValue(New ItemBinary(Number, Value))
    End Sub

    'Removes a file item and Returns either the removed item or Nothing if there was no such item.
    Public Function RemoveItem(ByVal Number As Int32) As FileItem
        With _Items
            If Not .ContainsKey(Number) Then Return Nothing
            Dim It As FileItem = .Item(Number)
            .Remove(Number)
            Return It
        End With
    End Function

    'Returns the name of the file stored in the item 0. 
    Public Overrides Property Name() As String
        Get
            Return ItemValue(0, "[No Name]")
        End Get
        Set(ByVal value As String)
            AddReplaceValue(New ItemString(0, value))
        End Set
    End Property

    ''' <summary>
    ''' Returns true if at least one field is only partially loaded)
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property IsPartiallyLoaded() As Boolean
        Get
            With _Items
                Dim Index As Int32
                For Index = 0 To .Count - 1
                    If .Values(Index).IsPartiallyLoaded Then Return True
                Next
            End With
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Copies the FlashFile
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Copy() As File
        Return CopyFile()
    End Function

    Public Function CopyFile() As FlashFile
        ' Passing True lets Activator reach the Friend parameterless constructors; the copy is
        ' unlocked and gets a copy of every item.
        Dim F As FlashFile = DirectCast(Activator.CreateInstance(Me.GetType, True), FlashFile)
        With F
            ._FileNumber = Me._FileNumber
            ._FileType = Me._FileType
            ._Locked = False
            'Now I want to copy all the items into the new File
            With _Items
                Dim Index As Int32
                For Index = 0 To .Count - 1
                    F.AddReplaceValue(.Values(Index).Copy)
                Next
            End With
        End With
        Return F
    End Function

    ''' <summary>
    ''' Writes the flashfile to the specified file in the APF format 1 item per line
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub WriteToDisk(ByVal FileName As String)
        Try
            ' A partial item holds only its first 100 bytes, so writing it out would lose the
            ' rest.
            If IsPartiallyLoaded Then Throw New FileSystemException("Cannot write partially loaded files to disk", , ExceptionSeverity.Critical)
            Using Writer As IO.StreamWriter = System.IO.File.CreateText(FileName)
                Writer.WriteLine(FileID.ID)
                Writer.WriteLine(_Items.Count)
                With _Items
                    Dim Index As Int32
                    For Index = 0 To .Count - 1
                        With .Values(Index)
                            Dim ItemData As String = .GetAPFData
                            ' Status is always written as -1, so LoadFromAPF accepts every item. A
                            ' header line reads, for example, 0,-1,3,12: item 0, status -1, type
                            ' 3, 12 characters of data.
                            Writer.WriteLine(.Number & ",-1," & Convert.ToInt32(.ItemType) & "," & ItemData.Length)
                            Writer.WriteLine(ItemData)
                        End With
                    Next
                End With
                Writer.Close()
            End Using
        Catch ex As Exception
            Throw New FileSystemException("Cannot write file " & FileName & ": " & ex.Message, ex, ExceptionSeverity.Critical)
        End Try
    End Sub

    Friend Shared Function Create(ByVal FileID As FileID) As FlashFile
        Return Create(FileID.FileType, FileID.FileNumber)
    End Function
    '******************************************************************************
    'Creates a FlashFile based on the file type
    '******************************************************************************
    Public Shared Function Create(ByVal NewFileType As Byte, ByVal FileNumber As Int32) As FlashFile
        For Each t As FileClassification In [Enum].GetValues(GetType(FileClassification))
            If t = CInt(NewFileType) Then Return Create(t, FileNumber)
        Next
        Throw New FileSystemException("Cannot create unknown file type " & NewFileType, , ExceptionSeverity.Minor)
    End Function

    '*****************************************************************************
    'Creates a FlashFile based on the file type
    '*****************************************************************************
    Public Shared Function Create(ByVal NewFileType As FileClassification, ByVal FileNumber As Int32) As FlashFile
        ' A type not listed here throws NotSupportedException; the byte overload throws
        ' FileSystemException when the byte matches no FileClassification.
        Select Case NewFileType
            Case FileClassification.Application : Return New ApplicationFile(FileNumber)
            Case FileClassification.Script : Return New ScriptFile(FileNumber)
            Case FileClassification.SystemData : Return New SystemDataFile(FileNumber)
            Case Else
                Throw New NotSupportedException("Cannot create file: Unknown file type " & CInt(NewFileType))
        End Select
    End Function

    'Loads a File from a file on disk
    '*****************************************************************************************************************************
    '   1 line for ID
    '   1 line for Number of items
    '   1 line per item with format "ItemNumber,Status,ItemType,RawText length"   Status = -1 if the item was created successfully
    '   The raw text data follows, string data mostly for complex items or string contents.
    '                      ***********************************************************************************************
    Public Shared Function LoadFromAPF(ByVal APFFileName As String) As FlashFile
        Try
            Using Reader As IO.StreamReader = System.IO.File.OpenText(APFFileName)
                Dim ID As Int32 = 0
                If Not Integer.TryParse(Reader.ReadLine, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, ID) Then Throw New ArgumentException("File ID is invalid")
                Dim D As FlashFile = Create(New FileID(ID))
                Dim NumItems As Int32 = 0
                If Not Integer.TryParse(Reader.ReadLine, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, NumItems) Then Throw New ArgumentException("Item Count is invalid")
                ' An APF file must hold between 1 and 1000 items.
                If NumItems <= 0 Or NumItems > 1000 Then Throw New ArgumentException("Illegal Item count")
                Dim Items As New List(Of FileItem)
                Dim L As Integer
                'Here it is important to always read the number of characters corresponding to the item definition. If the the definition has a LF character
                'in the middle then the next item will fail so instead we read the number of characters assuming automatic linefeeds
                For L = 0 To NumItems - 1
                    Dim Buff() As String = Reader.ReadLine.Split(","c)
                    If Buff.Length <> 4 Then Throw New ArgumentException("Invalid format for line " & (L + 1) & ": Expected 4 items but found " & Buff.Length)
                    Dim ItemNumber As Int32 = 0
                    If Not Integer.TryParse(Buff(0), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, ItemNumber) Then Throw New ArgumentException("Invalid format for item " & (L + 1) & " ID: Expected integer but got " & Buff(0))
                    Dim ItemStatus As Int32 = 0
                    If Not Integer.TryParse(Buff(1), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, ItemStatus) Then Throw New ArgumentException("Invalid format for item " & (L + 1) & " Status: Expected integer but got " & Buff(1))
                    Dim ItemType As Int32 = 0
                    If Not Integer.TryParse(Buff(2), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, ItemType) Then Throw New ArgumentException("Invalid format for item " & (L + 1) & " Type : Expected integer but got " & Buff(2))
                    Dim ItemLength As Int32 = 0
                    If Not Integer.TryParse(Buff(3), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, ItemLength) Then Throw New ArgumentException("Invalid format for item " & (L + 1) & " Length : Expected integer but got " & Buff(3))
                    If ItemLength < 0 Then Throw New ArgumentException("Illegal item length " & ItemLength & " in item & " & L + 1)
                    ' Data is read by character count rather than by line, so item text may
                    ' contain line breaks; a length of 0 reads nothing.
                    Dim Buff2(ItemLength - 1) As Char
                    If Reader.Read(Buff2, 0, ItemLength) <> ItemLength Then Throw New ArgumentException("Unexpected end of file when reading item " & (L + 1))
                    ' Items whose status is not -1 are skipped, but their text has already been
                    ' read, which keeps the reader aligned.
                    If ItemStatus = -1 Then 'File Item was successfully created. If not then ignore and continue so...
                        Dim FFI As FileItem
                        Try
                            FFI = FileItem.Create(ItemType, ItemNumber)
                        Catch ex As Exception
                            Throw New ArgumentException("Flash file item " & (L + 1) & " is invalid:" & ex.Message)
                        End Try
                        Try
                            FFI.SetAPFData(New String(Buff2))
                        Catch ex As Exception
                            Throw New FileSystemException("Cannot load flash file item " & (L + 1) & " data:" & ex.Message, ex, ExceptionSeverity.Critical)
                        End Try
                        Items.Add(FFI)
                    End If
                    ' These two reads consume the line end WriteLine adds after the item data, so
                    ' the file is expected to use CR LF line ends.
                    Reader.Read() 'Char 13
                    Reader.Read() 'Char 10
                Next
                Reader.Close()
                With Items
                    Dim Index As Int32
                    For Index = 0 To .Count - 1
                        Dim Index2 As Int32
                        For Index2 = 0 To .Count - 1
                            If Index = Index2 Then Continue For
                            ' Duplicate item numbers are rejected instead of letting
                            ' AddReplaceValue keep only the last one.
                            If .Item(Index).Number = .Item(Index2).Number Then _
                              Throw New Exception("This file contains duplicate items with number " & .Item(Index).Number)
                        Next
                        D.AddReplaceValue(.Item(Index))
                    Next
                End With
                Return D
            End Using
        Catch ex As Exception
            Throw New FileSystemException("Unable to load APF file " & APFFileName & ":" & ex.Message, ex, ExceptionSeverity.Minor)
        End Try
    End Function

    ''' <summary>
    ''' Imports a Tektronix Extended Hex (.x) file as an application file and returns the file.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function LoadXFile(ByVal XFileName As String, ByVal ApplicationNumber As Int32) As FlashFile 'Application exports are always unique to obtaza as a file
        'Basically the format of a Tektronix Extended Hex (.x) file (which is nothing but plain text) is as follows
        '"Length in HEX" "Address in hex" "3 = start address for code, 0 = data, 8 = end address for code, 6 = Segment start address" bytes
        'The address portion of the file is completely thrown away -- obtaza's DSP layout strategy is guaranteed to give a solid hex image only
        'if converted using offset 0 and overlaying everything from every page. Every single code file meant to run on an ADI SHARC uses that strategy
        Try
            Dim Lines() As String = IO.File.ReadAllLines(XFileName)
            Dim Image(-1) As Byte
            Dim I As Int32
            For I = 0 To Lines.Count - 1
                Dim CLine As String = Lines(I)
                ' Record lines start with "%"; any other line is ignored.
                If Not CLine.StartsWith("%") Then Continue For 'Lines without the record marker are skipped
                If CLine.Length < 7 Then Throw New ArgumentException("Line " & I & " has too few characters")
                Dim CLen As Int32 = Int32.Parse(CLine.Substring(1, 2), Globalization.NumberStyles.HexNumber Or Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite, Globalization.CultureInfo.InvariantCulture)
                If CLine.Length < CLen Then Throw New ArgumentException("Line " & I & " has too few characters")
                Dim Type As String = CLine.Substring(3, 1)
                ' An empty Case does not fall through in VB: type 6 lines leave the Select and are
                ' decoded below, type 3 lines are skipped and type 8 ends the scan.
                Select Case Type
                    Case "8" 'reached the end of code
                        Exit For
                    Case "6"
                    Case "3"
                        Continue For
                    Case Else
                        Throw New NotSupportedException("Line " & I & " has unsupported type " & Type)
                End Select
                Dim InVal As Int32 = Int32.Parse(CLine.Substring(4, 2), Globalization.NumberStyles.AllowHexSpecifier, Globalization.CultureInfo.InvariantCulture)
                ' The hex digit at index 6 gives how many characters to skip after index 7 before
                ' the byte data; a 4 makes the data start at index 11.
                Dim fOffset As Int32 = Int32.Parse(CLine.Substring(6, 1), Globalization.NumberStyles.AllowHexSpecifier, Globalization.CultureInfo.InvariantCulture)
                Dim Bytestring As String = CLine.Substring(7 + fOffset)
                If Bytestring.Length Mod 2 <> 0 Then Throw New ArgumentException("Line " & I & " has an uneven number of hex characters and cannot be properly decoded")
                Dim numbytes As Int32 = Bytestring.Length \ 2
                Dim First As Int32 = Image.Count
                ' Record data are appended in file order, and the record addresses play no part in
                ' the image.
                ReDim Preserve Image(Image.Count + numbytes - 1)
                Dim Index As Int32
                For Index = 0 To numbytes - 1
                    Image(First + Index) = Convert.ToByte(Int32.Parse(Bytestring.Substring(Index * 2, 2), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture))
                Next
            Next
            ' A file with no decoded data lines is refused.
            If Image.Count <= 0 Then Throw New ArgumentException("File contains no valid data")
            Dim ApplicationFile As New ApplicationFile(ApplicationNumber)
            With ApplicationFile
                With My.Computer.FileSystem.GetFileInfo(XFileName)
                    ' Item 1 holds the source file name and item 2 its creation time, read back by
                    ' SourceFileName and SourceFileDate; item 10 holds the image.
                    ApplicationFile.AddReplaceValue(New ItemString(1, .Name))
                    ApplicationFile.AddReplaceValue(New ItemString(2, .CreationTime.ToString("MMM d yyyy, hh:mm:ss")))
                End With
                .AddReplaceValue(New ItemBinary(10, Image))
            End With
            Return ApplicationFile
        Catch ex As Exception
            Throw New FileSystemException("Unable to decode " & XFileName & ":" & ex.Message, ex, ExceptionSeverity.Critical)
        End Try
    End Function

    ''' <summary>
    ''' With a Differences list the comparison keeps collecting and stops after about 11 entries;
    ''' without one it returns False at the first difference. A type difference always ends the
    ''' comparison.
    ''' </summary>
    Protected Overrides Function CompareToFile(ByVal File As File, Optional ByVal Differences As List(Of String) = Nothing) As Boolean
        Dim ReturnVal As Boolean = True
        Dim bFile As FlashFile = TryCast(File, FlashFile)
        'Compare item by item. First pass checks only the item numbers
        If bFile Is Nothing Then
            If Differences IsNot Nothing Then Differences.Add("Files are different types")
            Return False
        End If
        If Number <> bFile.Number Then
            ReturnVal = False
            If Differences IsNot Nothing Then
                Differences.Add("The files have different numbers - one is " & Number & " the other is " & bFile.Number)
            Else
                Return False
            End If
        End If
        If Me.FileID.FileType <> bFile.FileID.FileType Then
            ReturnVal = False
            If Differences IsNot Nothing Then
                Differences.Add("The files have different types - one is " & Me.FileID.FileType & " the other is " & bFile.FileID.FileType)
            End If
            Return False
        End If
        If ItemCount <> bFile.ItemCount Then
            ReturnVal = False
            If Differences IsNot Nothing Then
                Differences.Add("The files contain different numbers of items - one has " & ItemCount & " items and the other has " & bFile.ItemCount)
            Else
                Return False
            End If
            ' Counts differing by more than 5 end the comparison, even while differences are being
            ' collected.
            If Math.Abs(ItemCount - bFile.ItemCount) > 5 Then Return False 'Unequal by a lot
        End If
        With _Items
            Dim Index As Int32
            For Index = 0 To .Count - 1
                If Differences IsNot Nothing AndAlso Differences.Count > 10 Then Return False
                Dim i1 As FileItem = .Values(Index)
                Dim i2 As FileItem = bFile.ItemByNumber(i1.Number)
                If i2 IsNot Nothing Then
                    Dim ErrReason As String = ""
                    If Not i1.CompareTo(i2, ErrReason) Then
                        If Differences IsNot Nothing Then
                            ReturnVal = False
                            Differences.Add("Items " & i1.Number & " differ: " & ErrReason)
                        Else
                            Return False
                        End If
                    End If
                Else
                    ReturnVal = False
                    If Differences IsNot Nothing Then
                        Differences.Add("Only one file contains item number " & i1.Number)
                    Else
                        Return False
                    End If
                End If
            Next
        End With
        ' This second pass finds items present only in the other file, which the first pass cannot
        ' see.
        With bFile
            Dim Index As Int32
            For Index = 0 To .ItemCount - 1
                If Differences IsNot Nothing AndAlso Differences.Count > 10 Then Return False
                Dim i1 As FileItem = Nothing
                Dim i2 As FileItem = .ItemByIndex(Index)
                If i2 IsNot Nothing Then
                    i1 = Me.ItemByNumber(i2.Number)
                    If i1 Is Nothing Then
                        ReturnVal = False
                        If Differences IsNot Nothing Then
                            Differences.Add("Only one file contains item number " & i2.Number)
                        Else
                            Return False
                        End If
                    End If
                End If
            Next
        End With
        Return ReturnVal
    End Function

    ''' <summary>
    ''' Must equal the length of Encode: 4 bytes of item count plus each item's SizeOnDisk. Update
    ''' reserves flash space by this number.
    ''' </summary>
    Public Overrides Function Size() As Int32
        '4 bytes for the item count, followed by the items
        Dim Sum As Int32 = 4
        With _Items
            Dim Index As Integer
            For Index = 0 To .Count - 1
                Sum += .Values(Index).SizeOnDisk
            Next
        End With
        Return Sum
    End Function

    Friend Function Encode() As Byte()
        Dim Buffer() As Byte = BitConverter.GetBytes(ItemCount())
        Dim Index As Int32
        For Index = 0 To ItemCount - 1
            ' Items are encoded in item-number order, the order _Items keeps.
            Buffer = Buffer.Concat(ItemByIndex(Index).Encode).ToArray
        Next
        If Buffer.Length <> Size() Then Throw New ArgumentException("Error encoding file, size does not match")
        Return Buffer
    End Function

    Public Shared Function Create(ByVal FileType As FileClassification) As File
        ' Files created here always have number 0.
        Select Case FileType
            Case FileClassification.Application : Return New ApplicationFile()
            Case FileClassification.Script : Return New ScriptFile()
            Case FileClassification.SystemData : Return New SystemDataFile()
            Case Else
                Throw New FileSystemException("Unknown or unsupported file type " & FileType.ToString, , ExceptionSeverity.Critical)
        End Select
    End Function
End Class
#End Region

#End Region

End Class

End Namespace
