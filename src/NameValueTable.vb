Imports System.Xml.Serialization

''' <summary>
''' Name and value pairs in the order they were added. Besides scalars a value can be a Point(),
''' a Double() or a NameValueTable(); the XmlInclude attributes let XmlSerializer give each value
''' back as the type it was saved as.
''' </summary>
<XmlInclude(GetType(Point())), XmlInclude(GetType(Double())), XmlInclude(GetType(NameValueTable()))>
Public Class NameValueTable
    <XmlArrayItem(GetType(DictionaryEntry))>
    Public ReadOnly Property ArrayList As New ArrayList

    Public Sub Add(ByVal name As String, ByVal value As Object)
        ArrayList.Add(New DictionaryEntry(name, value))
    End Sub

    ''' <summary>
    ''' Returns Nothing for a name the table does not hold.
    ''' </summary>
    Public Function GetValue(ByVal name As String) As Object
        For Each entry As DictionaryEntry In ArrayList
            If CStr(entry.Key) = name Then Return entry.Value
        Next
        Return Nothing
    End Function
End Class
