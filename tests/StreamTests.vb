Imports System.IO
Imports System.Text
Imports Xunit

Public Class StreamTests
    Private ReadOnly _manager As New FileManager

    Private Shared Function SampleFile() As FluidSetFile
        Dim instrument As New NameValueTable
        instrument.Add("sSerialNumber", "SN-7")
        instrument.Add("iChannelCount", 3)
        Dim fluidSet As New NameValueTable
        fluidSet.Add("LUTElements", New Point() {New Point(1.5, 2.5), New Point(3, 4)})
        Return New FluidSetFile With {.Version = "3.0", .Instrument = instrument, .FluidSets = {fluidSet}}
    End Function

    <Fact>
    Public Sub EncryptedStreamStartsWithSaltAndIVAndLoadsBackWithTypes()
        Dim stream As New MemoryStream
        _manager.SaveFluidsetFileEncrypted("pass", stream, SampleFile())
        Dim bytes As Byte() = stream.ToArray()
        ' A 4-byte length, a 16-byte salt and the 16-byte AES IV, then whole 16-byte cipher blocks.
        Assert.Equal(32, BitConverter.ToInt32(bytes, 0))
        Assert.True(bytes.Length > 36 AndAlso (bytes.Length - 36) Mod 16 = 0)
        ' Each save draws its own salt, so one pass key does not give one key for every file.
        Dim again As New MemoryStream
        _manager.SaveFluidsetFileEncrypted("pass", again, SampleFile())
        Assert.NotEqual(bytes.Take(20), again.ToArray().Take(20))

        Dim loaded As FluidSetFile = _manager.LoadFluidsetFileEncrypted("pass", New MemoryStream(bytes))
        Assert.Equal("3.0", loaded.Version)
        Assert.Equal(3, Assert.IsType(Of Integer)(loaded.Instrument.GetValue("iChannelCount")))
        Dim points As Point() = Assert.IsType(Of Point())(loaded.FluidSets(0).GetValue("LUTElements"))
        Assert.Equal({1.5, 2.5, 3, 4}, points.SelectMany(Function(point) {point.Dx, point.Dy}))

        ' Saved with "pass" when the header held only the IV and the salt was fixed.
        Dim olderFile As Byte() = Convert.FromBase64String(
            "EAAAACtsIqewvWsQi0uAytwzodBpUcqdEOPMCDMwqV0Q2Y2uqYzvLg/Al/38RGpWuApip2G5B0xZxXtspouYDKHafQmmemfw81e8tAo/ol9chLFbyW+h+ixvEKIBtBJKJulnb9LocpwEwtlGqq0KR7Mb1wYqVk2V6wT7QutXb4mRv27TxELJNJcBfPQuCaZr0pHyL9ISaa8i9cqnvecEkWrUHRatIXIBWsnmRXVv2OwbFyRKI/HaEyPwv9gbymOsFUJYcg==")
        Assert.Equal("3.0", _manager.LoadFluidsetFileEncrypted("pass", New MemoryStream(olderFile)).Version)
    End Sub

    <Fact>
    Public Sub PlainStreamIsReadableXmlThatLoadsBack()
        Dim stream As New MemoryStream
        _manager.SaveFluidsetFileUnEncrypted(stream, SampleFile())
        Dim xml As String = Encoding.UTF8.GetString(stream.ToArray())
        Assert.Contains("<Version>3.0</Version>", xml)
        Assert.Contains(">SN-7<", xml)

        stream.Position = 0
        Dim loaded As FluidSetFile = _manager.LoadFluidsetFileUnEncrypted(stream)
        Assert.Equal(Of Object)("SN-7", loaded.Instrument.GetValue("sSerialNumber"))
    End Sub

    <Fact>
    Public Sub LoadFromAMissingFolderReportsAnInvalidPath()
        Dim version As String = Nothing
        Dim filePath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "sets.xml")
        ' This message reaching the caller, and not the one of a logging failure, shows that the
        ' event log was written.
        Dim err = Assert.Throws(Of ApplicationException)(Sub() _manager.LoadFluidsetFileUnEncrypted(filePath, Nothing, version))
        Assert.Equal("The specified path is invalid, such as being on an unmapped drive.", err.Message)
    End Sub
End Class
