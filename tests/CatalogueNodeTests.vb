Imports System.Drawing
Imports System.IO
Imports PWDO_FDT12_CatalogScanner
Imports PWID
Imports PWUtil4
Imports Xunit

''' <summary>
''' The catalogue node as the host uses it: GetData/SetData, persistent data, sinks and lookups.
''' </summary>
Public Class CatalogueNodeTests

    ''' <summary>
    ''' Counts each OnChange and records the value of each OnVisible, so a test can see which sinks
    ''' a node told, how often, and with what visibility.
    ''' </summary>
    Private Class Sink
        Inherits clsPWBase
        Implements IPACTwareCatalogueNodeEvents

        Public Changes As Integer
        Public Visibles As New List(Of Boolean)

        Public Sub OnChange(ByVal node As IPACTwareCatalogueNode) Implements IPACTwareCatalogueNodeEvents.OnChange
            Changes += 1
        End Sub

        Public Sub OnVisible(ByVal node As IPACTwareCatalogueNode, ByVal visible As Boolean) Implements IPACTwareCatalogueNodeEvents.OnVisible
            Visibles.Add(visible)
        End Sub
    End Class

    ''' <summary>
    ''' Round-trips a node through GetData into a fresh node's SetData, as the host reloads one; the
    ''' tests assert on this copy, so a field that GetData drops or SetData misreads fails there.
    ''' </summary>
    Private Shared Function Rebuild(ByVal node As IPACTwarePersistentData) As clsCatalogueNode
        Dim copy As New clsCatalogueNode
        copy.SetData(node.GetData())
        Return copy
    End Function

    ''' <summary>
    ''' Every argument gets a value that can be told apart: two supported protocols in a fixed
    ''' order, dataset formats of full and partial support, and one document, variant,
    ''' classification and identification; FDT_1_2_1 is the default so SpecVersion reads "1.2.1".
    ''' </summary>
    Friend Shared Function BuildNode(Optional ByVal fdtversion As FDT_VERSION = FDT_VERSION.FDT_1_2_1) As clsCatalogueNode
        Dim required As New clsProtocolCollection
        required.Add(New clsProtocol("{HART}", "HART"))
        Dim supported As New clsProtocolCollection
        supported.Add(New clsProtocol("{PROFIBUS}", "Profibus"))
        supported.Add(New clsProtocol("{HART}", "HART"))
        Dim documents As New clsDocumentCollection
        documents.Add(New clsDocument(PACTwareEnumDocumentClassification.TechnicalData, "viewer", "-p 2", "manual.pdf", "Manual help", "Manual", 1033, "http://localhost/manual"))
        Dim variants As New clsDeviceVariantCollection
        variants.Add(New clsDeviceVariant("LR 80 Ex", "Ex housing", "LR80-EX"))
        Dim formats As New clsDatasetFormatCollection
        formats.Add(New clsDatasetFormat(True, "DS-1", "First"))
        formats.Add(New clsDatasetFormat(False, "DS-0", "Oldest"))
        Dim classifications As New clsClassificationCollection
        classifications.Add(New clsClassification("level"))
        Dim identifications As New clsCollection
        ' The identification is keyed by its protocol id, which GetIdentificationInformation later
        ' looks up; no entry is made for {PROFIBUS}.
        identifications.Add(New clsDeviceIdentification("{HART}", "<Ident/>"), "{HART}")
        Dim bitmap As New Bitmap(3, 2)

        ' The asserts in GetDataAndSetDataCarryEveryField show which property each positional
        ' argument reaches, for example "<FDT/>" as FullDTMInformation, "<DeviceType/>" as
        ' DeviceTypeid and "FDT" as ClassificationDomain.
        Dim node As New clsCatalogueNode("Vendor.Dtm", "LR 80", "Radar level", "Sample Instruments", "level", New Icon(GetType(clsCatalogueNode), "DEVICE.ICO"), supported, required, fdtversion, True, "<FDT/>", "<DeviceType/>", documents, variants, bitmap, New clsDatasetFormat(True, "DS-2", "Current"), formats, classifications, "FDT", "", identifications, "c:\icons\lr80.ico", "2.1.0", "2026-11-30")
        ' The text holds ';', '=' and a CR LF, so a round trip that splits on a separator or on a
        ' line break loses part of it.
        node.SetPersistentData(New clsPWBase("frame"), "frame data;with=separators" & vbCrLf & "and a line break")
        Return node
    End Function

    <Fact>
    Public Sub GetDataAndSetDataCarryEveryField()
        Dim node As clsCatalogueNode = BuildNode()
        Dim copy As clsCatalogueNode = Rebuild(node)

        Assert.Equal("Vendor.Dtm", copy.ProgId)
        Assert.Equal("LR 80", copy.Name)
        Assert.Equal("Radar level", copy.Description)
        Assert.Equal("Sample Instruments", copy.Vendor)
        Assert.Equal("<DeviceType/>", copy.DeviceTypeid)
        Assert.Equal("<FDT/>", copy.FullDTMInformation)
        Assert.Equal("c:\icons\lr80.ico", copy.IconPath)
        Assert.True(copy.UploadDownloadFlag)
        Assert.True(copy.Visible)
        ' The icon is the embedded DEVICE.ICO resource; after the round trip only its width, 16,
        ' is compared.
        Assert.Equal(16, copy.Icon.Width)
        Assert.Equal(New Size(3, 2), copy.DeviceBitmap.Size)
        Assert.Equal("1.2.1", copy.SpecVersion)
        Assert.Equal("2.1.0", copy.DTMVersion)
        Assert.Equal("2026-11-30", copy.DTMVersionDate)

        Assert.Equal(1, copy.RequiredProtocols.Count)
        ' The node's collections are indexed from 1, and the supported protocols keep the order in
        ' which they were added.
        Assert.Equal("{HART}", copy.RequiredProtocols.Item(1).Id)
        Assert.Equal({"{PROFIBUS}|Profibus", "{HART}|HART"}, {copy.SupportedProtocols.Item(1).Id & "|" & copy.SupportedProtocols.Item(1).Name, copy.SupportedProtocols.Item(2).Id & "|" & copy.SupportedProtocols.Item(2).Name})

        Dim document As IPACTwareDocument = copy.Documents.Item(1)
        Assert.Equal(1, copy.Documents.Count)
        Assert.Equal(PACTwareEnumDocumentClassification.TechnicalData, document.Classification)
        Assert.Equal({"viewer", "-p 2", "manual.pdf", "Manual help", "Manual", "http://localhost/manual"}, {document.Exe, document.ExeParameter, document.File, document.Help, document.Label, document.Url})
        Assert.Equal(1033L, document.LanguageId)

        Dim devicevariant As IPACTwareDeviceVariant = copy.DeviceVariants.Item(1)
        Assert.Equal({"LR 80 Ex", "Ex housing", "LR80-EX"}, {devicevariant.Name, devicevariant.Info, devicevariant.OrderCode})

        Assert.Equal({"DS-2", "Current"}, {copy.CurrentDatasetFormat.id, copy.CurrentDatasetFormat.Description})
        Assert.True(copy.CurrentDatasetFormat.FullySupported)
        Assert.Equal(2, copy.DataSetFormats.Count)
        Assert.Equal({"DS-1", "First"}, {copy.DataSetFormats.Item(1).id, copy.DataSetFormats.Item(1).Description})
        Assert.True(copy.DataSetFormats.Item(1).FullySupported)
        Assert.False(copy.DataSetFormats.Item(2).FullySupported)

        Assert.Equal("FDT", copy.ClassificationDomain)
        Assert.Equal("level", copy.Classifications.Item(1).Classification)
        Assert.Equal("<Ident/>", copy.GetIdentificationInformation("{HART}"))
        Assert.Equal("frame data;with=separators" & vbCrLf & "and a line break", copy.GetPersistentData(New clsPWBase("frame")))
        ' A node just filled by SetData counts as unchanged, although the original stayed Changed
        ' until its own GetData.
        Assert.False(copy.Changed)
    End Sub

    ''' <summary>
    ''' Version 1 data holds the FDT version as text: "1.1" becomes "1.2.0", while "1.2" and a
    ''' missing value both become "1.2.0 Addendum".
    ''' </summary>
    <Theory>
    <InlineData("1.1", "1.2.0")>
    <InlineData("1.2", "1.2.0 Addendum")>
    <InlineData(Nothing, "1.2.0 Addendum")>
    Public Sub Version1DataHoldsTheFdtVersionAsText(ByVal stored As String, ByVal expected As String)
        Dim stream As New MemoryStream
        ' Writes only the fields a version 1 record needs for this test: the header names
        ' CATALOGUENODE at version 1, and there is one document label with no classification.
        Dim writer As New PWDataWriter(stream, "CATALOGUENODE", "1")
        writer.AddData("Version", "1")
        writer.AddData("Classname", "Old.Dtm")
        writer.AddData("DocumentLabel1", "Manual")
        If stored IsNot Nothing Then writer.AddData("FDTVersion", stored)
        writer.Close()

        Dim node As New clsCatalogueNode
        node.SetData(System.Text.Encoding.UTF8.GetString(stream.ToArray()))

        Assert.Equal(expected, node.SpecVersion)
        Assert.Equal("Old.Dtm", node.ProgId)
        ' No vendor was written, so the node reports "<UNKNOWN>".
        Assert.Equal("<UNKNOWN>", node.Vendor)
        ' A document without a classification is read as Miscellaneous.
        Assert.Equal(PACTwareEnumDocumentClassification.Miscellaneous, node.Documents.Item(1).Classification)
    End Sub

    <Fact>
    Public Sub ANewNodeCanBeSavedBeforeItIsLoaded()
        ' The node was never given data through SetData or the constructor, yet it can still take
        ' persistent data and write it out.
        Dim node As New clsCatalogueNode
        node.SetPersistentData(New clsPWBase("frame"), "data")

        Assert.Equal("data", Rebuild(node).GetPersistentData(New clsPWBase("frame")))
    End Sub

    ''' <summary>
    ''' A later value under the same descriptor replaces the earlier one. Each lookup uses a new
    ''' clsPWBase of the same name, so descriptors are not matched by instance, and an unknown
    ''' descriptor gives "".
    ''' </summary>
    <Fact>
    Public Sub PersistentDataIsKeptPerDescriptor()
        Dim node As clsCatalogueNode = BuildNode()
        node.SetPersistentData(New clsPWBase("project"), "first")
        node.SetPersistentData(New clsPWBase("project"), "second")

        Dim copy As clsCatalogueNode = Rebuild(node)

        Assert.Equal("second", copy.GetPersistentData(New clsPWBase("project")))
        Assert.StartsWith("frame data", copy.GetPersistentData(New clsPWBase("frame")))
        Assert.Equal("", copy.GetPersistentData(New clsPWBase("unknown")))
    End Sub

    ''' <summary>
    ''' AddEventSink returns True again for a sink already added, yet first counts 2 changes and not
    ''' 4, so it is told once per change. Setting Visible to False causes one OnChange and one
    ''' OnVisible(False), and SetPersistentData causes one more OnChange.
    ''' </summary>
    <Fact>
    Public Sub SinksAreToldOfChanges()
        Dim node As New clsCatalogueNode
        Dim first As New Sink
        Dim second As New Sink
        Assert.True(node.AddEventSink(first))
        Assert.True(node.AddEventSink(first))
        Assert.True(node.AddEventSink(second))

        node.Visible = False
        node.SetPersistentData(New clsPWBase("frame"), "data")

        Assert.Equal(2, first.Changes)
        Assert.Equal({False}, first.Visibles)
        Assert.Equal(2, second.Changes)
        ' The first removal returns True and the second returns False; after removal, the Visible
        ' change reaches first only, which rises to 3 while second stays at 2.
        Assert.True(node.RemoveEventSink(second))
        Assert.False(node.RemoveEventSink(second))
        node.Visible = True
        Assert.Equal(2, second.Changes)
        Assert.Equal(3, first.Changes)
    End Sub

    <Fact>
    Public Sub ChangedIsSetByAChangeAndClearedByGetData()
        ' A node just built reports Changed and GetData clears it; setting Visible to True, the
        ' value it already has, still sets Changed again, as does SetPersistentData.
        Dim node As clsCatalogueNode = BuildNode()
        Assert.True(node.Changed)
        node.GetData()
        Assert.False(node.Changed)
        node.Visible = True
        Assert.True(node.Changed)
        node.GetData()
        node.SetPersistentData(New clsPWBase("frame"), "data")
        Assert.True(node.Changed)
    End Sub

    <Fact>
    Public Sub IdentificationIsLookedUpByProtocol()
        ' Only {HART} has an identification, so any other protocol id gives "".
        Dim node As clsCatalogueNode = BuildNode()
        Assert.Equal("<Ident/>", node.GetIdentificationInformation("{HART}"))
        Assert.Equal("", node.GetIdentificationInformation("{PROFIBUS}"))
    End Sub

    ''' <summary>
    ''' The enum values 0, 1 and 2 have names; a value outside the enum, 7, comes back as its
    ''' number.
    ''' </summary>
    <Theory>
    <InlineData(0, "1.2.0")>
    <InlineData(1, "1.2.0 Addendum")>
    <InlineData(2, "1.2.1")>
    <InlineData(7, "7")>
    Public Sub SpecVersionNamesTheFdtVersion(ByVal version As Integer, ByVal expected As String)
        Assert.Equal(expected, Rebuild(BuildNode(CType(version, FDT_VERSION))).SpecVersion)
    End Sub

    <Fact>
    Public Sub OnlyAboutHasAUserInterface()
        Dim node As New clsCatalogueNode
        ' About gives "ctrlAbout"; another type, here 5, gives "".
        Assert.Equal("ctrlAbout", node.GetUserInterfaceProgId(PACTwareEnumUserinterfaceType.About, ""))
        Assert.Equal("", node.GetUserInterfaceProgId(CType(5, PACTwareEnumUserinterfaceType), ""))
    End Sub

End Class
