' Stand-in for the COM client's data object: its instrument, with scalar properties of its own.

Public Class InstrumentData
    Inherits DispatchObject

    Public Property sSerialNumber As String
    Public Property dMaxPressure As Double
    Public Property iChannelCount As Short
    Public Property bCalibrated As Boolean
End Class
