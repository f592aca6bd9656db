' Stand-in for the FDT 1.2 interop library (Jigfdt): the FDT 1.2 interfaces and the COM
' persistence interfaces, with only the members that the scanner implements or calls.
' UCOMIStream is not here: the framework's System.Runtime.InteropServices.UCOMIStream is used.
Namespace Jigfdt.Fdt100

    Public Interface IDtm
        Function Config(ByVal userInfo As String) As Boolean
        Function Environment(ByVal systemTag As String, ByVal container As IFdtContainer) As Boolean
        Function GetFunctions(ByVal operationState As String) As String
        Function InitNew(ByVal deviceType As String) As Boolean
        Function InvokeFunctionRequest(ByVal invokeId As String, ByVal functionCall As String) As Boolean
        Function PrepareToDelete() As Boolean
        Function PrepareToRelease() As Boolean
        Function PrepareToReleaseCommunication() As Boolean
        Function PrivateDialogEnabled(ByVal enabled As Boolean) As Boolean
        Function ReleaseCommunication() As Boolean
        Function SetCommunication(ByVal communication As IFdtCommunication) As Boolean
        Function SetLanguage(ByVal languageId As Integer) As Boolean
    End Interface

    Public Interface IDtm2
        Function Environment2(ByVal systemTag As String, ByVal container As IFdtContainer, ByVal frameInfo As String) As Boolean
        Function SetSystemGuiLabel(ByVal systemGuiLabel As String) As Boolean
    End Interface

    Public Interface IDtmInformation
        Function GetInformation() As String
    End Interface

    Public Interface IDtmInformation2
        Function GetDeviceIdentificationInformation(ByVal request As String, ByVal protocolId As String) As String
    End Interface

    Public Interface IDtmOnlineParameter
        Function UploadRequest(ByVal invokeId As String, ByVal parameterPath As String) As Boolean
        Function DownloadRequest(ByVal invokeId As String, ByVal parameterPath As String) As Boolean
        Function CancelAction(ByVal invokeId As String) As Boolean
    End Interface

    Public Interface IDtmParameter
        Function GetParameters(ByVal parameterPath As String) As String
        Function SetParameters(ByVal parameterPath As String, ByVal xmlDocument As String) As Boolean
    End Interface

    Public Interface IDtmApplication
        Function StartApplication(ByVal invokeId As String, ByVal functionCall As String, ByVal windowTitle As String) As Boolean
        Function ExitApplication(ByVal invokeId As String) As Boolean
    End Interface

    Public Interface IDtmActiveXControl
        Function Init(ByVal invokeId As String, ByVal functionCall As String, ByVal dtm As IDtm) As Boolean
        Function PrepareToRelease() As Boolean
    End Interface

    Public Interface IDtmActiveXInformation
        Function GetActiveXProgId(ByVal functionCall As String) As String
    End Interface

    Public Interface IDtmChannel
        Function GetChannels() As IFdtChannelCollection
    End Interface

    Public Interface IDtmSingleDeviceDataAccess
        Function ItemListRequest(ByVal invokeId As String) As Boolean
        Function ReadRequest(ByVal invokeId As String, ByVal itemSelectionList As String) As Boolean
        Function CancelRequest(ByVal invokeId As String) As Boolean
    End Interface

    Public Interface IFdtContainer
        Function GetXmlSchemaPath() As String
        Function LockDataSet(ByVal systemTag As String) As Boolean
        Function SaveRequest(ByVal systemTag As String) As Boolean
        Function UnlockDataSet(ByVal systemTag As String) As Boolean
    End Interface

    Public Interface IDtmEvents
        Sub OnApplicationClosed(ByVal invokeId As String)
        Sub OnChannelFunctionChanged(ByVal systemTag As String, ByVal channelPath As String)
        Sub OnDownloadFinished(ByVal invokeId As String, ByVal success As Boolean)
        Sub OnErrorMessage(ByVal systemTag As String, ByVal errorMessage As String)
        Sub OnFunctionChanged(ByVal systemTag As String)
        Sub OnInvokedFunctionFinished(ByVal invokeId As String, ByVal success As Boolean)
        Sub OnNavigation(ByVal systemTag As String)
        Sub OnOnlineStateChanged(ByVal systemTag As String, ByVal onlineState As Boolean)
        Sub OnParameterChanged(ByVal systemTag As String, ByVal parameter As String)
        Sub OnPreparedToRelease(ByVal systemTag As String)
        Sub OnPreparedToReleaseCommunication(ByVal systemTag As String)
        Sub OnPrint(ByVal systemTag As String, ByVal functionCall As String)
        Sub OnProgress(ByVal systemTag As String, ByVal title As String, ByVal percent As Short, ByVal show As Boolean)
        Sub OnScanResponse(ByVal invokeId As String, ByVal response As String)
        Sub OnUploadFinished(ByVal invokeId As String, ByVal success As Boolean)
    End Interface

    Public Interface IDtmEvents2
        Sub OnStateChanged(ByVal systemTag As String, ByVal xmlDocument As String)
    End Interface

    Public Interface IFdtChannel
        Function GetChannelPath() As String
    End Interface

    Public Interface IFdtChannelCollection
    End Interface

    Public Interface IFdtCommunication
        Function GetSupportedProtocols() As String
    End Interface

    Public Interface IFdtChannelActiveXInformation
        Function GetChannelActiveXProgId(ByVal functionCall As String) As String
        Function GetChannelFunctions(ByVal operationState As String) As String
    End Interface

    Public Interface IFdtChannelActiveXControl
        Function Init(ByVal invokeId As String, ByVal channel As IFdtChannel) As Boolean
        Function PrepareToRelease() As Boolean
    End Interface

    Public Interface IFdtChannelActiveXControl2
        Function Init2(ByVal invokeId As String, ByVal functionCall As String, ByVal channel As IFdtChannel) As Boolean
    End Interface

    Public Interface IFdtChannelSubTopology
        Function ValidateAddChild(ByVal childSystemTag As String) As Boolean
        Function ValidateRemoveChild(ByVal childSystemTag As String) As Boolean
        Sub OnAddChild(ByVal childSystemTag As String)
        Sub OnRemoveChild(ByVal childSystemTag As String)
        Function ScanRequest(ByVal invokeId As String) As Boolean
    End Interface

    Public Interface IFdtChannelSubTopology2
        Function SetChildrenAdresses(ByVal deviceList As String) As String
    End Interface

    Public Interface IFdtEvents
        Sub OnChildParameterChanged(ByVal childSystemTag As String)
    End Interface

