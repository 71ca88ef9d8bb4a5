Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>
''' The COM-visible calls, with the stand-in data object from stubs/.
''' </summary>
Public Class ComCallTests
    Implements IDisposable

    Private ReadOnly _manager As New FileManager
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own folder, and Dispose
    ''' deletes it with everything in it.
    ''' </summary>
    Private ReadOnly _folder As String = Directory.CreateTempSubdirectory().FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_folder, True)
    End Sub

    ''' <summary>
    ''' The later asserts rest on these values: set 1 has lFluidId 8, LUT points (1, 2.5) and (10,
    ''' 21), a single PolUs value of 1.5, and a Standard temperature of 21.
    ''' </summary>
    Private Shared Function FilledDataObject() As FluidSetDataObject
        Dim data As New FluidSetDataObject(2)
        data.oInstrData.sSerialNumber = "SN-9"
        data.oInstrData.dMaxPressure = 12.5
        data.oInstrData.iChannelCount = 2
        data.oInstrData.bCalibrated = True
        Dim errorText As String = Nothing
        For index As Integer = 0 To 1
            Dim fluidSet As FluidSet = data.aoFluidSets(index)
            fluidSet.sName = "Fluid " & index
            fluidSet.dViscosity = 1.25 + index
            fluidSet.lFluidId = 7 + index
            fluidSet.bActive = True
            ' The loop index is passed as x, so set 0 starts its LUT at x 0 and set 1 at x 1.
            fluidSet.AddLUTElement(index, 2.5, errorText)
            fluidSet.AddLUTElement(10, 20 + index, errorText)
            fluidSet.SetPolUs(0, 0.5 + index)
            fluidSet.SetCapUnitType("Standard", 998.2, 20 + index, 1.013, errorText)
        Next
        Return data
    End Function

    ''' <summary>
    ''' Everything FileManager reads from a data object, as XML, so that two objects compare.
    ''' </summary>
    Private Function Contents(ByVal data As FluidSetDataObject) As String
        Dim stream As New MemoryStream
        ' Both objects get the same version here, so two results can differ only in what the data
        ' object holds.
        _manager.SaveFluidsetFileUnEncrypted(stream, _manager.GetFluidSetFile("", data))
        Return Encoding.UTF8.GetString(stream.ToArray())
    End Function

    <Fact>
    Public Sub EncryptedFileLoadsIntoAFreshObject()
        Dim filePath As String = Path.Combine(_folder, "sets.mff")
        Dim saved As FluidSetDataObject = FilledDataObject()
        _manager.SaveFluidsetFileEncrypted(filePath, saved, "4.2", "key")

        ' The target holds two fluid sets, matching the saved count, because loading fills sets
        ' that already exist.
        Dim loaded As New FluidSetDataObject(2)
        Dim version As String = Nothing
        _manager.LoadFluidsetFileEncrypted(filePath, loaded, version, "key")
        Assert.Equal("4.2", version)
        Assert.Equal(Contents(saved), Contents(loaded))
    End Sub

    <Fact>
    Public Sub PlainFileIsXmlAndLoadsIntoAFreshObject()
        Dim filePath As String = Path.Combine(_folder, "sets.xml")
        Dim saved As FluidSetDataObject = FilledDataObject()
        _manager.SaveFluidsetFileUnEncrypted(filePath, saved, "4.2")
        Assert.Contains("<Version>4.2</Version>", File.ReadAllText(filePath))

        Dim loaded As New FluidSetDataObject(2)
        Dim version As String = Nothing
        _manager.LoadFluidsetFileUnEncrypted(filePath, loaded, version)
        Assert.Equal("4.2", version)
        Assert.Equal(Contents(saved), Contents(loaded))
    End Sub

    <Fact>
    Public Sub GetFluidSetFileHoldsTheObjectsValues()
        Dim fluidSetFile As FluidSetFile = _manager.GetFluidSetFile("4.2", FilledDataObject())
        Assert.Equal("4.2", fluidSetFile.Version)
        Assert.Equal(Of Object)("SN-9", fluidSetFile.Instrument.GetValue("sSerialNumber"))
        ' iChannelCount is a Short in InstrumentData, and Object equality does not match a boxed
        ' Short with an Integer, so the expected value has to be CShort(2).
        Assert.Equal(Of Object)(CShort(2), fluidSetFile.Instrument.GetValue("iChannelCount"))

        Dim fluidSet As NameValueTable = fluidSetFile.FluidSets(1)
        ' Set 1 has lFluidId 7 + 1 = 8.
        Assert.Equal(Of Object)(8, fluidSet.GetValue("lFluidId"))
        ' A read-only property is not copied.
        Assert.Null(fluidSet.GetValue("lLUTElementCount"))
        Dim points As Point() = DirectCast(fluidSet.GetValue("LUTElements"), Point())
        ' Nothing entries in the array are skipped, and the rest are flattened to x and y: set 1
        ' gives (1, 2.5) and (10, 21).
        Assert.Equal({1, 2.5, 10, 21}, points.Where(Function(point) point IsNot Nothing).SelectMany(Function(point) {point.Dx, point.Dy}))
        ' The single PolUs value of set 1 is 0.5 + 1 = 1.5.
        Assert.Equal({1.5}, DirectCast(fluidSet.GetValue("PolUs"), Double()))
        Dim capUnitType As NameValueTable = DirectCast(fluidSet.GetValue("CapUnitType"), NameValueTable())(0)
        Assert.Equal(Of Object)("Standard", capUnitType.GetValue("sName"))
        ' The temperature is 20 + 1 = 21, stored as a Double.
        Assert.Equal(Of Object)(21.0, capUnitType.GetValue("dTemperature"))
    End Sub

    ''' <summary>
    ''' Counts one LUT element more than it holds, so that GetLUTElement answers with an error text.
    ''' </summary>
    Private Class FluidSetCountingOneTooMany
        Inherits FluidSet

        Public Overrides ReadOnly Property lLUTElementCount As Integer
            Get
                ' In an empty set this reads 1, so the first GetLUTElement call, at index 0, is
                ' already out of range and sets errorText.
                Return MyBase.lLUTElementCount + 1
            End Get
        End Property
    End Class

    <Fact>
    Public Sub ErrorTextFromGetLUTElementStopsTheSave()
        Dim data As FluidSetDataObject = FilledDataObject()
        ' The replacement set is otherwise empty, so the save fails on its LUT before it reaches
        ' its other data.
        data.aoFluidSets(1) = New FluidSetCountingOneTooMany()
        Dim filePath As String = Path.Combine(_folder, "sets.xml")
        Dim err = Assert.Throws(Of ApplicationException)(Sub() _manager.SaveFluidsetFileUnEncrypted(filePath, data, "1"))
        Assert.Equal("Could not serialize lut elements.", err.Message)
        ' No file is left behind, so the failure comes before anything is written.
        Assert.False(File.Exists(filePath))
    End Sub

    <Fact>
    Public Sub SavingToAFolderFails()
        ' The folder itself is passed as the file path.
        Dim err = Assert.Throws(Of ApplicationException)(Sub() _manager.SaveFluidsetFileEncrypted(_folder, FilledDataObject(), "1", "key"))
        Assert.Equal("Path is read-only or is a directory.", err.Message)
    End Sub

    <Fact>
    Public Sub WrongPassKeyDoesNotLoadAndKeepsTheVersion()
        Dim filePath As String = Path.Combine(_folder, "sets.mff")
        _manager.SaveFluidsetFileEncrypted(filePath, FilledDataObject(), "4.2", "key")

        Dim loaded As New FluidSetDataObject(2)
        ' The version starts with a marker value, so the test can show that a failed load leaves
        ' it unchanged.
        Dim version As String = "before"
        Dim err = Assert.Throws(Of ApplicationException)(Sub() _manager.LoadFluidsetFileEncrypted(filePath, loaded, version, "other key"))
        Assert.Equal("Could not open file for reading.", err.Message)
        Assert.Equal("before", version)
        ' The instrument was not filled, so nothing from the file reached the data object.
        Assert.Null(loaded.oInstrData.sSerialNumber)
    End Sub
End Class
