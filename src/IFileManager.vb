''' <summary>
''' The save calls that FileManager offers its COM callers.
''' </summary>
Public Interface IFileManager
    Sub SaveFluidsetFileEncrypted(ByVal filePath As String, ByVal dataObject As Object, ByVal version As String, _
                                    ByVal passKey As String)
    Sub SaveFluidsetFileUnEncrypted(ByVal filePath As String, ByVal dataObject As Object, ByVal version As String)
End Interface