End Namespace

Namespace Jigfdt.COMInterop

    Public Interface UCOMIErrorLog
        Sub AddError(ByVal pszPropName As String, ByVal pExcepInfo As System.Runtime.InteropServices.EXCEPINFO)
    End Interface

    Public Interface UCOMIPropertyBag
        Sub Read(ByVal pszPropName As String, ByRef pVar As Object, ByVal pErrorLog As UCOMIErrorLog)
        Sub Write(ByVal pszPropName As String, ByRef pVar As Object)
    End Interface

    ''' <summary>
    ''' Only InitNew is declared in this stub, while the COM IPersistStreamInit interface also has
    ''' GetClassID, IsDirty, Load, Save and GetSizeMax, so an object typed by this stub offers no
    ''' way to load or save its state through a stream.
    ''' </summary>
    Public Interface UCOMIPersistStreamInit
        Sub InitNew()
    End Interface

    ''' <summary>
    ''' Only InitNew is declared in this stub, while the COM IPersistPropertyBag interface also has
    ''' GetClassID, Load and Save; in COM, Load and Save are the methods that pass an IPropertyBag
    ''' to the object, and this stub has neither.
    ''' </summary>
    Public Interface UCOMIPersistPropertyBag
        Sub InitNew()
    End Interface

End Namespace
