' Gathers shared helpers in three groups. The first resolves file paths by expanding environment
' variables and a %projectpath% token taken from AutxObject.ProjectDirectory. The second converts
' between DataTable and lists of rows, and ParseDataRow normalises each row object into cells for
' the list-to-table direction. The third compiles generated VB source into a proxy assembly and
' loads it.
Imports System.CodeDom.Compiler
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.Text
Imports System.Xml

''' <summary>
''' Represents core utilities for AUTX stuff
''' </summary>
Public Module Utilities

    ''' <summary>
    ''' Resolves the path and returns its full version.Also it converts any environment variables !
    ''' </summary>
    ''' <param name="Path">The path to be resolved.</param>
    ''' <returns></returns>
    Public Function ResolvePath(Path As String) As String
        ' A Nothing path becomes Nothing through the null-conditional Trim and is then rejected
        ' together with the empty string.
        Path = Path?.Trim
        If String.IsNullOrEmpty(Path) Then Throw New Exception("Path can not be null or empty.")
        ' Quotes are stripped only when the path both starts and ends with one, and then every
        ' quote is removed, including inner ones. For example, "C:\a b\x.txt" in quotes becomes
        ' C:\a b\x.txt.
        If Path.StartsWith("""") AndAlso Path.EndsWith("""") Then Path = Path.Replace("""", "")
        Dim FullPath = Environment.ExpandEnvironmentVariables(Path)
        If Not String.IsNullOrEmpty(AutxObject.ProjectDirectory) Then
            If My.Computer.FileSystem.DirectoryExists(AutxObject.ProjectDirectory) Then
                ' Replace is case-sensitive, so only the lowercase token is substituted. It is
                ' also skipped when the project directory does not exist, which leaves
                ' %projectpath% in the result.
                FullPath = FullPath.Replace("%projectpath%", AutxObject.ProjectDirectory)
            End If
        End If
        If Not IO.Path.IsPathRooted(FullPath) Then FullPath = IO.Path.Combine(Environment.CurrentDirectory, FullPath)
        ' A second expansion catches any variables brought in by the ProjectDirectory
        ' substitution.
        Return Environment.ExpandEnvironmentVariables(FullPath)
    End Function

    ''' <summary>
    ''' Expands environment variables
    ''' </summary>
    ''' <param name="Path"></param>
    ''' <returns></returns>
    Public Function ExpandEnviornmentVariables(Path As String) As String
        ' Same substitution as ResolvePath, but with no trimming, quote removal, empty check or
        ' rooting, so relative paths stay relative.
        Dim FullPath = Environment.ExpandEnvironmentVariables(Path)
        If Not String.IsNullOrEmpty(AutxObject.ProjectDirectory) Then
            If My.Computer.FileSystem.DirectoryExists(AutxObject.ProjectDirectory) Then
                FullPath = FullPath.Replace("%projectpath%", AutxObject.ProjectDirectory)
            End If
        End If
        Return FullPath
    End Function

    ''' <summary>
    ''' Converts DataTable to List(Of List(Of Object))
    ''' </summary>
    ''' <param name="dataTable">DataTable to be converted</param>
    ''' <returns></returns>
    Public Function ConvertDataTableToList(dataTable As System.Data.DataTable) As IEnumerable
        ' Each row becomes a list of its raw cell values in column order. Column names are not
        ' carried over, and an empty table gives an empty list.
        Dim rows As New List(Of Object)()
        For i As Integer = 0 To dataTable.Rows.Count - 1
            Dim row As New List(Of Object)()
            For j As Integer = 0 To dataTable.Columns.Count - 1
                row.Add(dataTable.Rows(i)(j))
            Next
            rows.Add(row)
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Converts List(Of List(Of Object)) to DataTable
    ''' </summary>
    ''' <param name="Data">Data to be converted</param>
    ''' <returns></returns>
    Public Function ConvertListToDataTable(Data As IEnumerable, Optional HeadersIncluded As Boolean = False)
        Dim rows = Data?.Cast(Of Object)()
        ' Nothing or an empty sequence returns Nothing rather than an empty table.
        If rows IsNot Nothing AndAlso rows.Count > 0 Then
            Dim table As New DataTable
            table.TableName = "Table"
            If HeadersIncluded Then
                Dim firstRow As IEnumerable(Of Object) = ParseDataRow(rows(0))
                If firstRow IsNot Nothing AndAlso firstRow.Count > 0 Then
                    For column As Integer = 0 To firstRow.Count - 1
                        ' The first row's cell strings become column names, so they must be
                        ' distinct for the DataColumnCollection to accept them.
                        table.Columns.Add(New DataColumn(CStr(firstRow(column))))
                    Next
                End If
                ' The data starts at index 1 because row 0 was used for the headers.
                For rowIndex As Integer = 1 To rows.Count - 1
                    Dim row As IEnumerable(Of Object) = ParseDataRow(rows(rowIndex))
                    ' Cells are stored as strings, with Nothing turned into "". The column count
                    ' is fixed by the first row, so later rows must not be longer.
                    table.Rows.Add(row.Select(Function(c) If(c Is Nothing, "", c.ToString)).ToArray())
                Next
            Else
                Dim firstRow As IEnumerable(Of Object) = ParseDataRow(rows(0))
                If firstRow IsNot Nothing AndAlso firstRow.Count > 0 Then
                    For column As Integer = 0 To firstRow.Count - 1
                        ' Columns are named "Column 0", "Column 1" and so on. For example,
                        ' {{1,2},{3,4}} gives two columns and two rows, "1","2" and "3","4".
                        table.Columns.Add(New DataColumn("Column " & column))
                    Next
                End If
                For rowIndex As Integer = 0 To rows.Count - 1
                    Dim row As IEnumerable(Of Object) = ParseDataRow(rows(rowIndex))
                    table.Rows.Add(row.Select(Function(c) If(c Is Nothing, "", c.ToString)).ToArray())
                Next
            End If
            Return table
        End If
        Return Nothing
    End Function

    Private Function ParseDataRow(data As Object) As IEnumerable(Of Object)
        If data Is Nothing Then Return Nothing
        Dim t = data.GetType
        ' Strings are enumerable as characters, so they are excluded here to keep a string as a
        ' single cell rather than splitting it up.
        If Not t.Equals(GetType(String)) AndAlso GetType(IEnumerable).IsAssignableFrom(t) Then
            Dim cells = CType(data, IEnumerable).Cast(Of Object)()
            ' Every cell is turned into a string, so {1, Nothing} gives {"1", ""}.
            Return cells.Select(Function(c) If(c Is Nothing, "", c.ToString)).ToArray()
        Else
            ' A scalar value becomes a one-cell row and keeps its original type.
            Return {data}
        End If
    End Function

    ''' <summary>
    ''' Loads the proxy assembly from the given WSDL content
    ''' </summary>
    ''' <param name="AssemblyName">Name of the proxy assembly</param>
    ''' <param name="Code">Generated source code</param>
    ''' <returns></returns>
    Public Function LoadProxyAssemly(AssemblyName As String, Code As String) As Assembly
        ' Empty or Nothing code skips compilation and returns Nothing.
        If Not String.IsNullOrEmpty(Code) Then
            '//Compile
            Dim LibFullPath As String = IO.Path.Combine(IO.Path.GetTempPath, AssemblyName)
            ' The CompilerVersion option selects the .NET 4 VB compiler.
            Dim Provider_Options As New Dictionary(Of String, String) From {
                    {"CompilerVersion", "v4.0"}
                }
            Dim Provider As New VBCodeProvider(Provider_Options)
            ' The compiled code is given references to the core library plus the ServiceModel,
            ' Runtime.Serialization and System.Xml assemblies, so it can use service and XML
            ' serialization types.
            Dim Options = New CompilerParameters({GetType(String).Assembly.Location,
                                                  GetType(ServiceHost).Assembly.Location,
                                                  GetType(XmlObjectSerializer).Assembly.Location,
                                                  GetType(XmlAttribute).Assembly.Location}) With {
                        .GenerateInMemory = True,
                        .GenerateExecutable = False,
                        .OutputAssembly = LibFullPath
                    }
            Dim results = Provider.CompileAssemblyFromSource(Options, Code)
            ' Errors also holds warnings, so only HasErrors aborts the load, and then every
            ' message goes into the exception text.
            If results.Errors.HasErrors Then
                Dim sb = New StringBuilder
                sb.AppendLine("WSDL Assembly compilation failed.")
                For Each compileError As CompilerError In results.Errors
                    sb.AppendLine(compileError.ToString)
                Next
                Throw New Exception(sb.ToString)
            End If
            ' The assembly is returned already loaded, because the options ask for in-memory
            ' generation.
            Return results.CompiledAssembly
        Else
            Return Nothing
        End If
    End Function

End Module
