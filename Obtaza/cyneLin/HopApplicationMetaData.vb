' Builds application metadata from XML definitions embedded as three resource strings, which are
' parsed once into a shared list the first time the class is used. Each "Application" element
' becomes one instance holding its device model, application number, description and the table
' built from its "HOP" element. GetApplicationDefinition finds the first loaded entry matching a
' firmware descriptor's model name and application number. It returns a new instance derived from
' that entry, so the shared list is only read after loading.
Imports System.IO
Imports Obtaza.cyneLin
Imports System.Xml
Imports System.Reflection

Namespace cyneLin
Friend Class HopApplicationMetaData
  Public ReadOnly DeviceModel As String = Nothing
  Public ReadOnly Number As Integer = -1
  Public ReadOnly Description As String = Nothing
  Private _Table As HopTable = Nothing

  ''' <summary>
  ''' Filled during type initialization, so a parse failure in any resource surfaces when the class
  ''' is first used.
  ''' </summary>
  Private Shared ReadOnly _AllApplications As List(Of HopApplicationMetaData) = LoadAllApplications()
  Friend Sub New(ByVal Node As System.Xml.XmlElement)

    For Each Att As XmlAttribute In Node.Attributes
      With Att
        Select Case .Name
          Case "Device"
            If DeviceModel Is Nothing Then DeviceModel = .Value
          Case "Number"
            ' Integer.Parse throws on a non-numeric value, which the loader wraps as a critical
            ' aiDeviceException.
            If Number < 0 Then Number = Integer.Parse(.Value, Globalization.CultureInfo.InvariantCulture)
          Case "Description"
            If Description Is Nothing Then Description = .Value
        End Select
      End With
    Next

    ' Still -1 when the attribute is absent; a negative parsed value is rejected the same way.
    If Number < 0 Then Throw New InvalidDataException("Application information is missing application number")
    If DeviceModel Is Nothing Then Throw New InvalidDataException("Application information is missing device model information")
    If Description Is Nothing Then Description = ""

    ' Now find the HOP table
    For Each HOPNode As XmlElement In Node.GetElementsByTagName("HOP")
      ' Each "HOP" descendant replaces the previous table, so the last one is kept; with none,
      ' Table stays Nothing.
      _Table = New HopTable(HOPNode)
    Next


  End Sub
  ''' <summary>
  ''' Creates an HopApplicationMetaData class that is actually derived
  ''' from a template and a descriptor.
  ''' </summary>
  ''' <param name="Template">The template class from which to start</param>
  ''' <param name="AppInfo">Application information to match</param>
  ''' <remarks>This is used to create a new DeviceDriver (not to be confused with the device module).</remarks>
  Friend Sub New(ByVal Template As HopApplicationMetaData, ByVal AppInfo As HALFirmwareDescriptor)
    With Template
      DeviceModel = .DeviceModel
      Description = .Description
      Number = .Number
      ' Builds a new table from the template's table and the firmware descriptor, leaving the
      ' shared template unchanged.
      _Table = New HopTable(.Table, AppInfo)
    End With

  End Sub

  Friend ReadOnly Property Table() As HopTable
    Get
      Return _Table
    End Get
  End Property

  Private Shared Function LoadAllApplications() As List(Of HopApplicationMetaData)
    Dim Results As New List(Of HopApplicationMetaData)
    LoadApplicationDefinitions(My.Resources.AI_7280, Results)
    LoadApplicationDefinitions(My.Resources.AI_5620, Results)
    LoadApplicationDefinitions(My.Resources.AI_5120, Results)
    Return Results
  End Function

  Private Shared Sub LoadApplicationDefinitions(ByVal HOPConfigString As String, ByRef Apps As List(Of HopApplicationMetaData))
    Try
      Dim doc As New XmlDocument()
      ' With no resolver, external references in the XML are not fetched while loading.
      doc.XmlResolver = Nothing
      doc.LoadXml(HOPConfigString)
      With doc
        For Each elem As XmlElement In .GetElementsByTagName("Config")
          For Each AppNode As XmlElement In .GetElementsByTagName("Application")
            Apps.Add(New HopApplicationMetaData(AppNode))
          Next
        Next
      End With
    Catch ex As Exception
      Throw New aiDeviceException("Unable to load HOP configuration: " & ex.Message, ex, ExceptionSeverity.Critical)
    End Try
  End Sub

  Friend Shared Function GetApplicationDefinition(ByVal AppInfo As HALFirmwareDescriptor) As HopApplicationMetaData
    For Each AppMeta As HopApplicationMetaData In _AllApplications

      With AppMeta
        ' The model name is compared case-insensitively, and the number must match exactly; if
        ' nothing matches, the function returns Nothing.
        If String.Compare(AppInfo.Model.Name, .DeviceModel, True) = 0 AndAlso AppInfo.ApplicationNumber = .Number Then
          Return New HopApplicationMetaData(AppMeta, AppInfo)
        End If
      End With
    Next

    Return Nothing

  End Function
End Class


End Namespace
