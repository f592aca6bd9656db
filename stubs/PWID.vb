' Stand-in for the frame application's PWID interface library: only the interfaces and enums
' that the scanner implements or calls, with only the members it uses.
Namespace PWID

    Public Enum PACTwareEnumLogTyp
        Fehler
        Info3
        Info5
    End Enum

    Public Enum PACTwareEnumDocumentClassification
        Help = 0
        OrderingInfomration = 1
        TechnicalData = 2
        Miscellaneous = 3
    End Enum

    Public Enum PACTwareEnumUserinterfaceType
        About
    End Enum

    Public Enum PACTwareEnumDeviceUseCase
        Parameterize
    End Enum

    Public Interface IPACTwareDescriptor
        ReadOnly Property id() As String
    End Interface

    Public Interface IPACTwareProjectNode
    End Interface

    Public Interface IPACTwareDevice
    End Interface

    Public Interface IPACTwareCatalogueNodeEvents
        Sub OnChange(ByVal node As IPACTwareCatalogueNode)
        Sub OnVisible(ByVal node As IPACTwareCatalogueNode, ByVal visible As Boolean)
    End Interface

    Public Interface IPACTwareCatalogueNode
        Function GetUserInterfaceProgId(ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String
        Function AddEventSink(ByVal sink As IPACTwareCatalogueNodeEvents) As Boolean
        Function RemoveEventSink(ByVal sink As IPACTwareCatalogueNodeEvents) As Boolean
    End Interface

    Public Interface IPACTwarePersistentData
        Function GetPersistentData(ByVal Descriptor As IPACTwareDescriptor) As String
        Function SetPersistentData(ByVal Descriptor As IPACTwareDescriptor, ByVal data As String) As Boolean
        ReadOnly Property Changed() As Boolean
        Function GetData() As String
        Sub SetData(ByVal data As String)
        Function LockData() As Boolean
    End Interface

    Public Interface IPACTwareControlInformation
        ReadOnly Property ParentNode() As IPACTwareDescriptor
        Function UnlockData() As Boolean
    End Interface

    Public Interface IPACTwareCatalogueNodeInfo
        ReadOnly Property Description() As String
        ReadOnly Property DeviceObject() As IPACTwareDevice
        ReadOnly Property DeviceTypeid() As String
        ReadOnly Property Group() As String
        ReadOnly Property Icon() As System.Drawing.Icon
        Property Language() As Integer
        ReadOnly Property Name() As String
        ReadOnly Property RequiredProtocols() As IPACTwareProtocolCollection
        ReadOnly Property SupportedProtocols() As IPACTwareProtocolCollection
        ReadOnly Property Vendor() As String
        Property Visible() As Boolean
        ReadOnly Property PrivateNode() As Boolean
        Function UseCaseSupported(ByVal usecase As PACTwareEnumDeviceUseCase) As Boolean
    End Interface

    Public Interface IPACTwareCatalogueNodeIdentInfo
        Function GetIdentificationInformation(ByVal protocollid As String) As String
    End Interface

    Public Interface IPACTwareCatalogueNodeInfo1
        ReadOnly Property ClassificationDomain() As String
        ReadOnly Property Classifications() As IPACTwareClassificationCollection
        ReadOnly Property CurrentDatasetFormat() As IPACTwareDatasetFormat
        ReadOnly Property DataSetFormats() As IPACTwareDatasetFormatCollection
        ReadOnly Property DeviceBitmap() As System.Drawing.Bitmap
        ReadOnly Property DeviceVariants() As IPACTwareDeviceVariantCollection
        ReadOnly Property Documents() As IPACTwareDocumentCollection
        ReadOnly Property ProgId() As String
        ReadOnly Property SpecVersion() As String
        ReadOnly Property DTMVersion() As String
        ReadOnly Property DTMVersionDate() As String
    End Interface

    Public Interface IPACTwareProtocol
        ReadOnly Property Id() As String
        ReadOnly Property Name() As String
    End Interface

    Public Interface IPACTwareProtocolCollection
        ReadOnly Property Count() As Integer
        Function Item(ByVal index As Object) As IPACTwareProtocol
    End Interface

    Public Interface IPACTwareDocument
        ReadOnly Property Classification() As PACTwareEnumDocumentClassification
        ReadOnly Property Exe() As String
        ReadOnly Property ExeParameter() As String
        ReadOnly Property File() As String
        ReadOnly Property Help() As String
        ReadOnly Property Label() As String
        ReadOnly Property LanguageId() As Long
        ReadOnly Property Url() As String
    End Interface

    Public Interface IPACTwareDocumentCollection
        ReadOnly Property Count() As Integer
        Function Item(ByVal index As Object) As IPACTwareDocument
    End Interface

    Public Interface IPACTwareDeviceVariant
        ReadOnly Property Info() As String
        ReadOnly Property Name() As String
        ReadOnly Property OrderCode() As String
    End Interface

    Public Interface IPACTwareDeviceVariantCollection
        ReadOnly Property Count() As Integer
        Function Item(ByVal index As Object) As IPACTwareDeviceVariant
    End Interface

    ''' <summary>
    ''' A dataset format is its own descriptor: its id is the dataset id.
    ''' </summary>
    Public Interface IPACTwareDatasetFormat
        Inherits IPACTwareDescriptor
        ReadOnly Property FullySupported() As Boolean
        ReadOnly Property Description() As String
    End Interface

    Public Interface IPACTwareDatasetFormatCollection
        ReadOnly Property Count() As Integer
        Function Item(ByVal index As Object) As IPACTwareDatasetFormat
    End Interface

    Public Interface IPACTwareClassification
        ReadOnly Property Classification() As String
    End Interface

    Public Interface IPACTwareClassificationCollection
        ReadOnly Property Count() As Integer
        Function Item(ByVal index As Object) As IPACTwareClassification
    End Interface

End Namespace
