' Part of the stand-in for the maker's shared library GaldeLio.Common6 (not served by any
' registry): reading and writing settings as XML elements.
Imports System.Globalization
Imports System.Xml

''' <summary>
''' An element written for Nothing has no content, and reads back as the caller's default; text, even
''' empty text, is written as CDATA and reads back as it was.
''' </summary>
Public Module XmlSettings

    Public Function ToXElement(value As Object, name As String) As XElement
        Return New XElement(name, value)
    End Function

    Public Function ToXElementCData(text As String, name As String) As XElement
        If text Is Nothing Then Return New XElement(name)
        Return New XElement(name, New XCData(text))
    End Function

    Public Function ReadSettingFromXml(node As XContainer, name As String, [default] As String) As String
        Dim element = node.Descendants(name).FirstOrDefault()
        If element Is Nothing OrElse element.IsEmpty Then Return [default]
        Return element.Value
    End Function

    ''' <summary>The first element of that name below the node, as T; the default when it is missing, empty or unreadable.</summary>
    Public Function ReadSettingFromXml(Of T)(node As XContainer, name As String, [default] As T) As T
        Dim text = ReadSettingFromXml(node, name, CStr(Nothing))
        If String.IsNullOrWhiteSpace(text) Then Return [default]
        Try
            Dim type = If(Nullable.GetUnderlyingType(GetType(T)), GetType(T))
            If type.IsEnum Then Return CType([Enum].Parse(type, text.Trim(), True), T)
            If type Is GetType(Boolean) Then Return CType(CObj(XmlConvert.ToBoolean(text.Trim().ToLowerInvariant())), T)
            Return CType(Convert.ChangeType(text, type, CultureInfo.InvariantCulture), T)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is InvalidCastException
            Return [default]
        End Try
    End Function
End Module
