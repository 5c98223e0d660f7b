Imports Newtonsoft.Json.Linq

Namespace cyrevan.script.common
    ''' <summary>A JSON object handed to a script as its input; parsed by Newtonsoft.Json.</summary>
    Public Class JsonObject
        Private ReadOnly m_object As JObject

        Private Sub New(o As JObject)
            m_object = o
        End Sub

        Public Shared Function ParseJson(json As String) As JsonObject
            Return New JsonObject(JObject.Parse(json))
        End Function

        ''' <summary>Each member as a result: strings, booleans and integers typed, anything else as its JSON text.</summary>
        Public Function Members() As IEnumerable(Of KeyValuePair(Of String, Result))
            Return m_object.Properties().Select(
                Function(p)
                    Dim r As Result
                    Select Case p.Value.Type
                        Case JTokenType.String
                            r = StringType.Result(p.Value.Value(Of String)())
                        Case JTokenType.Boolean
                            r = BooleanType.Result(p.Value.Value(Of Boolean)())
                        Case JTokenType.Integer
                            r = IntegerType.Result(p.Value.Value(Of Integer)())
                        Case Else
                            r = StringType.Result(p.Value.ToString(Newtonsoft.Json.Formatting.None))
                    End Select
                    Return New KeyValuePair(Of String, Result)(p.Name, r)
                End Function)
        End Function
    End Class
End Namespace
