Imports Newtonsoft.Json

Namespace JsonClass

    Public NotInheritable Class JsonTools

        ''' <summary>Reads JSON text into an object of oType (a DataTable from an array of rows, an
        ''' r_class from its fields) through Newtonsoft.Json; bad JSON throws.</summary>
        Public Shared Function Json_To_Object_super(ByVal sJson As String, ByVal oType As Type) As Object
            Return JsonConvert.DeserializeObject(sJson, oType)
        End Function
    End Class
End Namespace
