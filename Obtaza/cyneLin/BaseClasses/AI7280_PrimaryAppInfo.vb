' Supplies the number 1 and the "AI-7280 CO Line Simulator" name to HalApplicationInfo.
Namespace cyneLin.BaseClasses
Friend Class AI7280_PrimaryAppInfo
    Inherits HalApplicationInfo
    Friend Sub New()
        MyBase.New(1, "AI-7280 CO Line Simulator")
    End Sub
End Class
End Namespace
