''' <summary>
''' Holds the XML text and path strings used with FDT components. Three constants are complete XML
''' documents, two of which carry a placeholder token that a caller replaces by string substitution;
''' the rest are names and XPath expressions. The x:, fdt:, btm: and appId: prefixes in the paths
''' resolve only when the caller binds them to namespace URIs. The x prefix stands for a default
''' namespace, which XPath 1.0 cannot match without some prefix.
''' </summary>
Friend Module modFDTXmlConstants

#Region " XML-Interface Constants "

    '<?xml version="1.0"?>
    '<FDT xmlns="x-schema:DTMEnvironmentSchema.xml" xmlns:fdtvers="x-schema:DTMInformationSchema.xml" xmlns:fdt="x- schema:FDTDataTypesSchema.xml">
    '	<FrameVersion>
    '		<fdtvers:FDTVersion major="1" minor="2" release="1" build="0"/>
    '	</FrameVersion>
    '</FDT>
    Public Const CFDT_ENVIRONMENT_INSTANCE As String = "<?xml version=""1.0""?>" & vbCrLf & _
                                                          "<FDT xmlns=""x-schema:DTMEnvironmentSchema.xml"" xmlns:fdtvers=""x-schema:DTMInformationSchema.xml""" & vbCrLf & _
                                                          "xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"" xmlns:fdtappid=""x-schema:FDTApplicationIdSchema.xml"">" & vbCrLf & _
                                                          "<FrameVersion>" & vbCrLf & _
                                                          "<fdtvers:FDTVersion major=""1"" minor=""2"" release=""1"" build=""0"" />" & vbCrLf & _
                                                          "</FrameVersion>" & vbCrLf & _
                                                          "</FDT>"

    ''' <summary>
    ''' This token is concatenated into the attribute below, so replacing "$(FUNCID)" with
    ''' "fdt:DeviceInfoLargeData" gives the sample above. The value sits in a double-quoted
    ''' attribute, so a quote or ampersand in it would have to be escaped to keep the XML well
    ''' formed.
    ''' </summary>
    Public Const CFDT_FUNCID_PLACEHOLDER As String = "$(FUNCID)"

    '<?xml version="1.0"?>
    '<FDT xmlns="x-schema:DTMFunctionCallSchema.xml" xmlns:func="x-schema:DTMFunctionsSchema.xml" xmlns:appId="x- schema:FDTApplicationIdSchema.xml" xmlns:ops="x-schema:FDTOperationPhaseSchema.xml">
    '	<FDTFunctionCall func:functionId="fdt:DeviceInfoLargeData"/>
    '</FDT>
    Public Const CFDT_FUNCTIONCALL_INSTANCE As String = "<?xml version=""1.0""?>" & vbCrLf & _
                                                        "<FDT xmlns=""x-schema:DTMFunctionCallSchema.xml"" xmlns:func=""x-schema:DTMFunctionsSchema.xml""" & vbCrLf & _
                                                        "xmlns:appId=""x-schema:FDTApplicationIdSchema.xml"" xmlns:ops=""x-schema:FDTOperationPhaseSchema.xml"">" & vbCrLf & _
                                                        "<FDTFunctionCall func:functionId=""" & CFDT_FUNCID_PLACEHOLDER & """/>" & vbCrLf & _
                                                        "</FDT>"

    ''' <summary>
    ''' Works the same way as the function ID token: substituting "DTM1" for it yields the sample
    ''' shown.
    ''' </summary>
    Public Const CFDT_SYSTEMGUILABEL_PLACEHOLDER As String = "$(SYSTEMGUILABEL)"
    '<?xml version="1.0"?>
    '<FDT xmlns="x-schema:DTMSystemGuiLabelSchema.xml" xmlns:fdt="x-schema:FDTDataTypesSchema.xml">
    '	<SystemGuiLabel fdt:systemGuiLabel="DTM1"/>
    '</FDT>
    Public Const CFDT_SYSTEMGUILABEL_INSTANCE As String = "<?xml version=""1.0""?>" & vbCrLf & _
                                                                "<FDT xmlns=""x-schema:DTMSystemGuiLabelSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">" & vbCrLf & _
                                                                "<SystemGuiLabel fdt:systemGuiLabel=""" & CFDT_SYSTEMGUILABEL_PLACEHOLDER & """/>" & vbCrLf & _
                                                                "</FDT>"

    Public Const CFDT_VERSIONINFO As String = "fdt:VersionInformation" ' name von information tag ist immer gleich mal spez. path
    Public Const CFDT_DEVICETYPE As String = "fdt:DtmDeviceType" ' name von device tag ist immer gleich mal spez. path

    Public Const CFDT_BTM_DEVICETYPE As String = "btm:BtmBlockType" ' name von device tag ist immer gleich mal spez. path
    Public Const CFDT_DEVICETYPE_INFORMATION As String = "deviceTypeInformation" ' node mit versionsinformationen
    Public Const CFDT_DEVICETYPE_CLASSIFICATION As String = "classificationId" ' node mit versionsinformationen

    ''' <summary>
    ''' Each path is built by appending a child step to CFDT_VERSIONINFO, for example
    ''' "fdt:VersionInformation/vendor". These paths have no root step, so they are evaluated
    ''' against a node already selected, and the unprefixed last step matches only a name in no
    ''' namespace.
    ''' </summary>
    Public Const CFDT_VERSIONINFO_VENDOR As String = CFDT_VERSIONINFO & "/vendor"
    Public Const CFDT_VERSIONINFO_DEVICE As String = CFDT_VERSIONINFO & "/name"
    Public Const CFDT_VERSIONINFO_VERSION As String = CFDT_VERSIONINFO & "/version"
    Public Const CFDT_VERSIONINFO_DATE As String = CFDT_VERSIONINFO & "/date"

    ''' <summary>
    ''' These paths start at the FDT root element, so they are evaluated from the document itself.
    ''' Each DTM path has a BTM counterpart of the same shape.
    ''' </summary>
    Public Const CFDT_DEVICES As String = "x:FDT/x:DtmInfo/x:DtmDeviceTypes"
    Public Const CFDT_BTM_DEVICES As String = "x:FDT/x:BtmInfo/x:BtmBlockTypes"
    Public Const CFDT_MAIN_INFO As String = "x:FDT/x:DtmInfo"
    Public Const CFDT_BTM_MAIN_INFO As String = "x:FDT/x:BtmInfo"

    Public Const CFDT_FUNCTION As String = "Function"
    Public Const CFDT_FUNCTIONS As String = "x:FDT/x:Functions"
    Public Const CFDT_FUNCTIONNAME As String = "fdt:name"
    Public Const CFDT_APPID As String = "appId:ApplicationId"

    Public Const CFDT_DEFAULTFUNCTION As String = "x:FDT/defaultFunctionId"

#End Region

End Module
