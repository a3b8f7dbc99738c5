Imports System.IO
Imports System.IO.Compression
Imports System.IO.Pipes
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports SOLDEREX.RPA.LIB.SCHEMAS
Imports Xunit

''' <summary>
''' Tests the schemas library one area at a time: its logger through the example program, the
''' remote-execution client against pipe servers the test hosts itself, the method-editor port
''' commands, the type and reflection helpers, the list and table conversions, the DPAPI helpers,
''' the XML file helpers and the Orchestrator singleton. The pipe tests rely on HostHelper creating
''' its server before the client connects, and the logger tests restore or delete whatever they
''' leave in the shared logs directory.
''' </summary>
Public Class SchemasTests

#Region "S1 logger (through the example, which has an entry assembly)"
    <Fact>
    Public Sub LogsTheLevelsLogSettingsAllowUnderAHeader()
        Dim settings = Path.Combine(Logger.LogsDirectory, Logger.SettingsFileName)
        ' The previous settings text is kept, or Nothing if there was no file, so the Finally
        ' block can put back exactly what was there.
        Dim saved = If(File.Exists(settings), File.ReadAllText(settings), Nothing)
        Try
            WriteLogSettings("Warning")
            Dim text = RunLogExample("schemas").Text
            Assert.StartsWith("<SysInfo>", text)
            For Each level In {"Error", "Exception", "Warning"}
                Assert.Contains($"TYP=""{level}"">schemas entry at {level}</E>", text)
            Next
            Assert.DoesNotContain("schemas entry at Info", text)
            Assert.DoesNotContain("schemas entry at Verbose", text)
        Finally
            If saved Is Nothing Then File.Delete(settings) Else File.WriteAllText(settings, saved)
        End Try
    End Sub

    <Fact>
    Public Sub ArchivesAFilePast25KBAndStartsANewOne()
        ' A unique name means the archive lookup below cannot match an entry left behind by an
        ' earlier run.
        Dim bigName = "_schemas_" & Guid.NewGuid().ToString("N") & ".log"
        Dim big = Path.Combine(Logger.LogsDirectory, bigName)
        File.WriteAllText(big, New String("x"c, 25 * 1024 + 1))
        Dim newFile = RunLogExample("schemas", bigName)
        ' Unlike the COMMON logger, this one removes the oversized file from the logs directory.
        Assert.False(File.Exists(big))
        Assert.StartsWith("<SysInfo>", newFile.Text)
        ' Update mode allows the checked entry to be deleted, so repeated runs do not pile test
        ' files into the archive.
        Using archive = ZipFile.Open(Path.Combine(Logger.LogsDirectory, "ERR_ARCHIVE.zip"), ZipArchiveMode.Update)
            Dim entry = archive.Entries.Single(Function(e) e.FullName = bigName)
            Assert.Equal(25 * 1024 + 1, entry.Length)
            entry.Delete()
        End Using
    End Sub
#End Region

