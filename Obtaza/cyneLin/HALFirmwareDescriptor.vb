Namespace cyneLin

    ''' <summary>This class maintains an object describing the state of the firmware on a HALFirmwareDevice instance.</summary>
    Public Class HALFirmwareDescriptor

        ''' <summary>Private storage for the device model.</summary>
        Private _Model As aiModel = Nothing
        ''' <summary>Private storage for the device Unit ID.</summary>
        Private _UnitID As UnitID = New UnitID("")
        ''' <summary>Private storage for the device serial number.</summary>
        Private _Serial As SerialNumber = SerialNumber.Create(-1)
        ''' <summary>Private storage for the application number.</summary>
        Private _ApplicationNumber As Integer = 0
        ''' <summary>Private storage for the device firmware version.</summary>
        Private _Firmware As Version = New Version(0, 0)
        ''' <summary>Private storage for the device HAL version.</summary>
        Private _HALVersion As Version = New Version(0, 0)
        ''' <summary>Private storage for the device file system version.</summary>
        Private _FileSytemVersion As Version = New Version(0, 0)
        ''' <summary>Private storage for the device VTP version.</summary>
        Private _VTPVersion As Version = New Version(0, 0)
        ''' <summary>Private storage for the device hardware version.</summary>
        Private _HardwareVersion As Version = New Version(0, 0)
        ''' <summary>Private storage for the application options.</summary>
        Private _Options As String = "None"

        ''' <summary>Gets the application options.</summary>
        Public Property Options() As String
            Get
                ' Returns "None" until set; the setter stores any string as given, Nothing
                ' included.
                Return _Options
            End Get
            Friend Set(ByVal value As String)
                ' The setters are Friend, so code outside this assembly can only read the
                ' descriptor.
                _Options = value
            End Set
        End Property

        ''' <summary>Gets the device Unit ID.</summary>
        Public Property UnitID() As UnitID
            Get
                Return _UnitID
            End Get
            Friend Set(ByVal value As UnitID)
                _UnitID = value
            End Set
        End Property

        ''' <summary>Gets the device Serial Number.</summary>
        Public Property Serial() As SerialNumber
            Get
                ' Holds the value from SerialNumber.Create(-1) until a serial is assigned.
                Return _Serial
            End Get
            Friend Set(ByVal value As SerialNumber)
                _Serial = value
            End Set
        End Property

        ''' <summary>Gets the specific aiModel of the application device.</summary>
        Public Property Model() As aiModel
            Get
                ' Unlike the other properties this has no placeholder default and is Nothing until
                ' assigned, so callers must test for it.
                Return _Model
            End Get
            Friend Set(ByVal value As aiModel)
                _Model = value
            End Set
        End Property

        ''' <summary>Gets the device Firmware Version.</summary>
        Public Property FirmwareVersion() As Version
            Get
                ' Reads 0.0 until set. System.Version is immutable, so handing out the stored
                ' instance does not let callers alter it.
                Return _Firmware
            End Get
            Friend Set(ByVal value As Version)
                _Firmware = value
            End Set
        End Property

        ''' <summary>Gets the Application Version.</summary>
        Public Property ApplicationNumber() As Integer
            Get
                ' Zero until set.
                Return _ApplicationNumber
            End Get
            Friend Set(ByVal value As Integer)
                _ApplicationNumber = value
            End Set
        End Property

        ''' <summary>Gets the device HAL Version.</summary>
        Public Property HALVersion() As Version
            Get
                Return _HALVersion
            End Get
            Friend Set(ByVal value As Version)
                _HALVersion = value
            End Set
        End Property

        ''' <summary>Gets the device File System Version.</summary>
        Public Property FileSytemVersion() As Version
            Get
                Return _FileSytemVersion
            End Get
            Friend Set(ByVal value As Version)
                _FileSytemVersion = value
            End Set
        End Property

        ''' <summary>Gets the device VTP Version.</summary>
        Public Property ScriptProcessorVersion() As Version
            Get
                ' Stored in the VTP field; the public name and the field name differ, so search
                ' for both when changing it.
                Return _VTPVersion
            End Get
            Friend Set(ByVal value As Version)
                _VTPVersion = value
            End Set
        End Property

        ''' <summary>Gets the device Hardware Version.</summary>
        Public Property HardwareVersion() As Version
            Get
                Return _HardwareVersion
            End Get
            Friend Set(ByVal value As Version)
                _HardwareVersion = value
            End Set
        End Property

    End Class

End Namespace
