' Stand-in DTMs: the scanner creates them by ProgID through CreateObject, which finds a class by
' its ProgId attribute here. Each answers with the information document that the registry file
' named by DTM_REGISTRY gives for its ProgID; when that file is missing it tells the container
' through OnErrorMessage and answers "".
Imports System.Runtime.InteropServices
Imports Jigfdt.Fdt100
Imports PWUtil4

Namespace StubDtms

    ''' <summary>
    ''' A plain FDT 1.2 DTM: IDtm and IDtmInformation.
    ''' </summary>
    <ProgId("StubDtm.Plain")>
    Public Class clsPlainDtm
        Implements IDtm
        Implements IDtmInformation

        Protected m_SystemTag As String
        Protected m_Container As IFdtContainer

        Public Function Environment(ByVal systemTag As String, ByVal container As IFdtContainer) As Boolean Implements IDtm.Environment
            m_SystemTag = systemTag
            m_Container = container
            Return True
        End Function

        Public Function GetInformation() As String Implements IDtmInformation.GetInformation
            Dim registry As String = System.Environment.GetEnvironmentVariable("DTM_REGISTRY")
            Dim progid As String = CType(Attribute.GetCustomAttribute(Me.GetType(), GetType(ProgIdAttribute)), ProgIdAttribute).Value
            ' Unlike a real DTM, which produces its information document itself, this one reads it
            ' from a file. The Information entry is taken relative to the registry file's folder.
            ' So when a ProgID has no such entry, the path is that folder, File.Exists rejects it,
            ' and the error branch below runs.
            Dim file As String = IO.Path.Combine(IO.Path.GetDirectoryName(registry), clsInifile.GetSettingIni(registry, progid, "Information", ""))
            If Not IO.File.Exists(file) Then
                CType(m_Container, IDtmEvents).OnErrorMessage(m_SystemTag, "Information document not found:" & vbLf & file)
                Return ""
            End If
            Return IO.File.ReadAllText(file)
        End Function

        Public Function PrepareToRelease() As Boolean Implements IDtm.PrepareToRelease
            m_Container = Nothing
            Return True
        End Function

        Public Function Config(ByVal userInfo As String) As Boolean Implements IDtm.Config
            ' Config and the other IDtm calls below, except GetFunctions, answer a fixed False and
            ' do nothing; GetFunctions answers "". An FDT DTM returns True from such calls to
            ' report success.
            Return False
        End Function

        Public Function GetFunctions(ByVal operationState As String) As String Implements IDtm.GetFunctions
            Return ""
        End Function

        Public Function InitNew(ByVal deviceType As String) As Boolean Implements IDtm.InitNew
            Return False
        End Function

        Public Function InvokeFunctionRequest(ByVal invokeId As String, ByVal functionCall As String) As Boolean Implements IDtm.InvokeFunctionRequest
            Return False
        End Function

        Public Function PrepareToDelete() As Boolean Implements IDtm.PrepareToDelete
            Return False
        End Function

        Public Function PrepareToReleaseCommunication() As Boolean Implements IDtm.PrepareToReleaseCommunication
            Return False
        End Function

        Public Function PrivateDialogEnabled(ByVal enabled As Boolean) As Boolean Implements IDtm.PrivateDialogEnabled
            Return False
        End Function

        Public Function ReleaseCommunication() As Boolean Implements IDtm.ReleaseCommunication
            Return False
        End Function

        Public Function SetCommunication(ByVal communication As IFdtCommunication) As Boolean Implements IDtm.SetCommunication
            Return False
        End Function

        Public Function SetLanguage(ByVal languageId As Integer) As Boolean Implements IDtm.SetLanguage
            Return False
        End Function
    End Class

    ''' <summary>
    ''' A full FDT 1.2.1 DTM: adds IDtm2, IDtmInformation2 and IDtmOnlineParameter.
    ''' </summary>
    <ProgId("StubDtm.Full")>
    Public Class clsFullDtm
        Inherits clsPlainDtm
        Implements IDtm2
        Implements IDtmInformation2
        Implements IDtmOnlineParameter

        Public Function Environment2(ByVal systemTag As String, ByVal container As IFdtContainer, ByVal frameInfo As String) As Boolean Implements IDtm2.Environment2
            Return Environment(systemTag, container)
        End Function

        ''' <summary>
        ''' Names the protocol and the device type of the request.
        ''' </summary>
        Public Function GetDeviceIdentificationInformation(ByVal request As String, ByVal protocolId As String) As String Implements IDtmInformation2.GetDeviceIdentificationInformation
            Dim xml As New clsXml
            xml.XmlStream = request
            Return "<DeviceIdentification protocolId=""" & protocolId & """ deviceType=""" & xml.GetInformation("x:FDT/fdt:DtmDeviceType/fdt:VersionInformation/name", Nothing) & """/>"
        End Function

        Public Function SetSystemGuiLabel(ByVal systemGuiLabel As String) As Boolean Implements IDtm2.SetSystemGuiLabel
            Return False
        End Function

        Public Function UploadRequest(ByVal invokeId As String, ByVal parameterPath As String) As Boolean Implements IDtmOnlineParameter.UploadRequest
            Return False
        End Function

        Public Function DownloadRequest(ByVal invokeId As String, ByVal parameterPath As String) As Boolean Implements IDtmOnlineParameter.DownloadRequest
            Return False
        End Function

        Public Function CancelAction(ByVal invokeId As String) As Boolean Implements IDtmOnlineParameter.CancelAction
            Return False
        End Function
    End Class

End Namespace
