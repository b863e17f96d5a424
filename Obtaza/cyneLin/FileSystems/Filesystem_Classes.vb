Imports System.Collections.ObjectModel
Imports Obtaza.aiLibrary

Namespace cyneLin.FileSystems

#Region "File classes"

    ''' <summary>
    ''' Some common file functions
    ''' </summary>
    ''' <remarks></remarks>
    Friend MustInherit Class File
        Public MustOverride Property Name As String

        Public MustOverride Function Copy() As File

        Public MustOverride ReadOnly Property FileType As FileClassification

        Public MustOverride ReadOnly Property IsSystemFile As Boolean

        Public MustOverride ReadOnly Property IsCalibrationFile As Boolean

        Public MustOverride ReadOnly Property IsPartiallyLoaded As Boolean

        Public MustOverride ReadOnly Property FileTypeDescription As String

        Public MustOverride Function Size() As Integer

        ''' <summary>
        ''' Runs only after the type, name and size checks. When Differences is Nothing it may stop
        ''' at the first difference.
        ''' </summary>
        Protected MustOverride Function CompareToFile(ByVal File As File, Optional ByVal Differences As List(Of String) = Nothing) As Boolean

        Public Overrides Function ToString() As String
            Return Name & " " & FileTypeDescription
        End Function

#Region "Comparison code"

        ''' <summary>
        ''' File must not be Nothing because its type is read at once; the = operator guards against
        ''' that. Passing a Differences list collects every mismatch instead of stopping at the
        ''' first one.
        ''' </summary>
        Public Function CompareTo(ByVal File As File, Optional ByVal Differences As List(Of String) = Nothing) As Boolean
            ' Set False on a name or a size mismatch, so either one forces the final result to
            ' False. The non-short-circuit And still runs CompareToFile so its differences get
            ' listed.
            Dim HaveSameName As Boolean = True

            ' Must be the same type of file
            If Not Me.GetType().Equals(File.GetType()) Then
                ' Returns even when collecting differences, because the subclass comparison cannot
                ' run across two different types.
                If Differences IsNot Nothing Then Differences.Add("Files are different types: One is " & FileTypeDescription & " and the other is " & File.FileTypeDescription)
                Return False
            End If

            ' Compare each properties (if we halt on the first - return false)
            If Name <> File.Name Then
                HaveSameName = False
                If Differences IsNot Nothing Then
                    Differences.Add("The files have different names - one is '" & Name & "' the other is '" & File.Name & "'")
                Else
                    Return False
                End If
            End If
            If Size() <> File.Size Then
                HaveSameName = False
                If Differences IsNot Nothing Then
                    Differences.Add("The files have different sizes - one is " & Size() & " bytes the other is " & File.Size & " bytes")
                Else
                    Return False
                End If
            End If

            ' Call a virtual comparison function
            Return CompareToFile(File, Differences) And HaveSameName

        End Function

        ''' <summary>
        ''' Two Nothing values are equal and one Nothing value is unequal. Otherwise a full
        ''' comparison runs without a difference list.
        ''' </summary>
        Public Shared Operator =(ByVal V1 As File, ByVal V2 As File) As Boolean
            Dim Null1 As Boolean = (V1 Is Nothing)
            Dim Null2 As Boolean = (V2 Is Nothing)
            If (Null1 AndAlso Null2) Then Return True
            If Null1 Xor Null2 Then Return False
            Return V1.CompareTo(V2)
        End Operator

        Public Shared Operator <>(ByVal V1 As File, ByVal V2 As File) As Boolean
            Return Not (V1 = V2)
        End Operator

#End Region

#Region "Saving and Loading"

        ''' <summary>
        ''' Save a file to disk
        ''' </summary>
        ''' <param name="FileName">Name of the file</param>
        Public MustOverride Sub WriteToDisk(ByVal FileName As String)

        ''' <summary>
        ''' Load a file from disk
        ''' </summary>
        ''' <param name="FileName">Name of the file</param>
        ''' <param name="ApplicationNumber">Only used with X files</param>
        Public Shared Function LoadFromDisk(ByVal FileName As String, Optional ByVal ApplicationNumber As Integer = 0) As File
            ' Stays empty when the name has no dot, so such a name ends in NotSupportedException.
            Dim Ext As String = ""

            ' Make sure the path has an extension
            Dim I As Integer = FileName.LastIndexOf(".")
            ' Splits at the last dot and ignores case: "A.B.APF" gives "apf". A dot in a folder
            ' with no file extension gives a stray result, e.g. "C:\v1.2\fw" gives "2\fw".
            If I >= 0 Then Ext = FileName.Substring(I + 1).ToLower

            'Depending on the extension - load up the correct file type
            Select Case Ext
                Case "apf"
                    Return FlashFileSystem.FlashFile.LoadFromAPF(FileName)
                Case "x"
                    ' ApplicationNumber is used only here; it is ignored for .apf files.
                    Return FlashFileSystem.FlashFile.LoadXFile(FileName, ApplicationNumber)

                Case Else
                    Throw New NotSupportedException("File format ." & Ext & " is not supported")
            End Select
        End Function

