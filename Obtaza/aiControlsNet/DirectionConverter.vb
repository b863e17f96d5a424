' Type converter attached to Direction. It tells the property grid to offer a drop-down of
' standard values and to let a Direction value expand into its own properties.
Imports System.ComponentModel
Namespace aiControlsNet
Public Class DirectionConverter : Inherits TypeConverter

    Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The drop-down lists only Direction.Up.
    ''' </summary>
    Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
        Dim Result As New System.Collections.Generic.List(Of Direction)
        Result.Add(Direction.Up)


        Return New TypeConverter.StandardValuesCollection(CType(Result, System.Collections.ICollection))


    End Function

    Public Overrides Function GetProperties(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal value As Object, ByVal attributes() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection
        ' Uses the instance properties of the Direction type, as described by TypeDescriptor, as
        ' the expandable sub-properties.
        Dim Result As System.ComponentModel.PropertyDescriptorCollection = System.ComponentModel.TypeDescriptor.GetProperties(GetType(Direction))

        For Each Item In Result

        Next

        Return Result


    End Function
    Public Overrides Function GetPropertiesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean


        Return True
    End Function

End Class
End Namespace
