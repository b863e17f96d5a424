' Holds a table of named objects, each a sorted set of numbered properties, read from an XML
' description. HopTable's first constructor walks every Object element and merges elements that
' share a name into one HopObject. Each HopObject.Parse builds one HopProperty per Property
' element, and each HopProperty checks its own attributes. The template constructors derive a
' filtered copy for one firmware: a property is kept only if the firmware version is at least its
' MinSoft version, and objects left empty are dropped. Lookups ignore case because every key is
' stored lower-cased, and GetProperty resolves an Object.Property path through both levels.
Namespace cyneLin
Friend Class HopObject : Implements IEnumerable
    Public ReadOnly Name As String = ""
    ''' <summary>
    ''' Keyed by the lower-cased property name, so two properties differing only in case collide and
    ''' SortedList.Add throws ArgumentException on the second. Index-based access follows this key
    ''' order, not document order.
    ''' </summary>
    Private _Properties As New SortedList(Of String, HopProperty)

    Friend Sub New(ByVal ObjectName As String)
        Name = ObjectName
    End Sub
    ''' <summary>
    ''' Builds the firmware-specific view of Template: the same HopProperty instances are shared,
    ''' not copied, and only those whose MinSoft requirement the firmware meets are kept. The result
    ''' may be empty, and HopTable drops such objects.
    ''' </summary>
    Friend Sub New(ByVal Template As HopObject, ByVal Info As HALFirmwareDescriptor)
        With Template
            Name = .Name
            For Each P As HopProperty In ._Properties.Values
                If P.IsSupportedByApplication(Info) = True Then
                    _Properties.Add(P.Name.ToLower, P)
                End If
            Next
        End With
    End Sub

    Friend Sub Parse(ByVal Node As Xml.XmlElement)
        With Node
            ' GetElementsByTagName searches all descendants, so Property elements nested at any
            ' depth under this object are picked up. Calling Parse again on the same object, as
            ' HopTable does for repeated Object elements, adds to the existing set and throws on a
            ' repeated name.
            For Each PropertyNode As Xml.XmlElement In .GetElementsByTagName("Property")
                Add(New HopProperty(Name, PropertyNode))
            Next
        End With
    End Sub

    ''' <summary>
    ''' Keys are stored lower-cased and no case folding happens here, so Name must already be
    ''' lower-case to match, as GetProperty ensures; an unknown name returns Nothing rather than
    ''' throwing.
    ''' </summary>
    Friend Function Item(ByVal Name As String) As HopProperty
        Dim HOPP As HopProperty = Nothing
        _Properties.TryGetValue(Name, HOPP)
        Return HOPP
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Return _Properties.Count
        End Get
    End Property

    ''' <summary>
    ''' Position is in sorted key order; out-of-range indexes return Nothing instead of throwing.
    ''' </summary>
    Public Function Item(ByVal Index As Integer) As HopProperty
        If Index < 0 Or Index >= _Properties.Count Then Return Nothing
        Return _Properties.Values(Index)
    End Function

    Friend Sub Add(ByVal P As HopProperty)
        _Properties.Add(P.Name.ToLower, P)
    End Sub

    ''' <summary>
    ''' Enumerates the SortedList itself, so each item is a KeyValuePair(Of String, HopProperty) in
    ''' key order, not a bare HopProperty.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return _Properties.GetEnumerator
    End Function
End Class


Friend Class HopProperty
    Public ReadOnly FullName As String = Nothing
    Public ReadOnly Name As String = Nothing
    Public ReadOnly Number As Integer = -1
    Public ReadOnly DataType As HAL.HALDataType = HAL.HALDataType.NumericValue
    Public ReadOnly Access As HAL.HALAccessMode = HAL.HALAccessMode.ReadWriteAccess

    Private _MinSoftwareVersion As Version = Nothing

    ''' <summary>
    ''' Reads the definition from the element's attributes. Any attribute other than Name, Number,
    ''' Type, Access and MinSoft, or an unrecognised Type or Access value (matched
    ''' case-insensitively), throws InvalidDataException. Type defaults to numeric and Access to
    ''' read-write when omitted.
    ''' </summary>
    Friend Sub New(ByVal ParentName As String, ByVal Node As Xml.XmlElement)
        With Node
            For Each Att As Xml.XmlAttribute In .Attributes
                With Att
                    Select Case .Name
                        Case "Name" : Name = .Value
                        ' Parsed with the invariant culture; non-numeric text throws
                        ' FormatException from Integer.Parse.
                        Case "Number" : Number = Integer.Parse(.Value, Globalization.CultureInfo.InvariantCulture)
                        Case "Type"
                            Select Case .Value.ToLower
                                Case "numeric" : DataType = HAL.HALDataType.NumericValue
                                Case "string" : DataType = HAL.HALDataType.StringValue
                                Case Else : Throw New IO.InvalidDataException("Unknown property data type " & .Value)
                            End Select
                        Case "Access"
                            Select Case .Value.ToLower
                                Case "readonly" : Access = HAL.HALAccessMode.ReadOnlyAccess
                                Case "writeonly" : Access = HAL.HALAccessMode.WriteOnlyAccess
                                Case "readwrite" : Access = HAL.HALAccessMode.ReadWriteAccess
                                Case Else : Throw New IO.InvalidDataException("Unknown property access mode " & .Value)
                            End Select
                        Case "MinSoft" : _MinSoftwareVersion = Version.Parse(.Value)
                        Case Else : Throw New IO.InvalidDataException("Unknown property attribute " & Att.Name)
                    End Select
                End With
            Next
        End With
        ' Name and a positive Number are checked only after every attribute is read. Number keeps
        ' its initial -1 when absent, so a missing or zero number fails here. FullName joins the
        ' parent object name, e.g. object Motor and property Speed give Motor.Speed.
        If Name Is Nothing Then
            Throw New IO.InvalidDataException("Property does not have a name attribute")
        Else
            FullName = ParentName & "." & Name
            If Number <= 0 Then Throw New IO.InvalidDataException("Property " & FullName & " has no number assigned")
        End If
    End Sub

    ''' <summary>
    ''' A property with no MinSoft attribute is supported by every firmware; otherwise the firmware
    ''' version must be equal or higher, e.g. MinSoft 2.1 excludes 2.0.5 but keeps 2.1 and 3.0.
    ''' </summary>
    Friend Function IsSupportedByApplication(ByVal App As HALFirmwareDescriptor) As Boolean
        If _MinSoftwareVersion IsNot Nothing Then
            If App.FirmwareVersion < _MinSoftwareVersion Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Ordering and equality compare only Name, ignoring Number, type and access; = also treats two
    ''' Nothing references as equal and exactly one Nothing as unequal.
    ''' </summary>
    Public Shared Operator <(ByVal P1 As HopProperty, ByVal P2 As HopProperty) As Boolean
        Return P1.Name < P2.Name
    End Operator
    Public Shared Operator >(ByVal P1 As HopProperty, ByVal P2 As HopProperty) As Boolean
        Return P1.Name > P2.Name
    End Operator
    Public Shared Operator >=(ByVal p1 As HopProperty, ByVal P2 As HopProperty) As Boolean
        Return p1.Name >= P2.Name
    End Operator
    Public Shared Operator <=(ByVal p1 As HopProperty, ByVal P2 As HopProperty) As Boolean
        Return p1.Name <= P2.Name
    End Operator

    Public Shared Operator =(ByVal P1 As HopProperty, ByVal p2 As HopProperty) As Boolean
        If P1 Is Nothing AndAlso p2 Is Nothing Then Return True
        If (P1 Is Nothing) Xor (p2 Is Nothing) Then Return False
        Return P1.Name = p2.Name
    End Operator
    Public Shared Operator <>(ByVal P1 As HopProperty, ByVal p2 As HopProperty) As Boolean
        Return Not (P1 = p2)
    End Operator

    Public Overloads Function Equals(ByVal P1 As HopProperty) As Boolean
        Return P1.Name = Name
    End Function
    Public Overloads Shared Function Equals(ByVal P1 As HopProperty, ByVal P2 As HopProperty) As Boolean
        Return P1.Name = P2.Name
    End Function
End Class


''' <summary>
''' Collection of HopObject definitions keyed by lower-cased object name, kept in sorted key order.
''' </summary>
Friend Class HopTable : Implements IEnumerable
    Protected _Objects As New SortedList(Of String, HopObject)

    Friend Sub New(ByVal Node As Xml.XmlElement)
        ' Build object definitions
        With Node
            ' Object elements whose names match in any case are merged: the first creates the
            ' HopObject and later ones parse their properties into it.
            For Each ONode As Xml.XmlElement In .GetElementsByTagName("Object")
                With ONode
                    Dim Name As String = Nothing
                    For Each Att As Xml.XmlAttribute In .Attributes
                        With Att
                            Select Case .Name
                                Case "Name" : If Name Is Nothing Then Name = .Value
                                Case Else
                                    ' Only the Name attribute is allowed on an Object element;
                                    ' anything else throws NotSupportedException rather than
                                    ' InvalidDataException.
                                    Throw New NotSupportedException("Found unsupported object attribute " & Att.Name)
                            End Select
                        End With
                    Next
                    If Name Is Nothing Then Throw New IO.InvalidDataException("Application object definition is missing a name")
                    Dim HopObject As HopObject = GetHopObject(Name)
                    If HopObject Is Nothing Then
                        HopObject = New HopObject(Name)
                        _Objects.Add(Name.ToLower, HopObject)
                    End If
                    HopObject.Parse(ONode)
                End With
            Next
        End With
    End Sub

    ''' <summary>
    ''' Copies Template for one firmware, keeping each object under the same key and omitting those
    ''' whose filtered property set is empty.
    ''' </summary>
    Friend Sub New(ByVal Template As HopTable, ByVal AppInfo As HALFirmwareDescriptor)
        With Template
            For Each obj As HopObject In ._Objects.Values
                Dim NewAppObj As New HopObject(obj, AppInfo)
                If NewAppObj.Count > 0 Then _Objects.Add(NewAppObj.Name.ToLower, NewAppObj)
            Next
        End With
    End Sub

    Friend Function GetHopObject(ByVal Name As String) As HopObject
        Dim HOP As HopObject = Nothing
        _Objects.TryGetValue(Name.ToLower, HOP)
        Return HOP
    End Function

    Friend Function GetProperty(ByVal FullName As String) As HopProperty
        ' Trimmed and lower-cased once here so both lookups match the lower-cased keys; e.g. '
        ' Motor.Speed ' splits into motor and speed. Input without a dot returns Nothing, and
        ' parts after a second dot are ignored.
        Dim S() As String = FullName.Trim.ToLower.Split(New Char() {"."c})
        If UBound(S) < 1 Then Return Nothing
        Dim HOP As HopObject = GetHopObject(S(0))
        If HOP Is Nothing Then Return Nothing
        Return HOP.Item(S(1))
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Return _Objects.Count
        End Get
    End Property

    ''' <summary>
    ''' Default indexer by position in sorted key order; out-of-range indexes return Nothing.
    ''' </summary>
    Default Public Overloads ReadOnly Property HopObject(ByVal Index As Integer) As HopObject
        Get
            If Index < 0 Or Index >= _Objects.Count Then Return Nothing
            Return _Objects.Values(Index)
        End Get
    End Property

    ''' <summary>
    ''' Yields KeyValuePair(Of String, HopObject) entries, not bare HopObject values.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return _Objects.GetEnumerator
    End Function
End Class
End Namespace
