Imports SOLDEREX.RPA.LIB.SCHEMAS

''' <summary>
''' 004: turns a type into an xTypeInfo and back, serializes an object's properties, builds a
''' DataTable from a list with a header row, and writes an entry at each level through 004's logger
''' (into the given file of the logs folder, if one is named), printing the log file and the entries
''' that LOGSETTINGS.xml let through.
''' </summary>
Module SchemasExample
    Sub Run(logFileName As String)
        Dim xType = GetType(Date).ToXType()
        Console.WriteLine($"xTypeInfo: {xType.Name} | {xType.FullName} | {xType.Assembly} -> {xType.ToDotNetType().AssemblyQualifiedName}")

        Dim token As New OrchAuthToken With {.token_type = "Bearer", .expires_in = 3600, .IssuedUtc = "2026-01-01T00:00:00Z"}
        For Each p In token.Serialize()
            Console.WriteLine($"property: {p.Name} As {p.Type.Name} = {p.Value}")
        Next

        Dim table As DataTable = ConvertListToDataTable(New List(Of Object) From {
            New Object() {"File", "Size"}, New Object() {"a.txt", 12}, New Object() {"b.txt", 345}}, True)
        Console.WriteLine("table: " & String.Join(" | ", table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
        For Each row As DataRow In table.Rows
            Console.WriteLine("row: " & String.Join(" | ", row.ItemArray))
        Next

        If logFileName IsNot Nothing Then Logger.LogFileName = logFileName
        For Each level As LogMsgType In [Enum].GetValues(GetType(LogMsgType))
            Logger.Write("schemas entry at " & level.ToString(), level)
        Next
        PrintLogWhenWritten(Function() Logger.LogsDirectory & "\" & Logger.LogFileName)
    End Sub
End Module
