' Stand-in for the COM client's data object: one fluid set, with scalar properties of its own and
' the LUT elements, polynomial values and cap unit types that FileManager reads and writes through
' late-bound calls.

''' <summary>
''' The calls that take an errorText leave it empty on success and say what went wrong otherwise.
''' The counts follow the lists; loading a file rebuilds them through AddLUTElement and SetPolUs.
''' </summary>
Public Class FluidSet
    Inherits DispatchObject

    Private ReadOnly _lutElements As New List(Of (X As Double, Y As Double))
    Private ReadOnly _polUs As New List(Of Double)
    ' Density, temperature and pressure of each cap unit type, by name.
    Private ReadOnly _capUnitTypes As New Dictionary(Of String, Double())

    Public Property sName As String
    Public Property dViscosity As Double
    Public Property lFluidId As Integer
    Public Property bActive As Boolean

    Public Overridable ReadOnly Property lLUTElementCount As Integer
        Get
            Return _lutElements.Count
        End Get
    End Property

    Public Sub GetLUTElement(ByVal index As Integer, ByRef x As Double, ByRef y As Double, ByRef errorText As String)
        If index < 0 OrElse index >= _lutElements.Count Then
            errorText = String.Format("LUT element index {0} is out of range.", index)
            Return
        End If
        x = _lutElements(index).X
        y = _lutElements(index).Y
        errorText = String.Empty
    End Sub

    Public Sub AddLUTElement(ByVal x As Double, ByVal y As Double, ByRef errorText As String)
        _lutElements.Add((x, y))
        errorText = String.Empty
    End Sub

    Public ReadOnly Property lPolUsCount As Integer
        Get
            Return _polUs.Count
        End Get
    End Property

    Public Sub GetPolUs(ByVal index As Integer, ByRef value As Double)
        value = _polUs(index)
    End Sub

    ''' <summary>
    ''' Replaces the value at index, or appends it when index is the count.
    ''' </summary>
    Public Sub SetPolUs(ByVal index As Integer, ByVal value As Double)
        If index = _polUs.Count Then
            _polUs.Add(value)
        Else
            _polUs(index) = value
        End If
    End Sub

    Public Sub GetListCapUnitType(ByRef names As String())
        names = _capUnitTypes.Keys.ToArray()
    End Sub

    Public Sub GetCapUnitType(ByVal name As String, ByRef density As Double, ByRef temperature As Double, _
                                ByRef pressure As Double, ByRef errorText As String)
        Dim values As Double() = Nothing
        If Not _capUnitTypes.TryGetValue(name, values) Then
            errorText = String.Format("No cap unit type named {0}.", name)
            Return
        End If
        density = values(0)
        temperature = values(1)
        pressure = values(2)
        errorText = String.Empty
    End Sub

    ''' <summary>
    ''' Adds the cap unit type, or replaces the one of that name.
    ''' </summary>
    Public Sub SetCapUnitType(ByVal name As String, ByVal density As Double, ByVal temperature As Double, _
                                ByVal pressure As Double, ByRef errorText As String)
        If String.IsNullOrEmpty(name) Then
            errorText = "A cap unit type needs a name."
            Return
        End If
        _capUnitTypes(name) = {density, temperature, pressure}
        errorText = String.Empty
    End Sub
End Class
