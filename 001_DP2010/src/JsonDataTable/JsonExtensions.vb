Imports Newtonsoft.Json

Namespace JsonDataTable

    ''' <summary>
    ''' Turns JSON that does not start with an object into XML as well: a top-level array is put
    ''' under RootName with each item as an element named ArrayName, so
    ''' [{"a":1},{"a":2}] gives &lt;root&gt;&lt;array&gt;&lt;a&gt;1&lt;/a&gt;&lt;/array&gt;...&lt;/root&gt;.
    ''' An object is turned as it is, under RootName.
    ''' </summary>
    Public Module JsonExtensions

        Public Function DeserializeXmlNode(ByVal JSON As String, ByVal RootName As String, ByVal ArrayName As String) As System.Xml.XmlDocument
            Dim Text As String = If(JSON, "").Trim
            If Text.StartsWith("[") Then Text = "{" & JsonConvert.ToString(ArrayName) & ":" & Text & "}"
            Return JsonConvert.DeserializeXmlNode(Text, RootName)
        End Function

    End Module

End Namespace
