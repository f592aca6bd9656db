' Builds a device catalogue by scanning the ProgIDs registered under two DTM category ids. Each
' DTM is instantiated and given its environment, and its information XML is turned into one
' catalogue node per described device type, handed to a helper object. CreateCatalogue drives the
' scan and can resume after the ProgID passed to the constructor. AddDtmInformation parses one
' DTM's document and calls CopyXmlSchemas for each schema directory it names; CopyXmlSchemas uses
' GetSchemaVersion and GetXslVersion to decide which files replace existing copies. The helper is
' stored in m_Helper only while CreateCatalogue runs, and each DTM is released before the next one
' is loaded.
Imports System.Xml

Imports Jigfdt.Fdt100
Imports PACTwareHelper
Imports PWUtil4

Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal

''' <summary>
''' One instance holds the resume ProgID and a schema failure flag for its whole life, so a second
''' CreateCatalogue call on the same object skips schema copying if an earlier directory creation
''' failed.
''' </summary>
Class clsCreateCatalogueIntern
    Inherits clsPWBase
    Const CMAXIMAGE As Integer = 6

    Const DESC_ROOT As Integer = 1
    Const DESC_FAMILY As Integer = 2
    Const DESC_FAMILY_DESC As Integer = 3
    Const DESC_GROUP As Integer = 4
    Const DESC_GROUP_DESC As Integer = 5
    Const DESC_INTERFACE As Integer = 6
    Const DESC_GATEWAY As Integer = 7
    Const DESC_MODULE As Integer = 8
    Const DESC_CHANNEL As Integer = 9
    Const DESC_BLOCK As Integer = 10
    Const CROOT As String = "ROOT"
    Const CFAMILY As String = "FAMILY"
    Const CGATEWAY As String = "GATEWAY"
    Const CCLIPBOARD As String = "CLIPBOARD"
    Const CINTERFACE As String = "INTERFACE"
    Const CMODULE As String = "MODULE"
    Const CBLOCK As String = "BLOCK"
    Const CGROUP As String = "GROUP"
    Const CINTERFACE_FAMILY As String = "INTERFACEFAMILY"
    Const E_FAIL As Integer = &H80004005

    ''' <summary>
    ''' Set at the start of CreateCatalogue and cleared at its end. AddDtmInformation and
    ''' CopyXmlSchemas report errors and add nodes through it, so they may only run during a scan.
    ''' </summary>
    Private m_Helper As clsCreateCatalogueHelper = Nothing
    ''' <summary>
    ''' Set only when the destination schema folder cannot be created and never reset. Every later
    ''' CopyXmlSchemas call on this object then blanks its path and copies nothing.
    ''' </summary>
    Private m_SchemaUpdateFailure As Boolean = False
    ''' <summary>
    ''' An empty value means scan everything. Otherwise every ProgID up to and including the first
    ''' one equal to this value is skipped, across both category lists.
    ''' </summary>
    Private m_LastProgId As String = ""

    ''' <summary>
    ''' Reads the whole file as text and finds the version with three successive NextString calls on
    ''' the content: first the schemaVersion AttributeType declaration, then default=", then the
    ''' closing quote. The result of the last call is the version. A missing file or declaration
    ''' gives "".
    ''' </summary>
    Private Function GetSchemaVersion(ByVal srcfile As String) As String
        Dim sversion As String = ""

        If clsFile.FileExist(srcfile) Then
            Dim content As String

            With IO.File.OpenText(srcfile)
                content = .ReadToEnd
                .Close()
            End With
            ' An empty result from the first search means there is no schemaVersion declaration,
            ' so the version stays "" and the later searches are not made.
            If clsStringUtil.NextString(content, "<AttributeType name=""schemaVersion""", "", False) <> "" Then
                clsStringUtil.NextString(content, "default=""", "", False)
                sversion = clsStringUtil.NextString(content, """", "", False)
            End If
        End If
        GetSchemaVersion = sversion
    End Function

    ''' <summary>
    ''' Works the same way as GetSchemaVersion for stylesheets. It looks for the FileVersion
    ''' variable and takes the value of its xsl:number element. A missing file or variable gives "".
    ''' </summary>
    Private Function GetXslVersion(ByVal srcfile As String) As String
        Dim sversion As String = ""

        If clsFile.FileExist(srcfile) Then
            Dim content As String

            With IO.File.OpenText(srcfile)
                content = .ReadToEnd
                .Close()
            End With
            If clsStringUtil.NextString(content, "<xsl:variable name=""FileVersion"">", "", False) <> "" Then
                clsStringUtil.NextString(content, "<xsl:number value=""", "", False)
                sversion = clsStringUtil.NextString(content, """", "", False)
            End If
        End If
        GetXslVersion = sversion
    End Function

    ''' <summary>
    ''' Copies the .xml and .xsl files from a DTM-supplied directory into the folder for protocol
    ''' protid under XMLSchemaPath. A file is copied when the target is absent, or when the source
    ''' version is at least the target version. Each copied file grants the built-in Users group
    ''' full control and gets Normal attributes. The first failed copy ends the whole call.
    ''' classname appears only in error messages.
    ''' </summary>
    Private Sub CopyXmlSchemas(classname As String, protid As String, path As String)
        Dim srcfiles() As String
        Dim bskopieren As Boolean
        Dim dstfile As String
        Dim srcfile As String
        Dim abortloop As Boolean
        Dim acl As FileSecurity
        Dim lrb As Integer
        Dim dstpath As String
        Dim kopieren As Boolean
        Dim sversion_dst As String
        Dim sversion_src As String
        Dim userAccount As NTAccount
        Dim usersID As SecurityIdentifier
        Dim accessRule As FileSystemAccessRule

        ' After an earlier folder creation failure, blanking path skips all the work below.
        If m_SchemaUpdateFailure Then
            path = ""
        End If
        ' Without a protocol id there is no destination folder name, so nothing is copied.
        If protid = "" Then
            path = ""
        End If

        If path <> "" Then         'if there is no schema info at all,dtm is not in list, no need to check
            ' A missing source directory is only traced, not reported as an error, and the call
            ' ends without copying.
            If Not Directory.Exists(path) Then
                ShowData(PROT_TRACE, "Protocol " & protid & " Schema Path not found(" & path & ")", Nothing, Nothing)
                path = ""
            End If
        End If

        If path <> "" Then
            ' The protocol id is appended directly, so XMLSchemaPath must already end with a
            ' separator for this to name a subfolder.
            dstpath = modGlobalVariables.PACTware.XMLSchemaPath + protid + "\"
            abortloop = False

            ' The group is resolved from its well-known SID rather than by name, so Translate
            ' returns whatever account name the local system uses for it.
            usersID = New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing)
            userAccount = usersID.Translate(GetType(NTAccount))
            accessRule = New FileSystemAccessRule(userAccount, FileSystemRights.FullControl, AccessControlType.Allow)

            ' Records whether the folder existed before this call. If it had to be created, every
            ' source file is copied without any version check.
            bskopieren = Directory.Exists(dstpath)
            If (Not bskopieren) Then
                'dir is not there, create
                Try
                    Directory.CreateDirectory(dstpath)
                Catch ex As Exception
                    m_Helper.ShowError("General DTM schema update failure (" & ex.Message & ")")
                    ShowData(PROT_ERROR, "General DTM schema update failure (" & ex.Message & ")", Nothing, Nothing)
                    m_SchemaUpdateFailure = True
                End Try
            End If

            ' Pass 1 handles .xml schemas and reads versions with GetSchemaVersion. Pass 2 handles
            ' .xsl stylesheets and reads versions with GetXslVersion.
            For lrb = 1 To 2 ' for xml and xsl file 
                If lrb = 1 Then
                    srcfiles = Directory.GetFiles(path, "*.xml")
                Else
                    srcfiles = Directory.GetFiles(path, "*.xsl")
                End If

                For Each srcfile In srcfiles
                    dstfile = dstpath & clsFile.StripPath(srcfile)
                    If bskopieren Then
                        ' An absent target is always copied. An existing one is replaced only
                        ' after the version comparison below.
                        kopieren = Not clsFile.FileExist(dstfile)
                        If Not kopieren Then
                            If lrb = 1 Then
                                sversion_dst = GetSchemaVersion(dstfile)
                                sversion_src = GetSchemaVersion(srcfile)
                            Else
                                sversion_dst = GetXslVersion(dstfile)
                                sversion_src = GetXslVersion(srcfile)
                            End If

                            ' Val reads the leading number of each string. Source "2.1" against
                            ' target "2.0" copies; equal versions also copy. Two empty versions
                            ' give 0 >= 0, so files with no version marker are always overwritten.
                            kopieren = Val(sversion_src) >= Val(sversion_dst)
                        End If
                    Else
                        kopieren = True
                    End If
                    If kopieren Then
                        Try
                            ' The True argument overwrites an existing target file.
                            FileIO.FileSystem.CopyFile(srcfile, dstfile, True)

                            ' The access rule is added after the copy so that later scans, run as
                            ' other users, can still overwrite the file. Setting Normal clears
                            ' attributes such as read-only that the copy may carry over.
                            acl = File.GetAccessControl(dstfile)
                            acl.AddAccessRule(accessRule)
                            File.SetAccessControl(dstfile, acl)
                            System.IO.File.SetAttributes(dstfile, IO.FileAttributes.Normal)
                        Catch ex As Exception
                            m_Helper.ShowError("DTM: " & classname & vbCrLf & vbCrLf & "DTM schema update failure (" & ex.Message & ")")
                            ShowData(PROT_ERROR, "DTM schema update failure (" & ex.Message & ")", Nothing, Nothing)
                            ' The flag ends the current pass here and the outer loop below, so
                            ' after the first failed copy no further files are handled, including
                            ' the .xsl pass. It does not set m_SchemaUpdateFailure, so the next
                            ' schema path is still tried.
                            abortloop = True
                            Exit For
                        End Try
                    End If
                Next
                If abortloop Then
                    Exit For
                End If
            Next lrb
        End If
    End Sub

    ''' <summary>
    ''' Loads one DTM's information XML into xml and creates one catalogue node per DtmDeviceType
    ''' element, or per BtmBlockType element when catid is neither DTM category. Each node is passed
    ''' to m_Helper. Returns False when the DTM lacks IDtmInformation or returns neither information
    ''' nor error text. Otherwise it returns True, even when no device types are found.
    ''' </summary>
    Private Function AddDtmInformation(ByRef xml As clsXml, ByRef dtm As IDtm, ByVal classname As String, ByRef catinfo As PWCategoryInfo.CatInformation, ByRef catid As String) As Boolean
        Dim b As Boolean = True
        Dim information As String
        Dim errortext As String

        information = ""
        errortext = ""
        With xml
            If Not TypeOf dtm Is IDtmInformation Then
                ShowData(PROT_TRACE, "Dtm does not support IDtmInformation!", Nothing, Nothing)
                b = False
            End If
            If b Then
                information = GetInformation(Nothing, dtm, errortext)
            End If
            ' Processing goes on if either the information text or the error text is non-empty.
            If information = "" And errortext = "" Then
                ShowData(PROT_TRACE, "IDtmInformation failed!(Empty info string returned!)", Nothing, Nothing)
                b = False
            End If

            If b Then
                Dim ls_dtmversiondate As String
                Dim ls_dtmversion As String
                Dim ls_classificationId As String
                Dim ls_classificationDomainId As String
                Dim larr_knownappid() As System.Guid
                Dim tag As String
                Dim stemp As String
                Dim sdummy As String
                Dim protid As String
                Dim protname As String
                Dim fdtversion As FDT_VERSION
                Dim bLikeAGateway As Boolean
                Dim bInformation2 As Boolean
                Dim bCommunication As Boolean
                Dim devicetypeinformation As XmlElement
                Dim buscategory As XmlElement
                Dim commentry As XmlElement
                Dim subnode As XmlElement
                Dim docnode As XmlElement
                Dim variantnode As XmlElement
                Dim ninf As Integer
                Dim lcount As Long
                Dim orgsrc As String
                Dim devicename As String
                Dim devicetypetext As String
                Dim vendorname As String
                Dim gdescription_en As String
                Dim prot As clsProtocol
                Dim supportedcommprot As clsProtocolCollection
                Dim connectionprot As clsProtocolCollection
                Dim allconnprot As clsProtocolCollection
                Dim unspecifiedprot As clsProtocolCollection
                Dim iconf As System.Drawing.Icon
                Dim iconpath As String
                Dim filename As String
                Dim devbitmap As System.Drawing.Bitmap
                Dim doccollection As clsDocumentCollection
                Dim labeltag As String
                Dim helptag As String
                Dim filepathtofiletag As String
                Dim filepathtoexetag As String
                Dim exeparamtag As String
                Dim filepathtourltag As String
                Dim documentlanguage As Long
                Dim DocumentClassificationId As PWID.PACTwareEnumDocumentClassification
                Dim devvarcollection As clsDeviceVariantCollection
                Dim devicevariant As String
                Dim devicevariantinfo As String
                Dim orderCode As String
                Dim currentdsformat As clsDatasetFormat
                Dim dsformatcollection As clsDatasetFormatCollection
                Dim fullsupportDS As Boolean
                Dim dsid As String
                Dim dsdescription As String
                Dim classificationcollection As clsClassificationCollection
                Dim deviceidentifications As clsCollection
                Dim catnode As clsCatalogueNode

                ' DTMs that implement IDtmOnlineParameter are marked as gateway-like, and every
                ' node built from this DTM carries that flag.
                bLikeAGateway = TypeOf dtm Is IDtmOnlineParameter
                bInformation2 = TypeOf dtm Is IDtmInformation2
                ' All later queries with the x:, fdt: and btm: prefixes run against this loaded
                ' document.
                .XmlStream = information

                ' The two DTM CatIds select DtmInfo paths; any other id reads BtmInfo paths.
                If catid = CCATID_DTM Or catid = CCATID_DTM_DOTNET2 Then
                    tag = "x:FDT/x:DtmInfo/x:FDTVersion/"
                Else
                    tag = "x:FDT/x:BtmInfo/x:FDTVersion/"
                End If
                ' Defaults to FDT_1_2_0. Major 1 and minor 2 give "1.2", which passes the check.
                ' Then release "1" selects FDT_1_2_1, while release "0" or no release selects
                ' FDT_1_2_0_ADDENDUM. Missing major and minor give "0.0", which keeps the default.
                fdtversion = FDT_VERSION.FDT_1_2_0

                stemp = .GetInformation(tag + "major", Nothing, "0") + "." + .GetInformation(tag + "minor", Nothing, "0")
                If Val(stemp) >= 1.2 Then

                    stemp = .GetInformation(tag + "release", Nothing, "0")
                    If Val(stemp) > 0 Then
                        fdtversion = FDT_VERSION.FDT_1_2_1
                    Else
                        fdtversion = FDT_VERSION.FDT_1_2_0_ADDENDUM
                    End If
                End If

                If catid = CCATID_DTM Or catid = CCATID_DTM_DOTNET2 Then
                    tag = "x:FDT/x:DtmInfo/x:DtmSchemaPaths/x:DtmSchemaPath"
                Else
                    tag = "x:FDT/x:BtmInfo/x:DtmSchemaPaths/x:DtmSchemaPath"
                End If

                ' Each DtmSchemaPath element names a bus category and a directory, and they are
                ' copied one by one. A copy failure only shows a message and does not stop
                ' catalogue creation.
                devicetypeinformation = .GetFirstElement(tag, Nothing)
                While Not devicetypeinformation Is Nothing
                    protid = .GetInformation("fdt:busCategory", devicetypeinformation, "")
                    stemp = .GetInformation("fdt:path", devicetypeinformation, "")
                    CopyXmlSchemas(classname, protid, stemp)
                    devicetypeinformation = .GetNextElement(devicetypeinformation)
                End While
                If catid = CCATID_DTM Or catid = CCATID_DTM_DOTNET2 Then
                    tag = "x:FDT/x:DtmInfo/"
                Else
                    tag = "x:FDT/x:BtmInfo/"
                End If

                ' The DTM version and date are read once and stored in every node built from this
                ' DTM.
                ls_dtmversion = .GetInformation(tag + "fdt:VersionInformation/version", Nothing, "")
                ls_dtmversiondate = .GetInformation(tag + "fdt:VersionInformation/date", Nothing, "")

                ' The categories registered for this ProgID are used below to decide whether
                ' protocols without communication entries count as communication protocols.
                larr_knownappid = catinfo.GetImplementedCategoriesOfProgid(classname)
                If catid = CCATID_DTM Or catid = CCATID_DTM_DOTNET2 Then
                    tag = "x:FDT/x:DtmInfo/x:DtmDeviceTypes/fdt:DtmDeviceType"
                Else
                    tag = "x:FDT/x:BtmInfo/x:BtmBlockTypes/btm:BtmBlockType"
                End If

                ninf = 0
                devicetypeinformation = .GetFirstElement(tag, Nothing)
                ' The full information document is stored in the first node only, because orgsrc
                ' is cleared after each node is added; later nodes get "".
                orgsrc = .OuterXml

                While Not devicetypeinformation Is Nothing
                    ninf = ninf + 1
                    devicename = .GetInformation("fdt:VersionInformation/name", devicetypeinformation, "")
                    devicetypetext = .GetInformation("deviceTypeInformation", devicetypeinformation, "")
                    vendorname = .GetInformation("fdt:VersionInformation/vendor", devicetypeinformation, "")
                    ' A purely numeric vendor, for example "42", is shown as "<42>". A blank
                    ' vendor gets a fixed placeholder text.
                    If IsNumeric(vendorname) Then
                        vendorname = "<" & vendorname & ">"
                    Else
                        If Trim(vendorname) = "" Then vendorname = "<UNKONWN VENDOR>"
                    End If

                    ' The classificationId attribute becomes the node's description text,
                    ' defaulting to "FDT".
                    gdescription_en = .GetInformation("classificationId", devicetypeinformation, "")
                    If gdescription_en = "" Then gdescription_en = "FDT"

                    ' Rebuilt for each device type. connectionprot holds required protocols,
                    ' supportedcommprot holds supported ones, and unspecifiedprot holds bus
                    ' categories that have no CommunicationTypeEntry.
                    connectionprot = New clsProtocolCollection
                    supportedcommprot = New clsProtocolCollection
                    allconnprot = New clsProtocolCollection
                    unspecifiedprot = New clsProtocolCollection

                    'alle Protokolle auflisten
                    buscategory = .GetFirstElement("fdt:BusCategories/fdt:BusCategory", devicetypeinformation)

                    While Not buscategory Is Nothing
                        ' Ids are uppercased and wrapped in braces, for example "x1" becomes
                        ' "{X1}". This braced form is the key used for the INI lookup and for
                        ' device identifications.
                        protid = "{" & UCase(.GetInformation("busCategory", buscategory, "")) & "}"
                        protname = .GetInformation("busCategoryName", buscategory, "")
                        ' The name falls back in order: the busCategoryName attribute, then the
                        ' PROTOCOLLNAMES entry in PWFDT.INI keyed by the braced id, then the id
                        ' itself.
                        If protname = "" Then protname = clsInifile.GetSettingIni(modGlobalVariables.PACTware.Path + "\PWFDT.INI", "PROTOCOLLNAMES", protid, "")
                        If protname = "" Then protname = protid
                        prot = New clsProtocol(protid, protname)
                        allconnprot.Add(prot)
                        commentry = .GetFirstElement("fdt:CommunicationTypeEntry", buscategory)

                        If Not commentry Is Nothing Then
                            While Not commentry Is Nothing
                                ' Sibling elements with any other name are skipped by this check.
                                If commentry.Name = "fdt:CommunicationTypeEntry" Then
                                    stemp = Trim(.GetInformation("communicationType", commentry, ""))
                                    ' "required" adds the protocol only to connections and
                                    ' "supported" only to supported protocols. Any other value,
                                    ' including empty, adds it to both. Several entries under one
                                    ' bus category can add the same protocol more than once.
                                    Select Case stemp
                                        Case "required" : connectionprot.Add(prot)
                                        Case "supported" : supportedcommprot.Add(prot)
                                        Case Else
                                            connectionprot.Add(prot)
                                            supportedcommprot.Add(prot)
                                    End Select
                                End If
                                commentry = .GetNextElement(commentry)
                            End While
                        Else
                            unspecifiedprot.Add(prot)
                        End If
                        buscategory = .GetNextElement(buscategory)
                    End While
                    'Backwards compatibility patch
                    bCommunication = HasFDTCatID(larr_knownappid, New Guid(CCATID_COMMUNICATION))
                    If Not bCommunication Then
                        bCommunication = clsInifile.GetSettingIni(modGlobalVariables.PACTware.Path + "\PWFDT.INI", "CATEGORYPATCH", classname, "") = "COMMUNICATION"
                    End If

                    ' Unspecified protocols are used only when no bus category declared any
                    ' communication type. For example, category A "required" plus category B with
                    ' no entries puts A in connections and B in neither list.
                    If CType(connectionprot, PWID.IPACTwareProtocolCollection).Count = 0 And CType(supportedcommprot, PWID.IPACTwareProtocolCollection).Count = 0 Then
                        If bCommunication Then
                            ' The protocol collections are read through their 1-based interface
                            ' indexer.
                            For lcount = 1 To CType(unspecifiedprot, PWID.IPACTwareProtocolCollection).Count
                                prot = CType(CType(unspecifiedprot, PWID.IPACTwareProtocolCollection).Item(lcount), clsProtocol)
                                supportedcommprot.Add(prot)
                            Next
                        Else
                            For lcount = 1 To CType(unspecifiedprot, PWID.IPACTwareProtocolCollection).Count
                                prot = CType(CType(unspecifiedprot, PWID.IPACTwareProtocolCollection).Item(lcount), clsProtocol)
                                connectionprot.Add(prot)
                            Next
                        End If
                    End If

                    iconf = Nothing
                    iconpath = ""
                    subnode = .GetFirstElement("fdt:DeviceIcon", devicetypeinformation)

                    While Not subnode Is Nothing
                        stemp = .GetInformation("deviceGraphicState", subnode, "")
                        If stemp = "" Or stemp = "device" Then
                            stemp = LCase(.GetInformation("path", subnode, ""))
                            If stemp <> "" Then
                                iconpath = stemp
                                sdummy = ""
                                filename = clsStringUtil.NextString(stemp, "file://", sdummy, False)
                                If filename = "" Then filename = stemp

                                filename = filename.Replace("/", "\")
                                If filename <> "" Then
                                    If clsFile.FileExist(filename) Then
                                        Try
                                            ' A load error is ignored, so iconf stays Nothing and
                                            ' the fallback below applies. iconpath keeps the
                                            ' declared path anyway.
                                            iconf = New Icon(filename)
                                        Catch
                                        End Try
                                    End If
                                    ' The search stops at the first usable path, even if that file
                                    ' is missing or fails to load.
                                    Exit While
                                End If
                                ' Reached only when the path reduced to an empty file name, so
                                ' that entry's path is dropped and the search goes on.
                                iconpath = ""
                            End If
                        End If
                        subnode = .GetNextElement(subnode)
                    End While

                    ' The fallback icon depends on the device's role. Connections plus supported
                    ' protocols give GATEWAY.ICO, connections only give DEVICE.ICO, and supported
                    ' only gives COMMUNICATION.ICO. With neither, the node gets no icon. The
                    ' resources are looked up relative to this class's type.
                    If iconf Is Nothing Then
                        If CType(connectionprot, PWID.IPACTwareProtocolCollection).Count > 0 Then
                            If CType(supportedcommprot, PWID.IPACTwareProtocolCollection).Count > 0 Then
                                iconf = New Icon(Me.GetType(), "GATEWAY.ICO")
                            Else
                                iconf = New Icon(Me.GetType(), "DEVICE.ICO")
                            End If
                        Else
                            If CType(supportedcommprot, PWID.IPACTwareProtocolCollection).Count > 0 Then
                                iconf = New Icon(Me.GetType(), "COMMUNICATION.ICO")
                            End If
                        End If
                    End If

                    ' bitmap information ******************************************
                    devbitmap = Nothing
                    ' Uses the same selection rules as the icon, but there is no fallback bitmap,
                    ' so devbitmap can stay Nothing.
                    subnode = .GetFirstElement("fdt:DeviceBitmap", devicetypeinformation)
                    While Not subnode Is Nothing
                        stemp = .GetInformation("deviceGraphicState", subnode, "")
                        If stemp = "" Or stemp = "device" Then
                            stemp = LCase(.GetInformation("path", subnode, ""))
                            sdummy = ""
                            filename = clsStringUtil.NextString(stemp, "file://", sdummy, False)

                            If filename = "" Then filename = stemp
                            filename = filename.Replace("/", "\")
                            If filename <> "" Then
                                If clsFile.FileExist(filename) Then
                                    Try
                                        devbitmap = New Bitmap(filename)
                                    Catch
                                    End Try
                                End If
                                Exit While
                            End If
                        End If
                        subnode = .GetNextElement(subnode)
                    End While

                    'Documents
                    doccollection = New clsDocumentCollection

                    ' Each DtmDocument becomes one clsDocument. The file, exe with parameters, and
                    ' URL parts are each optional and become "" when absent. A missing language id
                    ' gives 0, and an unknown classification maps to Miscellaneous.
                    docnode = .GetFirstElement("fdt:DtmDocuments/fdt:DtmDocument", devicetypeinformation)
                    While Not docnode Is Nothing
                        labeltag = .GetInformation("label", docnode, "")
                        helptag = .GetInformation("help", docnode, "")
                        documentlanguage = CLng(Val(.GetInformation("documentLanguageId", docnode, "0")))
                        stemp = .GetInformation("documentClassification", docnode, "")
                        Select Case stemp
                            Case "help" : DocumentClassificationId = PWID.PACTwareEnumDocumentClassification.Help
                            Case "orderingInformation" : DocumentClassificationId = PWID.PACTwareEnumDocumentClassification.OrderingInfomration
                            Case "technicalDocumentation" : DocumentClassificationId = PWID.PACTwareEnumDocumentClassification.TechnicalData
                            Case "miscellaneous" : DocumentClassificationId = PWID.PACTwareEnumDocumentClassification.Miscellaneous
                            Case Else : DocumentClassificationId = PWID.PACTwareEnumDocumentClassification.Miscellaneous
                        End Select

                        subnode = .GetFirstElement("fdt:DocumentFile", docnode)
                        If Not subnode Is Nothing Then
                            filepathtofiletag = .GetInformation("file", subnode, "")
                        Else
                            filepathtofiletag = ""
                        End If

                        subnode = .GetFirstElement("fdt:DocumentExe", docnode)
                        If Not subnode Is Nothing Then
                            filepathtoexetag = .GetInformation("file", subnode, "")
                            exeparamtag = .GetInformation("parameters", subnode, "")
                        Else
                            filepathtoexetag = ""
                            exeparamtag = ""
                        End If

                        subnode = .GetFirstElement("fdt:DocumentUrl", docnode)
                        If Not subnode Is Nothing Then
                            filepathtourltag = .GetInformation("url", subnode, "")
                        Else
                            filepathtourltag = ""
                        End If
                        doccollection.Add(New clsDocument(DocumentClassificationId, filepathtoexetag, exeparamtag, filepathtofiletag, helptag, labeltag, documentlanguage, filepathtourltag))
                        docnode = .GetNextElement(docnode)
                    End While

                    ' device variant information
                    devvarcollection = New clsDeviceVariantCollection
                    ' Each DeviceTypeVariant is kept with its info text and order code; missing
                    ' attributes become "".
                    variantnode = .GetFirstElement("fdt:DeviceTypeVariants/fdt:DeviceTypeVariant", devicetypeinformation)
                    While Not variantnode Is Nothing
                        devicevariant = .GetInformation("deviceTypeVariant", variantnode, "")
                        devicevariantinfo = .GetInformation("deviceTypeVariantInfo", variantnode, "")
                        orderCode = .GetInformation("orderCode", variantnode, "")
                        devvarcollection.Add(New clsDeviceVariant(devicevariant, devicevariantinfo, orderCode))
                        variantnode = .GetNextElement(variantnode)
                    End While

                    'dataset format ******************************************
                    currentdsformat = Nothing

                    ' The Current dataset format is always marked as fully supported. Supported
                    ' entries count as full only when levelOfSupport is exactly "full".
                    subnode = .GetFirstElement("fdt:DataSetFormats/fdt:Current", devicetypeinformation)
                    If Not subnode Is Nothing Then
                        dsid = .GetInformation("dataSetID", subnode, "")
                        dsdescription = .GetInformation("description", subnode, "")
                        fullsupportDS = True
                        currentdsformat = New clsDatasetFormat(fullsupportDS, dsid, dsdescription)
                    End If
                    dsformatcollection = New clsDatasetFormatCollection

                    subnode = .GetFirstElement("fdt:DataSetFormats/fdt:Supported", devicetypeinformation)
                    While Not subnode Is Nothing

                        dsid = .GetInformation("dataSetID", subnode, "")
                        dsdescription = .GetInformation("description", subnode, "")
                        fullsupportDS = .GetInformation("levelOfSupport", subnode, "") = "full"
                        dsformatcollection.Add(New clsDatasetFormat(fullsupportDS, dsid, dsdescription))
                        subnode = .GetNextElement(subnode)
                    End While

                    'classification data ******************************************
                    classificationcollection = New clsClassificationCollection
                    ls_classificationDomainId = ""
                    ' The domain id is taken from the first ClassificationIds element only, and
                    ' only its ClassificationId children are collected.
                    subnode = .GetFirstElement("fdt:ClassificationIds", devicetypeinformation)

                    If Not subnode Is Nothing Then
                        ls_classificationDomainId = .GetInformation("classificationDomainId", subnode, "")
                        subnode = .GetFirstElement("fdt:ClassificationId", subnode)
                        While Not subnode Is Nothing
                            ls_classificationId = .GetInformation("classificationId", subnode, "")
                            classificationcollection.Add(New clsClassification(ls_classificationId))
                            subnode = .GetNextElement(subnode)
                        End While
                    End If

                    deviceidentifications = New clsCollection
                    ' Only DTMs that implement IDtmInformation2 are asked for identification data.
                    ' The request is built by putting this device type's XML in place of
                    ' $(DEVICETYP), and it is sent once per connection protocol with the braces
                    ' removed from the id. Non-empty answers are stored under the braced id.
                    If bInformation2 Then
                        'Create device identification information
                        For lcount = 1 To connectionprot.IPACTwareProtocolCollection_Count
                            protid = connectionprot.IPACTwareProtocolCollection_Item(lcount).Id
                            sdummy = ""
                            stemp = GetDeviceIdentificiationInformation(Nothing, dtm, clsStringUtil.ResolveString("<?xml version=""1.0""?>" & vbCrLf & _
                                "<FDT xmlns=""x-schema:TypeRequestSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"" xmlns:dtminfo=""x-schema:DTMInformationSchema.xml"">" & vbCrLf & _
                                "$(DEVICETYP)" & vbCrLf & _
                                "</FDT>", "$(DEVICETYP)", devicetypeinformation.OuterXml), RemoveBraces(protid), sdummy)
                            If stemp <> "" Then
                                deviceidentifications.Add(New clsDeviceIdentification(protid, stemp), protid, Nothing, Nothing)
                            End If
                        Next
                    End If

                    ' Every value gathered for this device type goes into the node. The empty
                    ' string is passed the same way for every device type.
                    catnode = New clsCatalogueNode( _
                                                  classname, _
                                                  devicename, _
                                                  devicetypetext, _
                                                  vendorname, _
                                                  gdescription_en, _
                                                  iconf, _
                                                  supportedcommprot, _
                                                  connectionprot, _
                                                  fdtversion, _
                                                  bLikeAGateway, _
                                                  orgsrc, _
                                                  devicetypeinformation.OuterXml, _
                                                  doccollection, _
                                                  devvarcollection, _
                                                  devbitmap, _
                                                  currentdsformat, _
                                                  dsformatcollection, _
                                                  classificationcollection, _
                                                  ls_classificationDomainId, _
                                                  "", _
                                                  deviceidentifications, _
                                                  iconpath, _
                                                  ls_dtmversion, ls_dtmversiondate)

                    ' Cleared so that only the first node of this DTM holds the full information
                    ' document.
                    orgsrc = ""
                    m_Helper.AddCatalogueNode(catnode)
                    devicetypeinformation = .GetNextElement(devicetypeinformation)
                End While
            End If
        End With
        AddDtmInformation = b
    End Function

    ''' <summary>
    ''' Drives the whole scan. The result is True when the scan finishes without cancellation, and
    ''' False on cancellation or on an exception outside the per-DTM handlers. The helper receives
    ''' progress, one ProgidDone per processed ProgID, and ScanDone at the end.
    ''' </summary>
    Public Function CreateCatalogue(ByVal helper As clsCreateCatalogueHelper) As Boolean
        Dim addinfo As String
        Dim b As Boolean = False
        Dim i As Integer
        Dim ip As Integer
        Dim progid As String
        Dim errstr As String
        Dim ok As Boolean
        Dim bdtm As Boolean
        Dim donelist As clsCollection
        Dim catinfo As PWCategoryInfo.CatInformation
        Dim appid_collection As clsCollection
        Dim progids As String()
        Dim dtm As IDtm
        Dim dtm2 As IDtm2
        Dim dummytag As String
        Dim environmenterror As String
        Dim dtmfactory As PACTwareHelper.clsDtmFactory
        Dim found As String
        Dim dtmxml As clsXml
        Dim e As Exception
        Dim abort As Boolean

        addinfo = ""
        m_Helper = helper
        Try
            TraceIn(Nothing, Nothing)

            abort = False
            dummytag = ""
            environmenterror = ""
            errstr = ""
            ' ok becomes True immediately when there is no resume ProgID. Otherwise it stays False
            ' until the resume ProgID is met.
            ok = m_LastProgId = ""

            '*** Create DtmFactory object ***
            addinfo = "Create PACTwareHelper.clsDtmFactory"
            dtmfactory = New clsDtmFactory

            '*** Create xml Helper object ***
            addinfo = "Create XML Helper"
            dtmxml = New clsXml

            '*** Create PWFDTCategoryUtils object ***
            addinfo = "Create PWFDTCategoryUtils"
            catinfo = New PWCategoryInfo.CatInformation

            '**** create CatIds collection ****
            appid_collection = New clsCollection
            donelist = New clsCollection
            ' The two DTM categories are scanned in this order. donelist makes sure a ProgID
            ' registered under both is processed only once.
            appid_collection.Add(CCATID_DTM, Nothing, Nothing, Nothing)
            appid_collection.Add(CCATID_DTM_DOTNET2, Nothing, Nothing, Nothing)

            '*** Loop over CatIds
            For i = 1 To appid_collection.Count
                ShowData(PROT_TRACE, "Use CatId: " & appid_collection.Item(i, Nothing), Nothing, Nothing)
                progids = catinfo.GetProgIdsOfImplementedCategory(New Guid(CStr(appid_collection.Item(i, Nothing))))
                ' The progress maximum is reset for each category. The 0-based index ip is
                ' reported as the progress state.
                helper.SetProgressMax(progids.Length)

                For ip = 0 To progids.Length - 1
                    progid = progids(ip)

                    ' The matching ProgID itself is not processed; processing starts with the one
                    ' after it.
                    If Not ok Then
                        ok = (progid = m_LastProgId)
                    Else
                        ' A False return means cancellation. Exit For leaves only this category's
                        ' loop, so the next category is still entered, while abort makes the final
                        ' result False.
                        If Not helper.SetProgressState(ip, progid) Then
                            abort = True
                            Exit For
                        End If

                        ' A lookup that yields "" marks a ProgID not yet seen. Empty ProgIDs are
                        ' never processed.
                        found = CStr(donelist.Item(progid, ""))
                        If found = "" And Not progid = "" Then
                            donelist.Add(progid, progid, Nothing, Nothing)

                            ShowData(PROT_TRACE, "FDT 1.2 DTM: " & progid, Nothing, Nothing)
                            bdtm = True
                            dtm2 = Nothing

                            ' On failure errstr holds the reason, which is only traced, and the
                            ' ProgID still counts as done.
                            dtm = LoadDtm(progid, errstr)
                            If dtm Is Nothing Then
                                ShowData(PROT_TRACE, "DTM creation failed!(" & errstr & ")", Nothing, Nothing)
                                bdtm = False
                            End If

                            If bdtm Then
                                ' The dummy tag is obtained before the environment call and
                                ' removed in the release block below, whether or not the
                                ' environment call succeeds.
                                dummytag = FDTContainer.GetDummyTag(dtm)
                                If TypeOf dtm Is IDtm2 Then
                                    dtm2 = CType(dtm, IDtm2)
                                    ' DTMs that implement IDtm2 get the extended environment call
                                    ' with the instance flag. Others get the plain call.
                                    bdtm = modFdtCall.Environment2(Nothing, dtm2, dummytag, FDTContainer, CFDT_ENVIRONMENT_INSTANCE, environmenterror)
                                Else
                                    bdtm = modFdtCall.Environment(Nothing, dtm, dummytag, FDTContainer, environmenterror)
                                End If
                                If Not bdtm Then
                                    ' A non-empty environmenterror means the call already reported
                                    ' its own error text.
                                    If environmenterror = "" Then
                                        ShowData(PROT_TRACE, "dtm->Environment returned false!", Nothing, Nothing)
                                    End If
                                End If
                            End If

                            If bdtm Then
                                Try
                                    ' The category id decides whether AddDtmInformation reads
                                    ' DtmInfo or BtmInfo paths. Exceptions are caught here, so a
                                    ' faulty DTM is only traced and the scan goes on.
                                    If AddDtmInformation(dtmxml, dtm, progid, catinfo, CStr(appid_collection.Item(i, Nothing))) = False Then
                                        ShowData(PROT_ERROR, "Error adding DTM: " & progid, Nothing, Nothing)
                                    End If
                                Catch ex As Exception
                                    ShowData(PROT_TRACE, "Determine Information failed!(" & ex.Message & ")", Nothing, Nothing)
                                    bdtm = False
                                End Try
                                ' PrepareToRelease is called whenever the environment succeeded,
                                ' even if reading information failed.
                                bdtm = PrepareToRelease(Nothing, dtm, "")
                            End If

                            'release device
                            If Not (dtm Is Nothing) Then
                                FDTContainer.RemoveDummyTag(dummytag)
                                Try
                                    dtmfactory.DestroyDtm()
                                    ReleaseComDtm(dtm)
                                Catch
                                End Try
                                dtm = Nothing
                            End If

                        End If
                        ' Reported for every ProgID that passed the resume check, including
                        ' duplicates and failed loads, but not for the one whose progress update
                        ' cancelled the scan.
                        helper.ProgidDone(progid)
                    End If
                Next ip
            Next i

            ' ScanDone is reached only without an unhandled exception; after a cancellation it is
            ' still called.
            helper.ScanDone()
            b = Not abort

            TraceOut(Nothing, Nothing, Nothing)
        Catch e
            ' addinfo names the last setup step reached, which helps place a failure during object
            ' creation.
            ShowData(PROT_ERROR, CStr("!!!!! Unhandled PACTware Catalog Scanneer Exception !!!!" + vbCrLf + vbCrLf + "METHOD: clsCreateCatalogueIntern->CreateCatalog" + vbCrLf + "ERROR : " + e.ToString() + IIf(addinfo <> "", vbCrLf & "Additional information: " & addinfo, "")), Nothing, Nothing)
            b = False
        End Try
        ' The helper is released on both the normal and the exception path.
        m_Helper = Nothing
        CreateCatalogue = b
    End Function

    ''' <summary>
    ''' lastprogid is the resume point. Pass "" to scan every registered DTM.
    ''' </summary>
    Sub New(ByVal lastprogid As String)
        m_LastProgId = lastprogid
    End Sub
End Class
