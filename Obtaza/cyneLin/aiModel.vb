Imports System.Reflection

Namespace cyneLin
    ''' <summary>Resembles a device model that can be used in fare collection</summary>
    Public MustInherit Class aiModel

        ''' <summary>GENERAL: Simply returns an unique denomination</summary>
        Public MustOverride ReadOnly Property Name As String

        ''' <summary>GENERAL: Simply returns the device model description</summary>
        Public MustOverride Function Description(Optional ByVal Type As DescriptionType = DescriptionType.Complete) As String
        Public Enum DescriptionType
            Complete
            Concise
        End Enum

        ''' <summary>Returns the user-settable portion of the serial number assigned to the first pre-production device of this model</summary>
        Public MustOverride Function BaseSerialNumber() As SerialNumber

        ''' <summary>Performs a general, non-exhaustive verification on the provided tring as a serial number</summary>
        Public MustOverride Function IsSerialNumberValid(ByVal SerialNumber As String) As Boolean

        ''' <summary>Returns the list of communication mediums this model can use to communicate with the bootloader</summary>
        Public MustOverride Function BootLoaderMediums() As CommunicationMediumType()

        ''' <summary>Returns the list of communication mediums supported by this device</summary>
        Public MustOverride Function SupportedCommunicationMediums() As CommunicationMediumType()

        ''' <summary>Returns the binary identification code for a given hardware version</summary>
        Public MustOverride Function HardwareVersionToBootloaderIDCode(ByVal HWVersion As Version) As String

        ''' <summary>Returns the list of models known to this model</summary>
        Public Shared ReadOnly AvailableModels As List(Of aiModel) = GetAvailableModels()
        ''' <summary>
        ''' Runs once, when the type is initialised, and creates one instance of every aiModel
        ''' subclass in this assembly. Each subclass needs a parameterless constructor, which may be
        ''' non-public.
        ''' </summary>
        Private Shared Function GetAvailableModels() As List(Of aiModel)
            Dim L As New List(Of aiModel)
            For Each T As Type In Reflection.Assembly.GetExecutingAssembly() _
                .GetTypes()
                If T.IsSubclassOf(GetType(aiModel)) Then L.Add(Activator.CreateInstance(T, True))
            Next
            Return L
        End Function

        Protected Sub New()
        End Sub
        ''' <summary>GENERAL: Returns the descriptive name of this model</summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function

        ''' <summary>GENERAL: Returns the aiModel model based on the specified serial number</summary>
        Public Shared Function GetModel(ByVal ModelName As String) As aiModel
            For Each DM In AvailableModels
                ' Names are compared case-insensitively after trimming the argument. If two models
                ' share a name, the first one loaded wins.
                If String.Compare(DM.Name, ModelName.Trim(), True) = 0 Then Return DM
            Next
            Return Nothing
        End Function
        ''' <summary>GENERAL: Returns the aiModel model based on the specified serial number</summary>
        ''' <param name="Serial">Serial number object</param>
        Public Shared Function GetModel(ByVal Serial As SerialNumber) As aiModel
            If Serial Is Nothing Then Return Nothing
            If Not Serial.IsValid Then Return Nothing
            ' The model comes from the serial number's value divided by 10000 and truncated. For
            ' example, 115432 gives 11, which maps to AI-5120. The result is Nothing if no model
            ' with the mapped name is loaded.
            Select Case Int(Serial.ToInteger / 10000)
                Case 11
                    Return aiModel.GetModel("AI-5120")
                Case 12
                    Return aiModel.GetModel("AI-7280")
                Case 14
                    Return aiModel.GetModel("AI-5620")
                Case Else
                    Return Nothing
            End Select
        End Function

    End Class
End Namespace
