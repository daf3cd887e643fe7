' Replacement for JsonFx (not served by the package registry): JsonReader.Read and JsonWriter.Write,
' the two members the HR handlers call, handing on to Newtonsoft.Json.
Imports System.Dynamic
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace JsonFx.Json

    Public Class JsonReader

        ' An object reads as an ExpandoObject, an array as Object(), a value as itself (no date parsing);
        ' an empty or missing input reads as Nothing.
        Public Function Read(ByVal input As String) As Object
            If String.IsNullOrWhiteSpace(input) Then Return Nothing
            Dim reader As New JsonTextReader(New IO.StringReader(input))
            reader.DateParseHandling = DateParseHandling.None
            Return ToObject(JToken.ReadFrom(reader))
        End Function

        Private Shared Function ToObject(ByVal token As JToken) As Object
            Select Case token.Type
                Case JTokenType.Object
                    Dim obj As IDictionary(Of String, Object) = New ExpandoObject()
                    For Each p As JProperty In CType(token, JObject).Properties()
                        obj(p.Name) = ToObject(p.Value)
                    Next
                    Return obj
                Case JTokenType.Array
                    Return CType(token, JArray).Select(Function(t) ToObject(t)).ToArray()
                Case Else
                    Return CType(token, JValue).Value
            End Select
        End Function
    End Class

    Public Class JsonWriter

        Public Function Write(ByVal value As Object) As String
            Return JsonConvert.SerializeObject(value)
        End Function
    End Class

End Namespace
