Imports System.IO
Imports PWDO_FDT12_CatalogScanner
Imports PWID
Imports PWUtil4
Imports Xunit

''' <summary>
''' The scanner started as the host starts it, on stand-in DTMs, with what the host window
''' received read back.
''' </summary>
Public Class ScanTests

    ''' <summary>
    ''' StubDtm.Full under both CatIds with two device types, a communication DTM, and a ProgID
    ''' with no DTM class.
    ''' </summary>
    Private Shared Function SampleScan() As ScanRun
        ' Three ProgIDs are registered under CATID_DTM: StubDtm.Full, with FDT 1.2.1 and two
        ' device types, is also registered under CATID_DTM_DOTNET.
        Dim scan As New ScanRun
        scan.Register("StubDtm.Full", ScanRun.CATID_DTM & "," & ScanRun.CATID_DTM_DOTNET, ScanRun.Information("major=""1"" minor=""2"" release=""1""",
            ScanRun.DeviceType("LR 80", "Sample Instruments", "classificationId=""level""", ScanRun.Bus(ScanRun.HART, "HART", "required")) &
            ScanRun.DeviceType("LG 10", "Sample Instruments", "", ScanRun.Bus(ScanRun.HART, "HART", "supported"))))
        ' StubDtm.Plain is a communication DTM whose HART bus has no CommunicationTypeEntry.
        scan.Register("StubDtm.Plain", ScanRun.CATID_DTM & "," & ScanRun.CATID_COMMUNICATION, ScanRun.Information("major=""1"" minor=""2""",
            ScanRun.DeviceType("HM 1", "Sample Communication", "", ScanRun.Bus(ScanRun.HART, "HART"))))
        ' StubDtm.Missing has no information document and no stub class behind its ProgID.
        scan.Register("StubDtm.Missing", ScanRun.CATID_DTM)
        Return scan
    End Function

    <Fact>
    Public Sub FullScanSendsEveryDeviceTypeOfEveryDtm()
        Dim scan As ScanRun = SampleScan().Run("1")

        Assert.Equal(0, scan.ExitCode)
        ' PROGRESSMAX:3 counts the ProgIDs under CATID_DTM, and each ProgID gets its index and a
        ' PROGIDDONE even when it yields no node. The second pass, PROGRESSMAX:1, covers
        ' StubDtm.Full as the only DOTNET ProgID and sends no CATNODE, since that run already sent
        ' its nodes.
        Assert.Equal({"PROGRESSMAX:3", "PROGRESSSTATE:0|StubDtm.Full", "CATNODE:", "CATNODE:", "PROGIDDONE:StubDtm.Full",
                      "PROGRESSSTATE:1|StubDtm.Plain", "CATNODE:", "PROGIDDONE:StubDtm.Plain",
                      "PROGRESSSTATE:2|StubDtm.Missing", "PROGIDDONE:StubDtm.Missing",
                      "PROGRESSMAX:1", "PROGRESSSTATE:0|StubDtm.Full", "PROGIDDONE:StubDtm.Full", "SCANDONE:"}, scan.Sequence())

        Dim nodes As List(Of clsCatalogueNode) = scan.Nodes()
        Assert.Equal({"StubDtm.Full|LR 80|LR 80 device|Sample Instruments", "StubDtm.Full|LG 10|LG 10 device|Sample Instruments", "StubDtm.Plain|HM 1|HM 1 device|Sample Communication"},
                     nodes.Select(Function(n) n.ProgId & "|" & n.Name & "|" & n.Description & "|" & n.Vendor))
        ' The version text is built from major 1, minor 2 and release 1, and the DTM version and
        ' date come from DtmInfo, not from the device type's own "1.0".
        Assert.Equal({"1.2.1", "2.1.0", "2026-11-30"}, {nodes(0).SpecVersion, nodes(0).DTMVersion, nodes(0).DTMVersionDate})
        ' The bus category id is upper-cased and put in braces.
        Assert.Equal("{" & ScanRun.HART.ToUpper() & "}", nodes(0).RequiredProtocols.Item(1).Id)
        Assert.Equal("HART", nodes(0).RequiredProtocols.Item(1).Name)
        ' The HART entry of LR 80 is required, so its supported list stays empty.
        Assert.Equal(0, nodes(0).SupportedProtocols.Count)
        ' The full DTM is asked for identification per connection protocol, with its device type.
        Assert.Equal("<DeviceIdentification protocolId=""" & ScanRun.HART.ToUpper() & """ deviceType=""LR 80""/>", nodes(0).GetIdentificationInformation("{" & ScanRun.HART.ToUpper() & "}"))
        ' LG 10 has HART only as a supported protocol, so it has no identification under it.
        Assert.Equal("", nodes(1).GetIdentificationInformation("{" & ScanRun.HART.ToUpper() & "}"))
        ' A bus category without entry is a supported protocol of a communication DTM.
        Assert.Equal("1.2.0 Addendum", nodes(2).SpecVersion)
        ' StubDtm.Plain is registered as a communication DTM, so its HART bus without an entry
        ' lands in the supported list.
        Assert.Equal(0, nodes(2).RequiredProtocols.Count)
        Assert.Equal(1, nodes(2).SupportedProtocols.Count)
    End Sub

    <Fact>
    Public Sub ResumeSkipsTheProgIdsUpToTheLastOne()
        ' The second argument names the last ProgID done: the first pass resumes after
        ' StubDtm.Full but keeps PROGRESSMAX:3 and indices 1 and 2, and the second pass then sends
        ' Full's two nodes, which this run had not sent yet.
        Dim scan As ScanRun = SampleScan().Run("1 StubDtm.Full")

        Assert.Equal(0, scan.ExitCode)
        Assert.Equal({"PROGRESSMAX:3", "PROGRESSSTATE:1|StubDtm.Plain", "CATNODE:", "PROGIDDONE:StubDtm.Plain",
                      "PROGRESSSTATE:2|StubDtm.Missing", "PROGIDDONE:StubDtm.Missing",
                      "PROGRESSMAX:1", "PROGRESSSTATE:0|StubDtm.Full", "CATNODE:", "CATNODE:", "PROGIDDONE:StubDtm.Full", "SCANDONE:"}, scan.Sequence())
    End Sub

    <Fact>
    Public Sub ScanStopsOnceTheHostRefusesAMessage()
        ' With "2" as closeafter, the host window takes two messages; the scanner stops at the
        ' third with a nonzero exit code, and nothing later arrives.
        Dim scan As ScanRun = SampleScan().Run("1", "2")

        Assert.NotEqual(0, scan.ExitCode)
        Assert.Equal({"PROGRESSMAX:3", "PROGRESSSTATE:0|StubDtm.Full"}, scan.Sequence())
    End Sub

    <Fact>
    Public Sub ANodeWhoseDataCannotBeWrittenDoesNotEndTheScan()
        Dim node As clsCatalogueNode = CatalogueNodeTests.BuildNode()
        ' A disposed bitmap makes GetData return "" rather than throw.
        node.DeviceBitmap.Dispose()
        Assert.Equal("", node.GetData())

        ' The process goes on to this test's end.
        Call New clsCreateCatalogueHelper(IntPtr.Zero, "").AddCatalogueNode(node)
    End Sub

    <Fact>
    Public Sub ErrorsReachTheHost()
        Dim scan As New ScanRun
        scan.Register("StubDtm.Plain", ScanRun.CATID_DTM)
        scan.Register("StubDtm.Missing", ScanRun.CATID_DTM)
        ' "/trace" adds TRACE messages. StubDtm.Plain has no information file, so its
        ' OnErrorMessage reaches the host as an ERROR under tag -1, and StubDtm.Missing cannot be
        ' created; still, no node is sent, each ProgID is done, the scan ends with SCANDONE, and
        ' the exit code is 0.
        scan.Run("1 /trace")

        Assert.Equal(0, scan.ExitCode)
        Assert.Empty(scan.Nodes())
        ' The DTM's OnErrorMessage, its line break made CR LF.
        Assert.Contains("ERROR:Tag: -1 Error: Information document not found:" & vbCrLf & Path.Combine(scan.Folder, "StubDtm.Plain.xml"), scan.Messages)
        Assert.Contains(scan.Messages, Function(m) m.StartsWith("TRACE:Info3|IDtmInformation failed!"))
        Assert.Contains(scan.Messages, Function(m) m.StartsWith("TRACE:Info3|DTM creation failed!"))
        Assert.Contains("PROGIDDONE:StubDtm.Missing", scan.Messages)
        Assert.Contains("SCANDONE:", scan.Messages)
    End Sub

    <Fact>
    Public Sub NodesFollowTheInformationRules()
        Dim scan As New ScanRun
        ' The GATEWAY.ICO resource becomes device.ico in the folder, and a 5 by 4 PNG becomes
        ' device.png.
        Using icon As Stream = GetType(clsCatalogueNode).Assembly.GetManifestResourceStream("PWDO_FDT12_CatalogScanner.GATEWAY.ICO"),
              target As Stream = File.Create(Path.Combine(scan.Folder, "device.ico"))
            icon.CopyTo(target)
        End Using
        Using bitmap As New Drawing.Bitmap(5, 4)
            bitmap.Save(Path.Combine(scan.Folder, "device.png"), Drawing.Imaging.ImageFormat.Png)
        End Using
        ' PWFDT.INI gives {BUS-B} a protocol name and patches StubDtm.Plain into a communication
        ' DTM.
        File.WriteAllText(Path.Combine(scan.Folder, "PWFDT.INI"), "[PROTOCOLLNAMES]" & vbLf & "{BUS-B}=Bus B" & vbLf & "[CATEGORYPATCH]" & vbLf & "StubDtm.Plain=COMMUNICATION" & vbLf)
        ' Five documents of five classifications, with "brochure" among them; only the first
        ' carries a file, an exe with parameters, a URL and a language.
        Dim documents As String = "<fdt:DtmDocuments>" &
            "<fdt:DtmDocument label=""Help"" help=""H"" documentLanguageId=""1031"" documentClassification=""help""><fdt:DocumentFile file=""help.chm""/><fdt:DocumentExe file=""viewer.exe"" parameters=""/h""/><fdt:DocumentUrl url=""http://localhost/help""/></fdt:DtmDocument>" &
            "<fdt:DtmDocument label=""Order"" documentClassification=""orderingInformation""/>" &
            "<fdt:DtmDocument label=""Data"" documentClassification=""technicalDocumentation""/>" &
            "<fdt:DtmDocument label=""Misc"" documentClassification=""miscellaneous""/>" &
            "<fdt:DtmDocument label=""Other"" documentClassification=""brochure""/></fdt:DtmDocuments>"
        ' One current format, two supported formats of full and of partial support, and two
        ' classification ids under the FDT domain.
        Dim formats As String = "<fdt:DataSetFormats><fdt:Current dataSetID=""DS-3"" description=""Now""/>" &
            "<fdt:Supported dataSetID=""DS-2"" description=""Full"" levelOfSupport=""full""/><fdt:Supported dataSetID=""DS-1"" description=""Part"" levelOfSupport=""partial""/></fdt:DataSetFormats>" &
            "<fdt:ClassificationIds classificationDomainId=""FDT""><fdt:ClassificationId classificationId=""pressure""/><fdt:ClassificationId classificationId=""level""/></fdt:ClassificationIds>"
        ' FDT 1.1.3, and device types whose buses are required, supported, of an empty type,
        ' without an entry, and missing.
        scan.Register("StubDtm.Full", ScanRun.CATID_DTM, ScanRun.Information("major=""1"" minor=""1"" release=""3""",
            ScanRun.DeviceType("Required", "42", "", ScanRun.Bus("bus-a", "Bus A", "required") & documents & formats) &
            ScanRun.DeviceType("Supported", " ", "classificationId=""flow""", ScanRun.Bus("bus-b", "", "supported")) &
            ScanRun.DeviceType("Both", "Acme", "", ScanRun.Bus("bus-c", "", "")) &
            ScanRun.DeviceType("Unspecified", "Acme", "", ScanRun.Bus("bus-a", "Bus A") &
                "<fdt:DeviceIcon deviceGraphicState=""device"" path=""file://device.ico""/><fdt:DeviceBitmap path=""device.png""/>") &
            ScanRun.DeviceType("No bus", "Acme")))
        ' An FDTVersion element with no attributes.
        scan.Register("StubDtm.Plain", ScanRun.CATID_DTM, ScanRun.Information("", ScanRun.DeviceType("Patched", "Acme", "", ScanRun.Bus("bus-a", "Bus A"))))
        scan.Run("1")

        Dim nodes As List(Of clsCatalogueNode) = scan.Nodes()
        Dim protocols = Function(col As IPACTwareProtocolCollection) String.Join(",", Enumerable.Range(1, col.Count).Select(Function(i) col.Item(i).Id & "=" & col.Item(i).Name))
        ' Traced: required and supported entries fill their own lists; an entry whose type is ""
        ' fills both lists, with the id as its name; a missing entry counts as required, except on
        ' the patched communication DTM, where it counts as supported. An empty busCategoryName
        ' falls back to PWFDT.INI ("Bus B").
        Assert.Equal({"Required|{BUS-A}=Bus A|", "Supported||{BUS-B}=Bus B", "Both|{BUS-C}={BUS-C}|{BUS-C}={BUS-C}", "Unspecified|{BUS-A}=Bus A|", "No bus||", "Patched||{BUS-A}=Bus A"},
                     nodes.Select(Function(n) n.Name & "|" & protocols(n.RequiredProtocols) & "|" & protocols(n.SupportedProtocols)))
        ' The vendor "42" becomes "<42>", a blank vendor becomes the text shown, and "Acme" stays
        ' as it is.
        Assert.Equal({"<42>", "<UNKONWN VENDOR>", "Acme"}, nodes.Take(3).Select(Function(n) n.Vendor))
        ' Group holds the classification domain "FDT" for the first device type and the device
        ' type's classificationId "flow" for the second.
        Assert.Equal({"FDT", "flow"}, nodes.Take(2).Select(Function(n) Stored(n, "Group")))

        ' Default icons: DEVICE for a connection protocol, COMMUNICATION for a communication
        ' protocol, GATEWAY for both, none without protocols; a DeviceIcon file comes first.
        Dim size = Function(name As String) New Drawing.Icon(GetType(clsCatalogueNode), name).Width
        Assert.Equal({size("DEVICE.ICO"), size("COMMUNICATION.ICO"), size("GATEWAY.ICO"), size("GATEWAY.ICO")}, nodes.Take(4).Select(Function(n) n.Icon.Width))
        Assert.Null(nodes(4).Icon)
        Assert.Equal("file://device.ico", Stored(nodes(3), "IconPath"))
        ' The relative bitmap path is found in the scan folder; a device type without a
        ' DeviceBitmap has none.
        Assert.Equal(New Drawing.Size(5, 4), nodes(3).DeviceBitmap.Size)
        Assert.Null(nodes(0).DeviceBitmap)

        Dim docs As IPACTwareDocumentCollection = nodes(0).Documents
        ' "brochure" has no matching member and, like "miscellaneous", becomes Miscellaneous; the
        ' names compared are the enum members as they stand.
        Assert.Equal({"Help", "OrderingInfomration", "TechnicalData", "Miscellaneous", "Miscellaneous"},
                     Enumerable.Range(1, docs.Count).Select(Function(i) docs.Item(i).Classification.ToString()))
        Assert.Equal({"H", "help.chm", "viewer.exe", "/h", "http://localhost/help"}, {docs.Item(1).Help, docs.Item(1).File, docs.Item(1).Exe, docs.Item(1).ExeParameter, docs.Item(1).Url})
        Assert.Equal(1031L, docs.Item(1).LanguageId)
        ' A document without documentLanguageId gets 0.
        Assert.Equal(0L, docs.Item(2).LanguageId)

        Assert.Equal("DS-3", nodes(0).CurrentDatasetFormat.id)
        ' The current format counts as fully supported; levelOfSupport "full" gives True and
        ' "partial" gives False.
        Assert.True(nodes(0).CurrentDatasetFormat.FullySupported)
        Assert.Equal({"DS-2=True", "DS-1=False"}, Enumerable.Range(1, 2).Select(Function(i) nodes(0).DataSetFormats.Item(i).id & "=" & nodes(0).DataSetFormats.Item(i).FullySupported))
        Assert.Equal("FDT", nodes(0).ClassificationDomain)
        Assert.Equal({"pressure", "level"}, {nodes(0).Classifications.Item(1).Classification, nodes(0).Classifications.Item(2).Classification})
        ' A device type without DataSetFormats has no current format.
        Assert.Null(nodes(1).CurrentDatasetFormat)

        ' Below FDT 1.2, and without any version, the DTM counts as FDT 1.2.0.
        Assert.Equal({"1.2.0", "1.2.0"}, {nodes(0).SpecVersion, nodes(5).SpecVersion})
    End Sub

    ''' <summary>
    ''' A value as the node stored it in its data.
    ''' </summary>
    Private Shared Function Stored(ByVal node As clsCatalogueNode, ByVal key As String) As String
        Dim value As String = ""
        ' Reads the raw value under key from the node's data; GetValue leaves "" when the key is
        ' missing.
        Dim reader As New PWDataReader(New MemoryStream(Text.Encoding.UTF8.GetBytes(node.GetData())), True)
        reader.GetValue(key, value, "")
        Return value
    End Function

    <Fact>
    Public Sub SchemaCopyKeepsNewerTargetsAndOverwritesOlderOnes()
        Dim scan As New ScanRun
        Dim source As String = Path.Combine(scan.Folder, "dtmschemas")
        Dim target As String = Path.Combine(scan.Folder, "Schemas", "{BUS-A}")
        Directory.CreateDirectory(source)
        Directory.CreateDirectory(target)
        ' The copy compares the default of the schemaVersion attribute.
        Dim schema = Function(version As String) "<?xml version=""1.0""?><Schema><AttributeType name=""schemaVersion"" default=""" & version & """/></Schema>"
        ' Traced: "newer.xml" has 3 at the source and 4 at the target, so the target is kept;
        ' "older.xml" has 3 against 2, so the target is overwritten.
        File.WriteAllText(Path.Combine(source, "newer.xml"), schema("3"))
        File.WriteAllText(Path.Combine(target, "newer.xml"), schema("4"))
        File.WriteAllText(Path.Combine(source, "older.xml"), schema("3"))
        File.WriteAllText(Path.Combine(target, "older.xml"), schema("2"))
        ' The schema path sends the source folder's files into Schemas\{BUS-A} under the frame
        ' folder.
        scan.Register("StubDtm.Plain", ScanRun.CATID_DTM, ScanRun.Information("", ScanRun.DeviceType("Device", "Acme", "", ScanRun.Bus("bus-a", "Bus A")),
            "<DtmSchemaPath fdt:busCategory=""{BUS-A}"" fdt:path=""" & source & """/>"))
        scan.Run("1")

        Assert.Equal(schema("4"), File.ReadAllText(Path.Combine(target, "newer.xml")))
        Assert.Equal(schema("3"), File.ReadAllText(Path.Combine(target, "older.xml")))
        ' Mono has no file access control: the copy is made, then setting its rights fails.
        Assert.Contains(scan.Messages, Function(m) m.StartsWith("ERROR:DTM: StubDtm.Plain" & vbCrLf & vbCrLf & "DTM schema update failure ("))
        ' The failed rights step is reported, but the device type still yields its node and the
        ' exit code stays 0.
        Assert.Single(scan.Nodes())
        Assert.Equal(0, scan.ExitCode)
    End Sub

End Class