#Region "S3 remote-execution client"
    ''' <summary>
    ''' Hosts the pipe of a remote-execution helper for a number of calls and returns the requests. Each gets
    ''' a reply, but under Mono the client has hung up by then: WaitForPipeDrain, which it calls after
    ''' writing, is not supported there, so CallService gives Nothing and only the request half runs.
    ''' </summary>
    Private Shared Function HostHelper(postfix As String, calls As Integer) As Task(Of List(Of RemoteMethodInfo))
        ' The server is created before Task.Run, so the pipe already exists when HostHelper
        ' returns and the client can connect at once.
        Dim server As New NamedPipeServerStream("Global\PIPE_REMOTE_EXEC_" & postfix, PipeDirection.InOut, 1)
        Return Task.Run(Function()
                            Dim received As New List(Of RemoteMethodInfo)
                            Dim serializer As New XmlSerializer(GetType(RemoteMethodInfo))
                            ' Each pass serves one connection, and the Disconnect at its end lets
                            ' the same server instance accept the next one.
                            For i = 1 To calls
                                server.WaitForConnection()
                                Dim reader As New StreamReader(server), text = ""
                                ' The serialized request spans several lines, so the trimmed lines
                                ' are joined until the closing root tag arrives.
                                Do : text &= reader.ReadLine().Trim() : Loop Until text.Contains("</RemoteMethodInfo>")
                                ' Any NUL character fails the test, so the client must send only
                                ' the XML text.
                                Assert.DoesNotContain(vbNullChar, text)
                                ' A leading byte-order mark is cut off before deserializing.
                                received.Add(CType(serializer.Deserialize(New StringReader(text.Trim(ChrW(&HFEFF)))), RemoteMethodInfo))
                                ' The reply write can fail once the client has gone, and
                                ' swallowing that error still lets the collected requests be
                                ' returned.
                                Try
                                    Dim writer As New StreamWriter(server) With {.AutoFlush = True}
                                    serializer.Serialize(writer, New RemoteMethodInfo With {.ReturnParam = New RemoteMethodParamInfo With {.Value = True}})
                                    writer.WriteLine()
                                Catch ex As Exception
                                End Try
                                server.Disconnect()
                            Next
                            server.Dispose()
                            Return received
                        End Function)
    End Function

    <Fact>
    Public Sub PingIsFalseWhenNoHelperListens()
        ' A fresh random postfix names a pipe that no server hosts.
        RemoteMethodInvokeClient.Current.SetServiceNamePostfix(Guid.NewGuid().ToString("N"))
        Assert.False(RemoteMethodInvokeClient.Current.Ping())
    End Sub

    <Fact>
    Public Sub CallSendsTheRequestToTheHelperOfThePostfix()
        Dim postfix = Guid.NewGuid().ToString("N")
        ' The helper is started before the postfix is set and the call made, so the server is
        ' already listening.
        Dim helper = HostHelper(postfix, 1)
        RemoteMethodInvokeClient.Current.SetServiceNamePostfix(postfix)
        RemoteMethodInvokeClient.Current.CallService(New RemoteMethodInfo With {.MethodName = "Add", .ObjectId = "o1", .InputParams = New List(Of RemoteMethodParamInfo) From {
            New RemoteMethodParamInfo With {.Name = "a", .Value = 2}, New RemoteMethodParamInfo With {.Name = "b", .Value = "x"}}})
        ' The 10-second limit makes a client that never connects fail the test rather than hang
        ' it.
        Assert.True(helper.Wait(10000))
        Dim request = helper.Result.Single()
        Assert.Equal(("Add", "o1"), (request.MethodName, request.ObjectId))
        Assert.Equal({"a=2", "b=x"}, request.InputParams.Select(Function(p) p.Name & "=" & p.Value.ToString()))
        ' The 2 arrives as an Integer, not as text, so the request keeps each value's type.
        Assert.IsType(Of Integer)(request.InputParams(0).Value)
    End Sub

    <Fact>
    Public Sub ClearsTheContextOfTheHelperOfEachPlatform()
        ' The helper pipes are named after the session and platform, so session 1 gives the
        ' postfixes 1_x86 and 1_x64.
        Dim session = Process.GetCurrentProcess().SessionId
        Dim helpers = {HostHelper($"{session}_x86", 1), HostHelper($"{session}_x64", 1)}
        ' No postfix is set first; the call reaches both platform helpers and returns True, and
        ' each helper receives one CLEAREXECUTIONCONTEXT request.
        Assert.True(RemoteMethodInvokeClient.Current.ClearAllContextsForSession())
        Assert.True(Task.WaitAll(helpers, 10000))
        For Each helper In helpers
            Assert.Equal("CLEAREXECUTIONCONTEXT", helper.Result.Single().MethodName)
        Next
    End Sub
#End Region

#Region "S4 method-editor ports"
    <Fact>
    Public Sub PortCommandsAddAndRemovePorts()
        Dim node As New MethodEditorDataTypeBaseClass
        Assert.True(node.CmdAddInputPort.CanExecute(Nothing))
        node.CmdAddInputPort.Execute("in1")
        ' An output port added with Nothing gets the default name "Name".
        node.CmdAddOutputPort.Execute(Nothing)
        node.CmdAddControlOutPort.Execute("done")
        ' An input port added with only a name has the type Object.
        Assert.Equal(("in1", GetType(Object)), (node.InputPorts.Single().Name, node.InputPorts.Single().Type.ToDotNetType()))
        Assert.Equal("Name", node.OutputPorts.Single().Name)
        Assert.Equal("done", node.ControlOutPorts.Single().Name)
        node.CmdDeleteInputPort.Execute(node.InputPorts(0))
        ' The delete commands take the port object itself, not its name.
        node.CmdDeleteControlOutputPort.Execute(node.ControlOutPorts(0))
        Assert.Empty(node.InputPorts)
        Assert.Empty(node.ControlOutPorts)
    End Sub
#End Region

#Region "S5 type and reflection helpers"
    <Fact>
    Public Sub TypeInfoTurnsBackIntoTheType()
        Dim xType = GetType(Integer).ToXType()
        Assert.Equal(("Int32", "System.Int32", GetType(Integer).Assembly.FullName), (xType.Name, xType.FullName, xType.Assembly))
        Assert.Equal(GetType(Integer), xType.ToDotNetType())
        ' A by-ref type such as String& is recorded as its element type.
        Assert.Equal(("String", "System.String"), (GetType(String).MakeByRefType().ToXType().Name, GetType(String).MakeByRefType().ToXType().FullName))
        ' An unknown type in an assembly that loads falls back to Object, while an assembly that
        ' cannot be loaded gives Nothing.
        Assert.Equal(GetType(Object), New xTypeInfo With {.Name = "X", .FullName = "No.Such.Type", .Assembly = xType.Assembly}.ToDotNetType())
        Assert.Null(New xTypeInfo With {.Name = "X", .FullName = "X", .Assembly = "No.Such.Assembly, Version=1.0.0.0"}.ToDotNetType())
    End Sub

    ''' <summary>
    ''' Overloaded is declared twice, so HasMethod is tried on a name that matches more than one
    ''' method.
    ''' </summary>
    Public Class Sample
        Public Property Name As String
        Public Property Count As Integer
        Public Property Mode As LogMsgType
        Public Sub Overloaded()
        End Sub
        Public Sub Overloaded(x As Integer)
        End Sub
    End Class

    ''' <summary>
    ''' Count is a String here but an Integer in Sample, which lets the test check that MapObjects
    ''' leaves a property alone when the types differ.
    ''' </summary>
    Public Class OtherSample
        Public Property Name As String
        Public Property Count As String
        Public Property Mode As SOLDEREX.COMMON.LOG.LogMsgType
    End Class

    <Fact>
    Public Sub ReflectionHelperFindsTypesAndReadsWritesAndMapsProperties()
        ' The duplicate xTypeInfo comes back once, and String, AutxSharedObject and
        ' DefaultBaseClass itself are left out.
        Dim derived = ReflectionHelper.FindDerivedTypes({GetType(xTypeInfo), GetType(AutxSharedObject), GetType(DefaultBaseClass), GetType(String), GetType(MethodEditorDataTypeParam), GetType(xTypeInfo)}, GetType(DefaultBaseClass), GetType(xTypeInfo))
        Assert.Equal({GetType(xTypeInfo), GetType(MethodEditorDataTypeParam)}, derived)

        Dim sample As New Sample
        ' Property names are matched without regard to case, and an unknown name reads as Nothing
        ' instead of throwing.
        ReflectionHelper.SetPropertyValue(sample, "NAME", "a")
        Assert.Equal("a", ReflectionHelper.GetPropertyValue(sample, "name"))
        Assert.Null(ReflectionHelper.GetPropertyValue(sample, "missing"))

        Dim target As New OtherSample With {.Count = "kept"}
        ReflectionHelper.MapObjects(New Sample With {.Name = "b", .Count = 7}, target)
        Assert.Equal(("b", "kept"), (target.Name, target.Count))
    End Sub

    <Fact>
    Public Sub ObjectExtensionsRoundTripAnObject()
        Dim source As New Sample With {.Name = "n", .Count = 3, .Mode = LogMsgType.Warning}
        Dim properties = source.Serialize().ToList()
        ' Properties come out in declaration order, with the enum written by name and the number
        ' as text.
        Assert.Equal({"Name=n", "Count=3", "Mode=Warning"}, properties.Select(Function(p) p.Name & "=" & p.Value))
        Dim copy = CType(New Sample().DeSerialize(properties), Sample)
        Assert.Equal(("n", 3, LogMsgType.Warning), (copy.Name, copy.Count, copy.Mode))

        Dim table As New DataTable("t")
        table.Columns.Add("c")
        table.Rows.Add("v")
        ' A DataTable survives the round trip through its string form.
        Dim restored = CType(table.ObjectToString().StringToObject(), DataTable)
        Assert.Equal("v", restored.Rows(0)("c"))
        Assert.Equal("", ObjectExtensions.ObjectToString(Nothing))

        ' An overloaded name still counts as present.
        Assert.True(source.HasMethod("Overloaded"))
        Assert.False(source.HasMethod("Missing"))
        Assert.True(source.HasProperty("Count"))
        Assert.False(source.HasProperty("Missing"))
    End Sub

    <Fact>
    Public Sub DynamicTypeIgnoresTheCaseOfNames()
        Dim bag As Object = New DynamicType()
        bag.Name = "a"
        ' Names ignore case, so NAME overwrites Name, the bag keeps a single member, and reading a
        ' member never set throws.
        bag.NAME = "b"
        Assert.Equal("b", bag.name)
        Assert.Equal(1, CType(bag, DynamicType).Count)
        Assert.ThrowsAny(Of Exception)(Function() bag.Unset)
    End Sub
#End Region

#Region "S6 utilities"
    <Fact>
    Public Sub ListsAndDataTablesConvertBothWays()
        Dim rows As New List(Of Object) From {New Object() {"A", "B"}, New Object() {1, Nothing}}
        ' With headers on, the first row supplies the column names and the remaining values become
        ' strings, with Nothing turned into "".
        Dim withHeaders As DataTable = ConvertListToDataTable(rows, True)
        Assert.Equal({"A", "B"}, withHeaders.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({"1", ""}, withHeaders.Rows.Cast(Of DataRow).Single().ItemArray)

        Dim plain As DataTable = ConvertListToDataTable(rows)
        ' With headers off, every row is data and the columns are named "Column 0", "Column 1" and
        ' so on.
        Assert.Equal({"Column 0", "Column 1"}, plain.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' Each row comes back as a List(Of Object) holding the strings stored in the table.
        Dim back = ConvertDataTableToList(plain).Cast(Of List(Of Object)).ToList()
        Assert.Equal({"A", "B"}, back(0))
        Assert.Equal({"1", ""}, back(1))

        ' An empty list gives Nothing rather than an empty table.
        Assert.Null(ConvertListToDataTable(New List(Of Object)))
        ' An ArrayList of Integer arrays is also accepted, and the numbers are stored as text.
        Dim numbers As DataTable = ConvertListToDataTable(New ArrayList From {New Integer() {1, 2}})
        Assert.Equal({"1", "2"}, numbers.Rows(0).ItemArray)
    End Sub
#End Region

#Region "S7 DPAPI helpers"
    <Fact>
    Public Sub ProtectedTextComesBackOnlyWithTheSameEntropy()
        Dim secret = Protect("pässwörd", "salt")
        Assert.NotEqual("pässwörd", secret)
        Assert.Equal("pässwörd", Unprotect(secret, "salt"))
        ' The entropy text must match, or unprotecting throws CryptographicException; an empty
        ' entropy and Nothing unprotect alike.
        Assert.Throws(Of CryptographicException)(Function() Unprotect(secret, "other"))
        Assert.Equal("plain", Unprotect(Protect("plain", ""), Nothing))

        Dim file = Path.GetTempFileName()
        ' True reports that the file was written, and reading it back needs no entropy argument.
        Assert.True(ProtectDataToFile(file, "in a file"))
        Assert.Equal("in a file", UnprotectDataFromFile(file))
        IO.File.Delete(file)
    End Sub
#End Region

#Region "S8 XML file helpers and Orchestrator settings"
    <Fact>
    Public Sub XmlFilesHoldObjectsUnderTheLogModesComment()
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml")
        ' A missing file gives Nothing rather than an exception.
        Assert.Null(Common.XMLFileToObject(file, GetType(LogSettings)))
        Assert.True(Common.ObjectToXMLFile(New LogSettings With {.LogMode = LogMsgType.Verbose}, GetType(LogSettings), file))
        ' Line breaks are removed so the check holds whatever line endings are used: the log-modes
        ' comment must come straight before the root element.
        Assert.Contains("<!--Available Log Modes - Error,Exception,Warning,Info,Verbose--><LogSettings", IO.File.ReadAllText(file).Replace(vbCr, "").Replace(vbLf, ""))
        Assert.Equal(LogMsgType.Verbose, CType(Common.XMLFileToObject(file, GetType(LogSettings)), LogSettings).LogMode)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub OrchestratorSettingsAreSharedAndNotifyChanges()
        Dim changed As New List(Of String)
        AddHandler Orchestrator.Current.PropertyChanged, Sub(s, e) changed.Add(e.PropertyName)
        Orchestrator.Current.URL = "http://127.0.0.1:1/"
        Orchestrator.Current.AuthToken = New OrchAuthToken With {.access_token = "t"}
        ' Current returns the same instance each time, so a value set through it is seen by every
        ' reader.
        Assert.Same(Orchestrator.Current, Orchestrator.Current)
        Assert.Equal("t", Orchestrator.Current.AuthToken.access_token)
        Assert.Contains("URL", changed)
    End Sub
#End Region
End Class
