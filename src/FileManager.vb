' Copies a COM data object, made of an instrument and an array of fluid sets, into a serializable
' FluidSetFile and writes it to a file as XML, either plain or gzip-compressed and AES-encrypted
' with a key derived from a password. Saving starts in GetFluidSetFile, which reads the COM object
' through late binding and type-info scanning into NameValueTables; SaveFluidSetFile then opens
' the file and hands the stream to the encrypted or plain writer. Loading reverses this:
' LoadFluidsetFile deserializes from the file stream and FillComObject writes the values back into
' the caller's existing COM object. FillPublicProperties does both reading and writing of simple
' properties, chosen by a flag. The COM-facing methods log any failure to the Windows event log
' and rethrow, and a file must be loaded by the method matching how it was saved.
Option Explicit On

Imports System.Security.Cryptography
Imports System.Text

Imports System.IO.Compression
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.VisualBasic.CompilerServices

''' <summary>
''' ComClass exposes the public members to COM clients; the overloads marked ComVisible(False),
''' which take streams and FluidSetFile objects, are reachable from .NET only.
''' </summary>
<ComClass()> Public Class FileManager
    Implements IFileManager


    ''' <summary>
    ''' These strings are member names on the late-bound COM fluid set, or keys inside saved
    ''' NameValueTables. The table keys end up in saved files, so changing one stops older files
    ''' from loading their LUT, PolUs or CapUnitType data.
    ''' </summary>
    Private Const constAoFluidSets As String = "aoFluidSets"
    Private Const constLUTElements As String = "LUTElements"
    Private Const constGetLUTElement As String = "GetLUTElement"
    Private Const constLUTElementCount As String = "lLUTElementCount"
    Private Const constAddLUTElement As String = "AddLUTElement"
    Private Const constOInstrData As String = "oInstrData"
    Private Const constLFluidsetIndexMax As String = "lFluidsetIndexMax"
    Private Const constPolUs As String = "PolUs"
    Private Const constPolUsCount As String = "lPolUsCount"
    Private Const constGetPolUs As String = "GetPolUs"
    Private Const constSetPolUs As String = "SetPolUs"
    Private Const constCapUnitType As String = "CapUnitType"
    ''' <summary>
    ''' Source and log names used by WriteToEventLog; writing needs this source to be registered or
    ''' creatable under the caller's rights.
    ''' </summary>
    Private Const _constEventSourceName As String = "Elvavel.MultiFluidFile"
    Private Const _constEventLogName As String = "Elvavel"


#Region "Public COM Visible Methods"
    ''' <summary>
    ''' COM entry point for saving with encryption. Any error is written to the event log first,
    ''' then rethrown to the COM caller.
    ''' </summary>
    Sub SaveFluidsetFileEncrypted(ByVal filePath As String, ByVal dataObject As Object, ByVal version As String, _
                                    ByVal passKey As String) Implements IFileManager.SaveFluidsetFileEncrypted
        Try
            SaveFluidSetFile(version, dataObject, filePath, passKey, True)
        Catch err As Exception
            WriteToEventLog(err)
            Throw err
        End Try
    End Sub

    ''' <summary>
    ''' COM entry point for saving without encryption; the file holds plain XML with no header, so
    ''' only the unencrypted loader can read it.
    ''' </summary>
    Sub SaveFluidsetFileUnEncrypted(ByVal filePath As String, ByVal dataObject As Object, ByVal version As String) Implements IFileManager.SaveFluidsetFileUnEncrypted
        Try
            SaveFluidSetFile(version, dataObject, filePath, Nothing, False)
        Catch err As Exception
            WriteToEventLog(err)
            Throw err
        End Try
    End Sub

    ''' <summary>
    ''' Writes the header straight to the caller's stream, then the payload. Disposing the
    ''' CryptoStream also closes memStream, but MemoryStream.ToArray still works after closing,
    ''' which is why the payload is buffered there instead of encrypting directly into the caller's
    ''' stream. The caller's stream is left open.
    ''' </summary>
    <ComVisible(False)> Public Sub SaveFluidsetFileEncrypted(ByVal passKey As String, ByVal stream As Stream, _
                                                    ByVal fluidSetFile As FluidSetFile)
        Dim memStream As New MemoryStream
        ' The key comes from passKey through PBKDF2 with a random 16-byte salt, and is 16 bytes
        ' long, so AES-128. The salt and the IV are random for each instance and are stored in the
        ' file, which loading relies on.
        Dim symSaver As RijndaelManaged

        ' Encrypt
        '  update the IV value for next encode/decode operation
        '  get an instance of encryptor object
        '  create crypto stream
        '  create gzip stream
        '  serialize object
        symSaver = New RijndaelManaged() With {.Padding = PaddingMode.PKCS7}

        ' Set symmetric key
        Dim keyDeriver As New Rfc2898DeriveBytes(passKey, 16)
        ' Rfc2898DeriveBytes uses its default iteration count and hash here, and the loader uses
        ' the same defaults, so both sides derive the same key from the same passKey and salt.
        symSaver.Key = keyDeriver.GetBytes(16)
        ' Write the salt and the symmetric IV to the stream (same as writing to a file)
        stream.Write(BitConverter.GetBytes(keyDeriver.Salt.Length + symSaver.IV.Length), 0, 4) ' Write length of salt and IV
        ' Together with the length written just above, the layout is: a 4-byte length of salt and
        ' IV in machine byte order, the salt, the IV, then the encrypted gzip of the XML. For
        ' example, a 16-byte salt and a 16-byte IV give a header of 20 00 00 00 on little-endian
        ' machines, followed by the 32 bytes.
        stream.Write(keyDeriver.Salt, 0, keyDeriver.Salt.Length) ' Write salt
        stream.Write(symSaver.IV, 0, symSaver.IV.Length) ' Write IV
        ' Create cryptostream object - get the symmetric encryption transform
        ' Create the gzip stream - pass in the encryption stream
        ' Create XML serialization object
        ' Save the object into serialized XML format
        Using encryptStream As New CryptoStream(memStream, symSaver.CreateEncryptor(), CryptoStreamMode.Write)
            ' Data flows XML to gzip to encryption. The inner Using ends first, so gzip flushes
            ' its last block into the CryptoStream before that stream writes its final padded
            ' block; reversing the disposal order would truncate the file.
            Using zipStream As New GZipStream(encryptStream, CompressionMode.Compress)
                Dim serializer = New XmlSerializer(GetType(FluidSetFile))
                serializer.Serialize(zipStream, fluidSetFile)
            End Using
        End Using

        ' Write Data to Stream
        stream.Write(memStream.ToArray(), 0, memStream.ToArray().Length)
    End Sub

    ''' <summary>
    ''' Plain XML, no length header or compression; the stream stays open for the caller.
    ''' </summary>
    <ComVisible(False)> Public Sub SaveFluidsetFileUnEncrypted(ByVal stream As Stream, ByVal fluidSetFile As FluidSetFile)
        Dim serializer = New XmlSerializer(GetType(FluidSetFile))
        serializer.Serialize(stream, fluidSetFile)
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' GetFluidSetFile runs before the Try and before the file is opened, so a failure while
    ''' reading the COM object propagates unwrapped and leaves any existing file untouched.
    ''' FileMode.Create truncates an existing file only once that step has succeeded.
    ''' </summary>
    Private Sub SaveFluidSetFile(ByVal version As String, ByVal dataObject As Object, ByVal filePath As String, _
                                    ByVal passKey As String, ByVal isEncrypted As Boolean)
        Dim fluidSetFile As FluidSetFile = GetFluidSetFile(version, dataObject)

        Try
            Dim file As New FileInfo(filePath)

            Using fileStream As FileStream = file.Open(FileMode.Create)
                If isEncrypted Then
                    SaveFluidsetFileEncrypted(passKey, fileStream, fluidSetFile)
                Else
                    SaveFluidsetFileUnEncrypted(fileStream, fluidSetFile)
                End If
            End Using

        Catch uae As UnauthorizedAccessException
            ' Each handler replaces the error with an ApplicationException carrying a fixed
            ' message; anything not listed, such as an IOException from a locked file, reaches the
            ' final catch-all.
            Throw New ApplicationException("Path is read-only or is a directory.")
        Catch dn As DirectoryNotFoundException
            Throw New ApplicationException("The specified path is invalid, such as being on an unmapped drive.")
        Catch ne As NullReferenceException
            Throw New ApplicationException("FluidSetFile object was undefined.")
        Catch ae As ArgumentException
            Throw New ApplicationException("Invalid path to file.")
        Catch ioe As InvalidOperationException
            Throw New ApplicationException("An error occurred during serialization.")
        Catch err As Exception
            Throw New ApplicationException("Could not open file for writing.")
        End Try
    End Sub

    ''' <summary>
    ''' dataObject is a COM reference, so its members are filled even though it is passed ByVal;
    ''' version is ByRef and receives the version stored in the file. A Nothing result from loading
    ''' becomes an invalid-format error, which is then logged and rethrown.
    ''' </summary>
    Sub LoadFluidsetFileEncrypted(ByVal filePath As String, <[In](), Out()> ByVal dataObject As Object, <[In](), Out()> ByRef version As String, _
                                    <[In](), Out()> ByVal passKey As String)
        Try
            Dim fluidSetFile As FluidSetFile = LoadFluidsetFile(filePath, passKey, True)
            If fluidSetFile IsNot Nothing Then
                FillComObject(fluidSetFile, dataObject, version)
            Else
                Throw New ApplicationException("FluidSetFile could not be loaded: invalid format.")
            End If
        Catch err As Exception
            WriteToEventLog(err)
            Throw err
        End Try
    End Sub

    ''' <summary>
    ''' The empty passKey is ignored because isEncrypted is False.
    ''' </summary>
    Sub LoadFluidsetFileUnEncrypted(ByVal filePath As String, <[In](), Out()> ByVal dataObject As Object, <[In](), Out()> ByRef version As String)
        Try
            Dim fluidSetFile As FluidSetFile = LoadFluidsetFile(filePath, "", False)
            If fluidSetFile IsNot Nothing Then
                FillComObject(fluidSetFile, dataObject, version)
            Else
                Throw New ApplicationException("FluidSetFile could not be loaded: invalid format.")
            End If
        Catch err As Exception
            WriteToEventLog(err)
            Throw err
        End Try
    End Sub

    ''' <summary>
    ''' Reads the salt-and-IV header with ReadByteArray, which leaves the stream positioned at the
    ''' ciphertext; the CryptoStream then reads from there to the end. With a wrong passKey the
    ''' derived key differs, and the failure surfaces as an exception from the padding check, the
    ''' gzip reader or the serializer, not as a Nothing result.
    ''' </summary>
    <ComVisible(False)> Public Function LoadFluidsetFileEncrypted(ByVal passKey As String, ByVal stream As Stream) As FluidSetFile
        Dim ret As FluidSetFile = Nothing
        Dim symLoader As RijndaelManaged

        ' Decrypt
        '  update the IV value for next encode/decode operation
        '  get an instance of decryptor object
        '  create crypto stream
        '  create gzip stream
        '  deserialize object
        symLoader = New RijndaelManaged() With {.Padding = PaddingMode.PKCS7}

        ' Example: a header length of 32 splits into a 16-byte salt and a 16-byte IV. Any other
        ' length is used whole as the IV, so it must be 16 bytes, or assigning IV below throws.
        Dim saltAndIV As Byte() = ReadByteArray(stream)
        ' Default salt, used when the header holds only an IV.
        Dim salt As Byte() = UTF8Encoding.UTF8.GetBytes("elvavel")
        Dim iv As Byte() = saltAndIV
        ' A 16-byte salt comes before the 16-byte IV. Older files hold only the IV and were saved
        ' with the fixed salt above.
        If saltAndIV.Length = 32 Then
            salt = saltAndIV.Take(16).ToArray()
            iv = saltAndIV.Skip(16).ToArray()
        End If
        ' Set symmetric key
        symLoader.Key = New Rfc2898DeriveBytes(passKey, salt).GetBytes(16)
        symLoader.IV = iv
        ' Create cryptostream object - get the symmetric decryption transform
        ' Create the gzip stream - pass in the decryption stream
        ' Create XML serialization object
        ' Load the object from serialized XML format
        Using decryptStream As New CryptoStream(stream, symLoader.CreateDecryptor(), CryptoStreamMode.Read)
            ' Mirror of the save chain: decrypt first, then decompress, then deserialize.
            Using zipStream As New GZipStream(decryptStream, CompressionMode.Decompress)
                Dim serializer = New XmlSerializer(GetType(FluidSetFile))
                ret = DirectCast(serializer.Deserialize(zipStream), FluidSetFile)
            End Using
        End Using

        Return ret
    End Function

    ''' <summary>
    ''' Expects plain XML from the start of the stream; an encrypted file fails here during
    ''' deserialization.
    ''' </summary>
    <ComVisible(False)> Public Function LoadFluidsetFileUnEncrypted(ByVal stream As Stream) As FluidSetFile
        Dim serializer = New XmlSerializer(GetType(FluidSetFile))
        Return DirectCast(serializer.Deserialize(stream), FluidSetFile)
    End Function

    ''' <summary>
    ''' Opens the file read-only and picks the loader by isEncrypted. All failures are wrapped in an
    ''' ApplicationException that keeps the original as its inner exception.
    ''' DirectoryNotFoundException derives from IOException, so its handler must stay above the
    ''' IOException one. XmlSerializer reports bad content as InvalidOperationException.
    ''' </summary>
    Private Function LoadFluidsetFile(ByVal filePath As String, ByVal passKey As String, ByVal isEncrypted As Boolean) As FluidSetFile
        Dim deserializedObject As Object = Nothing
        Try
            Dim file As New FileInfo(filePath)
            Using fileStream As FileStream = file.OpenRead()
                If isEncrypted Then
                    deserializedObject = LoadFluidsetFileEncrypted(passKey, fileStream)
                Else
                    deserializedObject = LoadFluidsetFileUnEncrypted(fileStream)
                End If
            End Using

        Catch uae As UnauthorizedAccessException
            Throw New ApplicationException("Path is read-only or is a directory.", uae)
        Catch dn As DirectoryNotFoundException
            Throw New ApplicationException("The specified path is invalid, such as being on an unmapped drive.", dn)
        Catch ioe As IOException
            Throw New ApplicationException("The file is already open.", ioe)
        Catch ae As ArgumentException
            Throw New ApplicationException("Invalid path to file.", ae)
        Catch ioe As InvalidOperationException
            Throw New ApplicationException("An error occurred during deserialization.", ioe)
        Catch err As Exception
            Throw New ApplicationException("Could not open file for reading.", err)
        End Try

        ' A Nothing return makes both COM loaders raise the invalid-format error.
        If deserializedObject Is Nothing OrElse Not TypeOf deserializedObject Is FluidSetFile Then
            Return Nothing
        End If

        Return DirectCast(deserializedObject, FluidSetFile)
    End Function

    ''' <summary>
    ''' Writes the instrument's simple properties first, then each fluid set at its saved index,
    ''' then the version. The COM object's aoFluidSets must already hold an object at every index
    ''' that has a table, because SetFluidSet writes into existing entries and never creates them.
    ''' </summary>
    Private Sub FillComObject(ByVal deserializedObject As FluidSetFile, ByVal comDataObject As Object, ByRef version As String)
        Dim oInstrData As Object = comDataObject.oInstrData
        FillPublicProperties(oInstrData, deserializedObject.Instrument, False)
        For index As Integer = 0 To UBound(deserializedObject.FluidSets, 1)
            Dim fluidSet As NameValueTable = deserializedObject.FluidSets(index)
            ' The array built by GetFluidSetFile has one more slot than there are fluid sets, and
            ' that slot is left Nothing, so it is skipped here.
            If fluidSet IsNot Nothing Then
                SetFluidSet(comDataObject, index, fluidSet)
            End If
        Next

        ' The ByRef version changes only after all properties have been written, so a failure
        ' partway leaves the caller's version as it was.
        version = deserializedObject.Version
    End Sub

    ''' <summary>
    ''' dataObject is late bound, so oInstrData, lFluidsetIndexMax and aoFluidSets are looked up at
    ''' run time and a missing member fails only when called. Example: lFluidsetIndexMax = 2
    ''' declares fluidSets(3), four slots; slots 0 to 2 are filled and slot 3 stays Nothing.
    ''' </summary>
    <ComVisible(False)> Public Function GetFluidSetFile(ByVal version As String, ByVal dataObject As Object) As FluidSetFile
        Dim ret As New FluidSetFile

        ret.Version = version

        ret.Instrument = GetInstrumentNameValueTable(dataObject.oInstrData)
        Dim fluidsetIndexMax As Long = Convert.ToInt64(dataObject.lFluidsetIndexMax)
        Dim fluidSets(fluidsetIndexMax + 1) As NameValueTable
        For index As Long = 0 To fluidsetIndexMax
            fluidSets(index) = GetFluidSet(dataObject, index)
        Next

        ret.FluidSets = fluidSets
        Return ret
    End Function

    Private Function GetInstrumentNameValueTable(ByVal instrument As Object) As NameValueTable
        Dim ret As New NameValueTable
        FillPublicProperties(instrument, ret, True)

        Return ret
    End Function

    ''' <summary>
    ''' Simple scalar properties come from the type-info scan. LUT elements, PolUs and cap unit
    ''' types are reached only through methods, so the scan cannot see them, and they are added
    ''' under the fixed keys that SetFluidSet reads back.
    ''' </summary>
    Private Function GetFluidSet(ByVal dataObject As Object, ByVal fluidSetIndex As Long) As NameValueTable
        Dim ret As New NameValueTable

        Dim fluidSet As Object = dataObject.aoFluidSets(fluidSetIndex)

        ' Set all the simple properties
        FillPublicProperties(fluidSet, ret, True)

        'Set the complex properties
        ret.Add(constLUTElements, GetLUTElements(fluidSet))
        ret.Add(constPolUs, GetPolUs(fluidSet))
        ret.Add(constCapUnitType, GetCapUnitType(fluidSet))
        Return ret
    End Function

    ''' <summary>
    ''' Relies on the table holding the three complex keys written by GetFluidSet. Simple properties
    ''' are written before the complex ones.
    ''' </summary>
    Private Sub SetFluidSet(ByVal dataObject As Object, ByVal fluidSetIndex As Long, ByVal nameValueTable As NameValueTable)
        Dim fluidSet As Object = dataObject.aoFluidSets(fluidSetIndex)
        ' Set all the simple properties
        FillPublicProperties(fluidSet, nameValueTable, False)

        'Set the complex properties
        AddLUTElements(fluidSet, DirectCast(nameValueTable.GetValue(constLUTElements), Point()))
        SetPolUs(fluidSet, DirectCast(nameValueTable.GetValue(constPolUs), Double()))
        SetCapUnitType(fluidSet, DirectCast(nameValueTable.GetValue(constCapUnitType), NameValueTable()))
    End Sub

    ''' <summary>
    ''' Calls GetPolUs(index, value) with the second argument marked ByRef in refs, so LateCall
    ''' copies the result back into parameters(1). Example: lPolUsCount = 3 gives indices 0 to 2 and
    ''' a three-element array; a count of 0 gives an empty array.
    ''' </summary>
    Private Function GetPolUs(ByVal fluidSet As Object) As Double()
        Dim nPolUs As Long = Convert.ToInt64(fluidSet.lPolUsCount)
        Dim lPolValues(nPolUs - 1) As Double
        Dim parameters() As Object
        Dim refs() As Boolean
        For index As Long = 0 To nPolUs - 1
            refs = {False, True}
            parameters = {index, 0.0R}

            ' The final True tells the late binder to ignore any return value; only the
            ' copied-back argument is used.
            NewLateBinding.LateCall(fluidSet, Nothing, constGetPolUs, parameters, Nothing, Nothing, refs, True)
            lPolValues(index) = CDbl(parameters(1))
        Next

        Return lPolValues
    End Function

    ''' <summary>
    ''' Writes values by position, starting at index 0; values the fluid set holds beyond the
    ''' array's length are not touched.
    ''' </summary>
    Private Sub SetPolUs(ByVal fluidSet As Object, ByVal lPolValues As Double())
        For index As Integer = 0 To lPolValues.Length - 1
            fluidSet.SetPolUs(index, lPolValues(index))
        Next
    End Sub

    ''' <summary>
    ''' First asks the fluid set for its list of cap unit names through a ByRef string array, then
    ''' fetches density, temperature and pressure for each name. The last ByRef string argument
    ''' reports an error, and any non-empty text aborts the whole save. A Nothing name leaves a
    ''' Nothing slot, which SetCapUnitType skips.
    ''' </summary>
    Private Function GetCapUnitType(ByVal fluidSet As Object) As NameValueTable()
        Dim refs() As Boolean = {True}
        Dim parameters() As Object = {New String() {}}
        NewLateBinding.LateCall(fluidSet, Nothing, "GetListCapUnitType", parameters, Nothing, Nothing, refs, True)
        If parameters.Length = 0 Then
            Throw New ApplicationException("Could not retrieve listcapunittype")
        End If

        Dim units As String() = DirectCast(parameters(0), String())
        Dim ret(units.Length - 1) As NameValueTable
        For index As Integer = 0 To units.Length - 1
            Dim unit As String = units(index)
            If unit IsNot Nothing Then
                refs = {False, True, True, True, True}
                parameters = {unit, 0.0R, 0.0R, 0.0R, String.Empty}
                Dim nvt As New NameValueTable
                NewLateBinding.LateCall(fluidSet, Nothing, "GetCapUnitType", parameters, Nothing, Nothing, refs, True)
                If CStr(parameters(4)) <> String.Empty Then
                    'Error
                    Throw New ApplicationException("Could not serialize capunittypes.")
                End If

                ' parameters(0) is not marked for copy-back, so sName is the name that was passed
                ' in.
                nvt.Add("sName", CStr(parameters(0)))
                nvt.Add("dDensity", CDbl(parameters(1)))
                nvt.Add("dTemperature", CDbl(parameters(2)))
                nvt.Add("dPressure", CDbl(parameters(3)))

                ret(index) = nvt
            End If
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Skips slots that are Nothing or empty tables. The name and the three values are passed by
    ''' value; only the fifth argument, the error text, is copied back, and non-empty text stops the
    ''' load partway, leaving earlier cap unit types already set.
    ''' </summary>
    Private Sub SetCapUnitType(ByVal fluidSet As Object, ByVal capUnitTypes As NameValueTable())
        For index As Integer = 0 To capUnitTypes.Length - 1
            Dim nvt As NameValueTable = capUnitTypes(index)
            If nvt IsNot Nothing AndAlso nvt.ArrayList.Count > 0 Then
                Dim refs() As Boolean = {False, False, False, False, True}
                Dim parameters() As Object = {nvt.GetValue("sName"), nvt.GetValue("dDensity"), nvt.GetValue("dTemperature"), _
                                                nvt.GetValue("dPressure"), String.Empty}
                NewLateBinding.LateCall(fluidSet, Nothing, "SetCapUnitType", parameters, Nothing, Nothing, refs, True)
                If CStr(parameters(4)) <> String.Empty Then
                    'Error
                    Throw New ApplicationException("Could not deserialize capunittypes.")
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The array has lLUTElementCount + 1 slots, but only indices 0 to count - 1 are filled.
    ''' Example: a count of 2 gives three slots, with slot 2 left Nothing, which AddLUTElements
    ''' skips. Each GetLUTElement call returns x and y through ByRef arguments 1 and 2, and an error
    ''' text through argument 3.
    ''' </summary>
    Private Function GetLUTElements(ByVal fluidSet As Object) As Point()
        Dim lLUTElementCount As Long = Convert.ToInt64(fluidSet.lLUTElementCount)
        Dim ret(lLUTElementCount) As Point
        Dim parameters() As Object
        Dim refs() As Boolean
        For index As Long = 0 To lLUTElementCount - 1
            refs = {False, True, True, True}
            parameters = {index, 0.0R, 0.0R, String.Empty}
            NewLateBinding.LateCall(fluidSet, Nothing, constGetLUTElement, parameters, Nothing, Nothing, refs, True)
            If CStr(parameters(3)) <> String.Empty Then
                'Error
                Throw New ApplicationException("Could not serialize lut elements.")
            End If

            ret(index) = New Point(CDbl(parameters(1)), CDbl(parameters(2)))
        Next
        Return ret
    End Function

    ''' <summary>
    ''' AddLUTElement takes no index, so the array order decides the order of the calls. Only the
    ''' error text in parameters(2) is copied back.
    ''' </summary>
    Private Sub AddLUTElements(ByVal fluidSet As Object, ByVal lutPoints() As Point)
        For index As Integer = 0 To lutPoints.Length - 1
            Dim pnt As Point = lutPoints(index)
            If pnt IsNot Nothing Then ' Add the lut element
                Dim parameters() As Object
                Dim refs() As Boolean
                parameters = {pnt.Dx, pnt.Dy, String.Empty}
                refs = {False, False, True}
                NewLateBinding.LateCall(fluidSet, Nothing, constAddLUTElement, parameters, Nothing, Nothing, refs, True)
                If CStr(parameters(2)) <> String.Empty Then
                    'Error
                    Throw New ApplicationException("Could not add lut elements from file.")
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Walks the COM object's type info and handles only members that appear as property
    ''' descriptors. A name is acted on only when a second descriptor for it arrives, normally the
    ''' get/put pair, so a property with a single descriptor, such as a read-only one, is skipped.
    ''' With loadProperties True, values are read into the table; otherwise table values that are
    ''' not Nothing are written to the object.
    ''' </summary>
    Private Sub FillPublicProperties(ByVal comObject As Object, ByVal nameValueTable As NameValueTable, ByVal loadProperties As Boolean)
        Dim pITypeInfoPtr As IntPtr
        Dim dispatch As IDispatch = DirectCast(comObject, IDispatch)
        Dim typeInfoCount As UInteger = 0

        'Use IDispatch::GetTypeInfoCount to ensure that the object has type information available. This
        '	method returns a value of zero if the object does not have any type information.
        dispatch.GetTypeInfoCount(typeInfoCount)
        ' The check fails for objects without IDispatch type info.
        If typeInfoCount < 1 Then Throw New ArgumentException("No type info", "com")

        'Use IDispatch::GetTypeInfo to retrieve the type information of the object. The value returned by the
        '	last parameter is marshalled to an ITypeInfo using Marshal.GetTypedObjectForIUnknown.
        dispatch.GetTypeInfo(0, 0, pITypeInfoPtr)
        If pITypeInfoPtr = IntPtr.Zero Then Throw New ArgumentException("No ITypeInfo", "com")
        Dim pITypeInfo As Runtime.InteropServices.ComTypes.ITypeInfo = _
            DirectCast(Runtime.InteropServices.Marshal.GetTypedObjectForIUnknown(pITypeInfoPtr,
                GetType(Runtime.InteropServices.ComTypes.ITypeInfo)), Runtime.InteropServices.ComTypes.ITypeInfo)
        ' pITypeInfo holds its own reference, so the one that GetTypeInfo handed out is released.
        Runtime.InteropServices.Marshal.Release(pITypeInfoPtr)

        'Use ITypeInfo::GetTypeAttr to retrieve a TYPEATTR structure, which holds the number of implemented
        '	types (custom interfaces) and the number of functions:
        Dim pTypeAttr As IntPtr
        Dim typeAttr As Runtime.InteropServices.ComTypes.TYPEATTR
        ' PtrToStructure copies TYPEATTR into managed memory, so its fields stay valid after
        ' ReleaseTypeAttr frees the native block.
        pITypeInfo.GetTypeAttr(pTypeAttr)
        typeAttr = DirectCast(Runtime.InteropServices.Marshal.PtrToStructure(pTypeAttr, GetType(Runtime.InteropServices.ComTypes.TYPEATTR)), Runtime.InteropServices.ComTypes.TYPEATTR)
        pITypeInfo.ReleaseTypeAttr(pTypeAttr)

        'Use the 'TypeAttr.cImplTypes' property to identify the number of implemented custom interfaces. Use
        ' ITypeInfo::GetRefTypeOfImplType to reference each interface and ITypeInfo::GetRefTypeInfo to retrieve
        ' its ITypeInfo.
        For index As Integer = 0 To typeAttr.cImplTypes - 1
            Dim implTypeHref As Integer
            Dim pHITypeInfo As Runtime.InteropServices.ComTypes.ITypeInfo
            Dim bstrDocumentationName As String
            Dim bstrDocumentationDocString As String = ""
            Dim dwDocumentationHelpContext As Integer = 0
            Dim bstrDocumentationHelpFile As String = ""

            pITypeInfo.GetRefTypeOfImplType(index, implTypeHref)
            pHITypeInfo = Nothing
            pITypeInfo.GetRefTypeInfo(implTypeHref, pHITypeInfo)
            bstrDocumentationName = ""
            pHITypeInfo.GetDocumentation(-1, bstrDocumentationName, bstrDocumentationDocString, dwDocumentationHelpContext, bstrDocumentationHelpFile)
            Console.WriteLine("  Implements {0}", bstrDocumentationName)
        Next

        Dim typeDefinitionDict As New Dictionary(Of String, System.Runtime.InteropServices.ComTypes.TYPEDESC)

        For index As Integer = 0 To typeAttr.cFuncs - 1
            Dim pFuncDesc As IntPtr
            pITypeInfo.GetFuncDesc(index, pFuncDesc)
            Dim funcDescriptor As System.Runtime.InteropServices.ComTypes.FUNCDESC =
                DirectCast(System.Runtime.InteropServices.Marshal.PtrToStructure(pFuncDesc, GetType(System.Runtime.InteropServices.ComTypes.FUNCDESC)), System.Runtime.InteropServices.ComTypes.FUNCDESC)
            Dim rgbstrNameArray() As String = {""}
            ' Asking for at most one name returns only the member's own name, not its parameter
            ' names.
            pITypeInfo.GetNames(funcDescriptor.memid, rgbstrNameArray, 1, _
                                0)
            Dim funcName As String = rgbstrNameArray(0)
            If ((funcDescriptor.invkind And System.Runtime.InteropServices.ComTypes.INVOKEKIND.INVOKE_PROPERTYGET) <> 0 _
                OrElse (funcDescriptor.invkind And System.Runtime.InteropServices.ComTypes.INVOKEKIND.INVOKE_PROPERTYPUT) <> 0) Then
                Dim typeDesc As System.Runtime.InteropServices.ComTypes.TYPEDESC
                ' The first descriptor only stores its type. The type is taken from whichever
                ' descriptor of the pair is not a VT_VOID return: a put returns VT_VOID, so a put
                ' seen second uses the get's stored type. Example: get dFoo as VT_R8 is stored,
                ' then put dFoo arrives with VT_VOID, the stored VT_R8 is used, and the value is
                ' read or written.
                If typeDefinitionDict.ContainsKey(funcName) Then

                    If funcDescriptor.elemdescFunc.tdesc.vt = Runtime.InteropServices.VarEnum.VT_VOID Then
                        typeDesc = typeDefinitionDict(funcName)
                    Else
                        typeDesc = funcDescriptor.elemdescFunc.tdesc
                    End If
                    ' Only these scalar variant types are copied; object, array, variant, date and
                    ' currency properties are ignored in both directions.
                    Select Case typeDesc.vt
                        Case Runtime.InteropServices.VarEnum.VT_I2, Runtime.InteropServices.VarEnum.VT_I4, Runtime.InteropServices.VarEnum.VT_R4, Runtime.InteropServices.VarEnum.VT_R8, _
                                Runtime.InteropServices.VarEnum.VT_BSTR, Runtime.InteropServices.VarEnum.VT_BOOL, Runtime.InteropServices.VarEnum.VT_I1, Runtime.InteropServices.VarEnum.VT_I8, Runtime.InteropServices.VarEnum.VT_INT
                            If loadProperties Then
                                nameValueTable.Add(funcName, CallByName(comObject, funcName, CallType.Get))
                            Else
                                Dim value As Object = nameValueTable.GetValue(funcName)
                                If value IsNot Nothing Then
                                    CallByName(comObject, funcName, CallType.Set, value)
                                End If
                            End If
                    End Select
                Else
                    typeDefinitionDict.Add(funcName, funcDescriptor.elemdescFunc.tdesc)
                End If
            End If
            ' Each FUNCDESC from GetFuncDesc is released once its copy has been taken, whether or
            ' not the member was used.
            pITypeInfo.ReleaseFuncDesc(pFuncDesc)
        Next
    End Sub

    ''' <summary>
    ''' Reads a 4-byte length in machine byte order, matching BitConverter on save, then that many
    ''' bytes. On seekable streams a negative length, or one longer than the bytes left, is rejected
    ''' before allocation. Example: header bytes 20 00 00 00 on little-endian give 32. A zero length
    ''' returns an empty array.
    ''' </summary>
    Private Shared Function ReadByteArray(ByVal s As Stream) As Byte()
        Dim sizeInfo As Integer = 4

        Dim bytes(sizeInfo - 1) As Byte

        ' Read the length.
        If s.Read(bytes, 0, bytes.Length) <> bytes.Length Then
            Throw New SystemException("Stream did not contain properly formatted byte array")
        End If

        ' Read the bytes.
        Dim length As Integer = BitConverter.ToInt32(bytes, 0)
        If length < 0 OrElse (s.CanSeek AndAlso length > s.Length - s.Position) Then
            Throw New SystemException("Stream did not contain properly formatted byte array")
        End If

        Dim buffer(length - 1) As Byte
        If s.Read(buffer, 0, buffer.Length) <> buffer.Length Then
            Throw New SystemException("Did not read byte array properly")
        End If

        Return buffer
    End Function

    ''' <summary>
    ''' Writes up to three exceptions of the inner-exception chain into one error entry. Example: a
    ''' chain of four writes the first three plus the warning line; a chain of exactly three also
    ''' gets the warning. If writing to the log fails, the ApplicationException thrown here reaches
    ''' the caller in place of the error being logged.
    ''' </summary>
    Private Sub WriteToEventLog(ByVal exceptionToLog As Exception)
        Dim stringBuilder As New StringBuilder
        Try
            Dim currentError As Exception = exceptionToLog
            Dim nrOfInnerExceptions As Integer = 0
            Do While nrOfInnerExceptions < 3 AndAlso currentError IsNot Nothing
                stringBuilder.AppendFormat("Source: {0}", currentError.Source).AppendLine()
                stringBuilder.AppendLine("Error Message:").AppendLine(currentError.Message)
                stringBuilder.AppendLine("Stack Trace:").AppendLine(currentError.StackTrace).AppendLine().AppendLine()
                currentError = currentError.InnerException
                nrOfInnerExceptions += 1
            Loop

            If nrOfInnerExceptions = 3 Then
                stringBuilder.AppendLine(String.Format("Warning: Maximum number ({0}) of innerexceptions is reached.", nrOfInnerExceptions))
            End If

            ' Write the error to the eventLog
            Using eventLog As New EventLog(_constEventLogName, ".", _constEventSourceName)
                eventLog.WriteEntry(stringBuilder.ToString(), EventLogEntryType.Error)
            End Using

        Catch securityException As System.Security.SecurityException
            'Security exception when trying to write something to the eventlogSource
            Throw New ApplicationException(String.Format("A security issue occured while trying to write to the log: {0} with the source: {1}, with the following error:{2}.",
                                                         _constEventLogName, _constEventSourceName, stringBuilder.ToString()), securityException)
        Catch exception As Exception
            Throw New ApplicationException(String.Format("An error occured while trying to write the following error to the log: {0} with the source: {1}, with the following error:{2}.",
                                                         _constEventLogName, _constEventSourceName, stringBuilder.ToString()), exception)
        End Try
    End Sub
#End Region

#Region "Helper Class"
    ''' <summary>
    ''' Resolves every serialized type name against the executing assembly, whatever assembly name
    ''' and version were recorded. Type.GetType returns Nothing when the name is not found there.
    ''' </summary>
    Private NotInheritable Class AllowAllAssemblyVersionsDeserializationBinder
        Inherits System.Runtime.Serialization.SerializationBinder
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            Dim typeToDeserialize As Type = Nothing

            ' Bind every type to the executing assembly, whatever its version.
            Dim exeAssembly As String = System.Reflection.Assembly.GetExecutingAssembly().FullName
            assemblyName = exeAssembly

            ' The following line of code returns the type.
            typeToDeserialize = Type.GetType(String.Format("{0}, {1}", typeName, assemblyName))

            Return typeToDeserialize
        End Function
    End Class

    ''' <summary>
    ''' Declared as IUnknown-based with only the first two IDispatch methods, so the vtable slots
    ''' after IUnknown's three match GetTypeInfoCount and GetTypeInfo. Adding methods must keep
    ''' IDispatch's slot order.
    ''' </summary>
    <System.Runtime.InteropServices.ComImport()> _
    <System.Runtime.InteropServices.Guid("00020400-0000-0000-c000-000000000046")> _
    <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IDispatch
        '--	Retrieves the number of type information interfaces that an object provides (either 0 or 1).
        Sub GetTypeInfoCount(ByRef pctinfo As UInteger)

        '--	Retrieves the type information for an object, which can be used to get the type information for an interface
        '--	  param: itinfo "Specifies the type information to return."
        '--	  param: lcid "Specifies the locale identifier for the type information."
        '--	  param: pptinfo "Receives a pointer to the requested type information object."
        Sub GetTypeInfo(ByVal itinfo As UInteger, ByVal lcid As UInteger, ByRef pptinfo As IntPtr)
    End Interface
#End Region

End Class
