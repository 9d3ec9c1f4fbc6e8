' Converts a DataTable into a list of T through the imported ToObjectList extension.
Imports Fenbenex.AllSystem.Extensions

Public Class DatatableMapper

    Public Shared Function ConvertDatatable(Of T)(dtData As DataTable) As List(Of T)
        Return dtData.ToObjectList(Of T)
    End Function

End Class
