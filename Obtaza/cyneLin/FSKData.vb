Imports System.Collections.ObjectModel

Namespace cyneLin
''' <summary>
''' Encapsulates FSK data
''' </summary>
''' <remarks></remarks>
Public Class FSKData : Inherits BytePattern
    ''' <summary>
    ''' Protected so derived formats can record what they find while parsing; Problems exposes it
    ''' read-only.
    ''' </summary>
    Protected _Problems As New List(Of FSKDataProblem)
    ''' <summary>
    ''' Creates a new FSK pattern to generate
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal Checksum As ChecksumCalculator)
        MyBase.New(Checksum)
    End Sub
    ''' <summary>
    ''' Constructs a new FSK data object that encapsulates a checksum-verified byte array (for internal parsing)
    ''' </summary>
    ''' <param name="Data">The byte array encapsulating the checksummed data</param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal Data() As Byte)
        ' There is no checksum engine, and the bytes go straight into the list, so no Changed
        ' event is raised during construction.
        MyBase.New(Nothing)
        _Bytes.AddRange(Data)
    End Sub
    ''' <summary>
    ''' Gets a name for this FSK Datagram
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property Name() As String
        Get
            Return "FSK Data (" & ByteCount & " bytes)"
        End Get
    End Property
    ''' <summary>
    ''' Gets the name of this object
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        Return Name
    End Function

#Region "Problem detection and notification"
    ''' <summary>
    ''' Gets a list of problems identified during the parse phase
    ''' </summary>
    Public ReadOnly Property Problems() As ReadOnlyCollection(Of FSKDataProblem)
        Get
            ' The wrapper is a view over the list, not a copy, so problems added later show up in
            ' it.
            Return New ReadOnlyCollection(Of FSKDataProblem)(_Problems)
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Parses a preamble and datagram, returning the FSK Data format that best matches the detected stream
    ''' </summary>
    ''' <param name="Preamble"></param>
    ''' <param name="Contents"></param>
    ''' <returns>A new FSK data object</returns>
    ''' <remarks></remarks>
    Public Shared Function Parse(ByVal Preamble() As Byte, ByVal Contents() As Byte) As FSKData
        ' Empty Contents gives Nothing; Contents itself must not be Nothing.
        If Contents.Length <= 0 Then Return Nothing
        Dim Problems As New List(Of FSKDataProblem)
        ' Caller ID is tried first. Only if it does not parse is the data wrapped as plain FSK
        ' data.
        Dim Result As FSKCallerIDData = FSKCallerIDData.Parse(Contents)
        If Result IsNot Nothing Then Return Result
        Return New FSKData(Contents)
    End Function

End Class
End Namespace
