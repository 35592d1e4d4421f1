''' <summary>
''' Convierte las clases de petición y respuesta del API a JSON y de regreso.
''' </summary>
Public Class JsonHelper

    Public Shared Function Serialize(obj As Object) As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(obj)
    End Function

    Public Shared Function Deserialize(Of T)(json As String) As T
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(json)
    End Function

End Class
