' Base attribute that tags a class with one aiModel fixed at construction; only one may be applied
' per class, and subclasses inherit it.
Namespace cyneLin
    ''' <summary>Defines the characteristics of cyneLin devices in general.</summary>
    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=True)> _
    Friend MustInherit Class DeviceModelAttribute
        Inherits Attribute
        Public ReadOnly Model As aiModel

        Protected Sub New(ByVal Model As aiModel)
            MyBase.New()
            Me.Model = Model
        End Sub
    End Class
End Namespace
