' Does the COM client program's part: fills its data object (the stand-in from stubs/), saves it
' encrypted and plain, loads each file into a fresh data object and prints what came back.
Imports System.IO
Imports System.Text

Module Program
    Private Const PassKey As String = "example pass key"

    Sub Main()
        Dim manager As New FileManager()
        ' With two fluid sets, lFluidsetIndexMax is 1, so the loop below fills indices 0 and 1.
        Dim saved As New FluidSetDataObject(2)
        saved.oInstrData.sSerialNumber = "SN-1042"
        saved.oInstrData.dMaxPressure = 250.5
        saved.oInstrData.iChannelCount = 4
        saved.oInstrData.bCalibrated = True
        Dim errorText As String = Nothing
        For index As Integer = 0 To saved.lFluidsetIndexMax
            Dim fluidSet As FluidSet = saved.aoFluidSets(index)
            fluidSet.sName = If(index = 0, "Water", "Glycol 30%")
            fluidSet.lFluidId = 10 + index
            ' For index 0 this gives 0.89; for index 1 it gives 0.89 + 1.6 = 2.49.
            fluidSet.dViscosity = 0.89 + index * 1.6
            ' The second = is a comparison, so only fluid set 0 is active.
            fluidSet.bActive = index = 0
            For point As Integer = 0 To 2
                ' The / operator divides as Double, so index 1 adds 0.25 and the y values are
                ' 0.25, 1.25 and 4.25 at x = 0, 10 and 20.
                fluidSet.AddLUTElement(point * 10.0, point * point + index / 4, errorText)
                ' In a fresh fluid set, point always equals the count, so each call appends: 1.5,
                ' 0.5 and -0.5 for index 0, and 2.5, 1.5 and 0.5 for index 1.
                fluidSet.SetPolUs(point, 1.5 - point + index)
            Next
            ' Cap unit types are keyed by name, so the two different names give two entries per
            ' fluid set.
            fluidSet.SetCapUnitType("Standard", 998.2 + index * 40, 20, 1.013, errorText)
            fluidSet.SetCapUnitType("Hot", 971.8 + index * 40, 80, 1.013, errorText)
        Next
        Console.WriteLine("Saved, version 2.1:")
        Console.Write(Describe(saved))

        Dim encryptedPath As String = Path.Combine(Path.GetTempPath(), "example-fluidsets.mff")
        Dim plainPath As String = Path.Combine(Path.GetTempPath(), "example-fluidsets.xml")
        manager.SaveFluidsetFileEncrypted(encryptedPath, saved, "2.1", PassKey)
        manager.SaveFluidsetFileUnEncrypted(plainPath, saved, "2.1")

        Dim version As String = Nothing
        ' The target holds the same number of fluid sets, because a load writes each set back at
        ' its saved index into sets that already exist.
        Dim fromEncrypted As New FluidSetDataObject(2)
        manager.LoadFluidsetFileEncrypted(encryptedPath, fromEncrypted, version, PassKey)
        Console.WriteLine("Loaded from the encrypted file {0}, version {1}:", encryptedPath, version)
        Console.Write(Describe(fromEncrypted))
        ' The comparison covers only what Describe prints, and both sides are formatted in the
        ' same run and culture.
        Console.WriteLine("Same as saved: {0}", Describe(fromEncrypted) = Describe(saved))

        ' The variable is reset so that the version printed next can only have come from the plain
        ' load.
        version = Nothing
        Dim fromPlain As New FluidSetDataObject(2)
        manager.LoadFluidsetFileUnEncrypted(plainPath, fromPlain, version)
        Console.WriteLine("Loaded from the plain file {0}, version {1}:", plainPath, version)
        Console.Write(Describe(fromPlain))
        Console.WriteLine("Same as saved: {0}", Describe(fromPlain) = Describe(saved))

        Try
            ' A wrong key raises an ApplicationException from the load, which is caught and
            ' printed instead of ending the program.
            manager.LoadFluidsetFileEncrypted(encryptedPath, New FluidSetDataObject(2), version, "wrong pass key")
        Catch ex As ApplicationException
            Console.WriteLine("Loading with a wrong pass key: {0}", ex.Message)
        End Try
    End Sub

    Private Function Describe(ByVal data As FluidSetDataObject) As String
        Dim text As New StringBuilder
        Dim instrument As InstrumentData = data.oInstrData
        text.AppendFormat("  Instrument {0}: max pressure {1}, {2} channels, calibrated {3}", instrument.sSerialNumber,
                          instrument.dMaxPressure, instrument.iChannelCount, instrument.bCalibrated).AppendLine()
        For Each fluidSet As FluidSet In data.aoFluidSets
            Dim x, y, value, density, temperature, pressure As Double
            Dim errorText As String = Nothing
            text.AppendFormat("  Fluid set {0} '{1}': viscosity {2}, active {3}", fluidSet.lFluidId, fluidSet.sName,
                              fluidSet.dViscosity, fluidSet.bActive).AppendLine()
            text.Append("    LUT:")
            ' The loops run from 0 to the count minus 1, so an empty list adds nothing after its
            ' label.
            For index As Integer = 0 To fluidSet.lLUTElementCount - 1
                fluidSet.GetLUTElement(index, x, y, errorText)
                text.AppendFormat(" ({0}, {1})", x, y)
            Next
            text.AppendLine().Append("    PolUs:")
            For index As Integer = 0 To fluidSet.lPolUsCount - 1
                fluidSet.GetPolUs(index, value)
                text.Append(" ").Append(value)
            Next
            text.AppendLine().Append("    Cap unit types:")
            Dim names As String() = Nothing
            ' The names come back as an array of the fluid set's cap unit type keys, and each one
            ' is then looked up for its three values.
            fluidSet.GetListCapUnitType(names)
            For Each name As String In names
                fluidSet.GetCapUnitType(name, density, temperature, pressure, errorText)
                text.AppendFormat(" {0} (density {1}, {2} C, {3} bar)", name, density, temperature, pressure)
            Next
            text.AppendLine()
        Next
        Return text.ToString()
    End Function
End Module
