''' <summary>
''' A LUT element: an x and a y value.
''' </summary>
Public Class Point
    ' XmlSerializer needs a parameterless constructor.
    Public Sub New()
    End Sub

    Public Sub New(ByVal dx As Double, ByVal dy As Double)
        Me.Dx = dx
        Me.Dy = dy
    End Sub

    Public Property Dx As Double
    Public Property Dy As Double
End Class
