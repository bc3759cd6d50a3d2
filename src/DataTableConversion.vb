Public Module DataTableConversion

    ''' <summary>
    ''' Copies a query or stored procedure result into a DataTable with one column per public
    ''' property of the row type, named as the property.
    ''' </summary>
    Public Function ToDataTable(Of T)(ByVal rows As IEnumerable(Of T)) As DataTable
        Dim dt As New DataTable
        Dim props = GetType(T).GetProperties()
        For Each p In props
            dt.Columns.Add(p.Name, If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType))
        Next
        For Each r In rows
            dt.Rows.Add(props.Select(Function(p) If(p.GetValue(r, Nothing), DBNull.Value)).ToArray())
        Next
        Return dt
    End Function

End Module
