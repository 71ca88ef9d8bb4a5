' Stand-in for the COM client's data object: what the client program hands to FileManager, an
' instrument and its fluid sets.

''' <summary>
''' FileManager reads fluid sets 0 to lFluidsetIndexMax from aoFluidSets and writes a loaded file
''' back at the same indices, so a data object to load into already holds its fluid sets.
''' </summary>
Public Class FluidSetDataObject
    Public Sub New(ByVal fluidSetCount As Integer)
        ReDim aoFluidSets(fluidSetCount - 1)
        For index As Integer = 0 To fluidSetCount - 1
            aoFluidSets(index) = New FluidSet()
        Next
    End Sub

    Public ReadOnly Property oInstrData As New InstrumentData
    Public ReadOnly Property aoFluidSets As FluidSet()

    Public ReadOnly Property lFluidsetIndexMax As Integer
        Get
            Return aoFluidSets.Length - 1
        End Get
    End Property
End Class
