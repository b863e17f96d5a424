Namespace cyneLin
''' <summary>
''' Describes some of the capabilities of an aiDevice in easily-handled categories
''' </summary>
''' <remarks></remarks>
Public MustInherit Class Capabilities : Implements ICapabilities
    ''' <summary>
    ''' The constructor is Friend, so only this library can derive concrete capability classes.
    ''' </summary>
    Friend Sub New()
    End Sub
End Class
End Namespace