#End Region

#Region "File item access"
        Public MustOverride ReadOnly Property ItemCount As Integer

        Public MustOverride Function ItemByNumber(ByVal ItemNumber As Integer) As FileItem

        Public MustOverride Function ItemValue(ByVal Number As Integer, ByVal DefaultValue As String) As String
        Public MustOverride Function ItemValue(ByVal Number As Integer, ByVal DefaultValue As Integer) As Integer
        Public MustOverride Function ItemValue(ByVal Number As Integer, ByVal DefaultValue As Double) As Double

#End Region
    End Class

#Region "FileID classes"
    ''' <summary>
    ''' This class supercedes the older system of using integers as the unique FileID. This also applies to all application keys
    ''' </summary>
    ''' <remarks>Nothing has changed with how we say files are stored in XREADs - its all just masking</remarks>
    Friend Class FileID
        ' Use an integer for backwards compatibility (no real memory advantage!)
        Protected _FileID As Integer = 0

        ''' <summary>
        ''' Takes the packed value as is, with no range check, unlike the type-and-number
        ''' constructor.
        ''' </summary>
        Friend Sub New(ByVal FileID As Integer)
            _FileID = FileID
        End Sub

        Friend Sub New(ByVal FileType As Byte, ByVal Number As Integer)
            ' Rejects negatives only. ToFileID keeps the low 16 bits, so number 65536 is stored as
            ' 0.
            If Number < 0 Then Throw New Exception("Illegal file number " & Number)
            _FileID = ToFileID(FileType, Number)
        End Sub

        Friend Sub New(ByVal FileType As FileClassification, ByVal Number As Integer)
            ' Convert.ToByte throws OverflowException if the classification value lies outside 0
            ' to 255.
            Me.New(Convert.ToByte(FileType), Number)
        End Sub

        ''' <summary>
        ''' Access for legacy code
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ID As Integer
            Get
                Return _FileID
            End Get
        End Property

        Public ReadOnly Property FileType As Byte
            Get
                Return GetFileType(_FileID)
            End Get
        End Property

        Public ReadOnly Property FileNumber As Integer
            Get
                Return GetFileNumber(_FileID)
            End Get
        End Property

        ''' <summary>
        ''' Example: type 3 and number 5 give (3 &lt;&lt; 16) Or 5 = 196613, which is hex 30005.
        ''' </summary>
        Public Shared Function ToFileID(ByVal FileType As Byte, ByVal Number As Integer) As Integer
            ' File type in upper 2 bytes, number in bottom 2 bytes
            Return (CInt(FileType) << 16) Or (Number And 65535)
        End Function

        Public Function Copy() As FileID
            Return New FileID(_FileID)
        End Function

        ''' <summary>
        ''' Inverse of ToFileID for the number: 196613 gives 5.
        ''' </summary>
        Public Shared Function GetFileNumber(ByVal FileID As Integer) As Integer
            Return (FileID And 65535)
        End Function

        ''' <summary>
        ''' Only bits 16 to 23 are kept, so 196613 gives type 3. Higher bits are ignored.
        ''' </summary>
        Public Shared Function GetFileType(ByVal FileID As Integer) As Byte
            Return CByte((FileID >> 16) And 255)
        End Function

        ''' <summary>
        ''' Equality holds when the packed integers match, i.e. same type and same number, whatever
        ''' the instances.
        ''' </summary>
        Public Shared Operator =(ByVal V1 As FileID, ByVal V2 As FileID) As Boolean
            Dim Null1 As Boolean = (V1 Is Nothing)
            Dim Null2 As Boolean = (V2 Is Nothing)
            If (Null1 AndAlso Null2) Then Return True
            If Null1 Xor Null2 Then Return False
            Return (V1._FileID = V2._FileID)
        End Operator

        Public Shared Operator <>(ByVal V1 As FileID, ByVal V2 As FileID) As Boolean
            Return Not (V1 = V2)
        End Operator

        ''' <summary>
        ''' Well-known FileIDs
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function PrimaryApplication() As FileID
            ' Each call builds a new instance, so compare results with = rather than Is.
            Return New FileID(FileClassification.Application, 0)
        End Function

        Public Shared Function UnitParameterData() As FileID
            Return New FileID(FileClassification.SystemData, 0)
        End Function

        Public Shared Function FlashVersion() As FileID
            Return New FileID(FileClassification.SystemData, 1)
        End Function

        Public Shared Function BootloaderData() As FileID
            Return New FileID(FileClassification.SystemData, 2)
        End Function
    End Class
#End Region

#End Region

#Region "Filesystem classes"

    ''' <summary>
    ''' This contains accessors which is common to any filesystems
    ''' </summary>
    ''' <remarks></remarks>
    Friend MustInherit Class FileSystem
        Implements IFilesystem

        ' Log of errors indicating a corrupt file system
        Private _CorruptionReasons As New List(Of String)
        ' If the filesystem is not formatted
        Protected _NotFormatted As Boolean = False

        ' Descriptor of the filesystem
        Public MustOverride ReadOnly Property Description As String Implements IFilesystem.Description

        ' Amount of memory used
        Public MustOverride ReadOnly Property MemoryUsed As Integer Implements IFilesystem.MemoryUsed

        ' Total amount of memory
        Public MustOverride ReadOnly Property MemoryTotal As Integer Implements IFilesystem.MemoryTotal

        ' Number of files currently on storage
        Public MustOverride ReadOnly Property FileCount As Integer Implements IFilesystem.FileCount

        Public MustOverride Function GetFile(ByVal Index As Integer) As File Implements IFilesystem.GetFile

        Default Public MustOverride ReadOnly Property Item(ByVal ID As FileID) As File Implements IFilesystem.Item

        ' Additional items to implement in inheriting class
        Public MustOverride Sub FullyLoad(ByVal File As File) Implements IFilesystem.FullyLoad

        Public MustOverride Sub Add(ByVal File As File) Implements IFilesystem.Add

        Public MustOverride Function Delete(ByVal File As File) As Boolean Implements IFilesystem.Delete

        Public MustOverride Function CreateNewFile(ByVal FileType As FileClassification) As File Implements IFilesystem.CreateNewFile

        Public MustOverride Sub ReLoad(Optional ByVal PartialLoad As Boolean = True) Implements IFilesystem.ReLoad

        Public MustOverride Sub Update(Optional ByVal Callback As TaskProgressCallback = Nothing) Implements IFilesystem.Update

        Public MustOverride Sub FormatFilesystem(Optional ByVal Callback As TaskProgressCallback = Nothing) Implements IFilesystem.FormatFilesystem

        Public ReadOnly Property NotFormatted As Boolean Implements IFilesystem.NotFormatted
            Get
                Return _NotFormatted
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Description
        End Function

        ''' <summary>
        ''' Is the filesystem behaving in a corrupted/unexpected manner
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable ReadOnly Property IsCorrupt As Boolean Implements IFilesystem.IsCorrupt
            Get
                ' True once any reason is logged, and stays so until ResetCorruptionStatus.
                ' NotFormatted does not affect it.
                Return _CorruptionReasons.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' Reasons accumulate, duplicates included. Nothing here removes one short of a full reset.
        ''' </summary>
        Protected Sub Corrupted(ByVal Reason As String)
            _CorruptionReasons.Add(Reason)
        End Sub

        Protected Sub ResetCorruptionStatus()
            _CorruptionReasons.Clear()
            ' The reset also clears the not-formatted flag, not only the corruption log.
            _NotFormatted = False
        End Sub

        Public ReadOnly Property CorruptionMessages As ReadOnlyCollection(Of String) Implements IFilesystem.CorruptionMessages
            Get
                ' A new read-only wrapper over the live list on each call. Reasons added later
                ' appear through a collection that was already returned.
                Return New ReadOnlyCollection(Of String)(_CorruptionReasons)
            End Get
        End Property

    End Class

#End Region

End Namespace
