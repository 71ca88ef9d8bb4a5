''' <summary>
''' What a fluid set file holds: the version, the instrument's properties and one table a fluid set.
''' XmlSerializer writes and reads it.
''' </summary>
Public Class FluidSetFile
    Public Property Version As String
    Public Property Instrument As NameValueTable
    Public Property FluidSets As NameValueTable()
End Class
