' Implements the frame side of FDT, answering container requests and receiving DTM events. Every
' callback has the same shape: a TraceCallbackFDTIn/TraceCallbackFDTOut pair around its work,
' inside a Try whose Catch passes the exception to ShowExeption, so no exception returns to the
' calling DTM. Only a few callbacks do real work. GetXmlSchemaPath reads the global PACTware
' object, OnErrorMessage forwards errors to the scan through PWDO, and OnPreparedToRelease frees
' DTMs that GetDummyTag registered. Dataset locks and save requests are granted without keeping
' any state.
Imports System.Collections.Generic

Imports Jigfdt
Imports PWID
Imports PWUtil4

Public Class clsFDTContainer
    Implements Fdt100.IFdtContainer
    Implements Fdt100.IDtmEvents
    Implements Fdt100.IDtmEvents2

    ''' <summary>
    ''' Holds dummy DTM objects keyed by the tag that GetDummyTag gave them. An entry stays until
    ''' OnPreparedToRelease or RemoveDummyTag drops it.
    ''' </summary>
    Private m_DummyDtmCol As clsCollection
    ''' <summary>
    ''' Starts at 0 and only counts down, so the tags one container issues never repeat.
    ''' </summary>
    Private m_DummyDtmNextTag As Integer

    ' ---------------------------------------------------------------
    Public Sub New()
        m_DummyDtmCol = New clsCollection
    End Sub

    Friend Function GetDummyTag(ByVal dtm As Object) As String
        ' The counter is decremented before use, so the first call yields Str(-1) = "-1" and the
        ' next yields "-2". Because every call takes a fresh number, Add never meets a duplicate
        ' key.
        m_DummyDtmNextTag -= 1
        GetDummyTag = Str(m_DummyDtmNextTag)
        m_DummyDtmCol.Add(dtm, GetDummyTag)
    End Function

    ''' <summary>
    ''' Drops the registration for systemtag, so OnPreparedToRelease will no longer release that
    ''' object.
    ''' </summary>
    Friend Sub RemoveDummyTag(ByVal systemtag As String)
        m_DummyDtmCol.Remove(systemtag)
    End Sub

    ' ---------------------------------------------------------------
    '#Region "IFdtContainer Members"

    Public Function GetXmlSchemaPath() As String Implements Fdt100.IFdtContainer.GetXmlSchemaPath
        GetXmlSchemaPath = ""
        Try
            TraceCallbackFDTIn("IFdtContainer->GetXmlSchemaPath")

            ' If PACTware is Nothing, this access throws, the error is reported, and the empty
            ' string set above is returned.
            GetXmlSchemaPath = PACTware.XMLSchemaPath

            TraceCallbackFDTOut("IFdtContainer->GetXmlSchemaPath")
        Catch ex As Exception

            ' ShowExeption reads its caller's stack frame, so the report names this method as the
            ' one that failed.
            ShowExeption(ex)
        End Try
    End Function

    ''' <summary>
    ''' Like SaveRequest and UnlockDataSet below, this grants every request. The trace calls catch
    ''' their own errors, so the True assignment is always reached, and no lock state is kept for
    ''' systemTag.
    ''' </summary>
    Public Function LockDataSet(ByVal systemTag As String) As Boolean Implements Fdt100.IFdtContainer.LockDataSet
        LockDataSet = False
        Try
            TraceCallbackFDTIn("IFdtContainer->LockDataSet")

            LockDataSet = True

            TraceCallbackFDTOut("IFdtContainer->LockDataSet")
        Catch ex As Exception

            ShowExeption(ex)
        End Try
    End Function

    Public Function SaveRequest(ByVal systemTag As String) As Boolean Implements Fdt100.IFdtContainer.SaveRequest
        SaveRequest = False
        Try
            TraceCallbackFDTIn("IFdtContainer->SaveRequest")


            SaveRequest = True

            TraceCallbackFDTOut("IFdtContainer->SaveRequest")
        Catch ex As Exception

            ShowExeption(ex)
        End Try
    End Function

    Public Function UnlockDataSet(ByVal systemTag As String) As Boolean Implements Fdt100.IFdtContainer.UnlockDataSet
        UnlockDataSet = False
        Try
            TraceCallbackFDTIn("IFdtContainer->UnlockDataSet")

            UnlockDataSet = True

            TraceCallbackFDTOut("IFdtContainer->UnlockDataSet")
        Catch ex As Exception

            ShowExeption(ex)
        End Try
    End Function

    '#End Region

    ' ---------------------------------------------------------------
    '#Region "IDtmEvents Members"

    Public Sub OnApplicationClosed(ByVal invokeId As String) Implements Fdt100.IDtmEvents.OnApplicationClosed
        ' This handler and the other event handlers below, apart from OnErrorMessage and
        ' OnPreparedToRelease, only write the entry and exit trace. The event is otherwise
        ' ignored.
        Try
            TraceCallbackFDTIn("IDtmEvents->OnApplicationClosed")
            TraceCallbackFDTOut("IDtmEvents->OnApplicationClosed")
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnChannelFunctionChanged(ByVal systemTag As String, ByVal channelPath As String) Implements Fdt100.IDtmEvents.OnChannelFunctionChanged
        Try
            TraceCallbackFDTIn("IDtmEvents->OnChannelFunctionChanged")
            TraceCallbackFDTOut("IDtmEvents->OnChannelFunctionChanged")
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnDownloadFinished(ByVal invokeId As String, ByVal success As Boolean) Implements Fdt100.IDtmEvents.OnDownloadFinished
        Try
            TraceCallbackFDTIn("IDtmEvents->OnDownloadFinished")
            TraceCallbackFDTOut("IDtmEvents->OnDownloadFinished")
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnErrorMessage(ByVal systemTag As String, ByVal errorMessage As String) Implements Fdt100.IDtmEvents.OnErrorMessage
        Try
            TraceCallbackFDTIn("IDtmEvents->OnErrorMessage")


            ' Normalises line ends. A CR LF pair first becomes CR CR LF and then collapses back to
            ' CR LF, while a lone LF ends up as CR LF.
            errorMessage = Replace(Replace(errorMessage, vbLf, vbCrLf), vbCr & vbCr, vbCr)
            ' Needs PWDO to be set, as it is during CreateCatalogue. Otherwise this call throws
            ' and the error goes to ShowExeption instead of the scan.
            PWDO.ShowError("Tag: " & systemTag & " Error: " & errorMessage)
            ShowData(PROT_ERROR, "Tag: " & systemTag & " Error: " & errorMessage)

            TraceCallbackFDTOut("IDtmEvents->OnErrorMessage")
        Catch ex As Exception

            ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnFunctionChanged(ByVal systemTag As String) Implements Fdt100.IDtmEvents.OnFunctionChanged
        Try
            TraceCallbackFDTIn("IDtmEvents->OnFunctionChanged")


            TraceCallbackFDTOut("IDtmEvents->OnFunctionChanged")
        Catch ex As Exception

            ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnInvokedFunctionFinished(ByVal invokeId As String, ByVal success As Boolean) Implements Fdt100.IDtmEvents.OnInvokedFunctionFinished
        Try
            TraceCallbackFDTIn("IDtmEvents->OnInvokedFunctionFinished")
            TraceCallbackFDTOut("IDtmEvents->OnInvokedFunctionFinished")
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnNavigation(ByVal systemTag As String) Implements Fdt100.IDtmEvents.OnNavigation
        Try
            TraceCallbackFDTIn("IDtmEvents->OnNavigation")

            TraceCallbackFDTOut("IDtmEvents->OnNavigation")
        Catch ex As Exception

            ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnOnlineStateChanged(ByVal systemTag As String, ByVal onlineState As Boolean) Implements Fdt100.IDtmEvents.OnOnlineStateChanged
        Try
            TraceCallbackFDTIn("IDtmEvents->OnOnlineStateChanged")
            TraceCallbackFDTOut("IDtmEvents->OnOnlineStateChanged")
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnParameterChanged(ByVal systemTag As String, ByVal parameter As String) Implements Fdt100.IDtmEvents.OnParameterChanged
        Try
            TraceCallbackFDTIn("IDtmEvents->OnParameterChanged")
            TraceCallbackFDTOut("IDtmEvents->OnParameterChanged")
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnPreparedToRelease(ByVal systemTag As String) Implements Fdt100.IDtmEvents.OnPreparedToRelease
        Try
            TraceCallbackFDTIn("IDtmEvents->OnPreparedToRelease")
            Dim dummydtm As Fdt100.IDtm

            Try
                ' Any failure of the lookup counts as "not a dummy DTM", so tags that GetDummyTag
                ' never issued are ignored here.
                dummydtm = m_DummyDtmCol.Item(systemTag)
            Catch ex As Exception
                dummydtm = Nothing
            End Try

            If dummydtm IsNot Nothing Then
                ' The object is released and then removed from the collection, so a later event
                ' for the same tag finds nothing and cannot release it twice.
                modFDT12Utils.ReleaseComDtm(dummydtm)
                m_DummyDtmCol.Remove(systemTag)
                dummydtm = Nothing
            End If

            TraceCallbackFDTOut("IDtmEvents->OnPreparedToRelease")
        Catch ex As Exception

            ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnPreparedToReleaseCommunication(ByVal systemTag As String) Implements Fdt100.IDtmEvents.OnPreparedToReleaseCommunication
        Try
            TraceCallbackFDTIn("IDtmEvents->OnPreparedToReleaseCommunication")

            TraceCallbackFDTOut("IDtmEvents->OnPreparedToReleaseCommunication")
        Catch ex As Exception

            ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnPrint(ByVal systemTag As String, ByVal functionCall As String) Implements Fdt100.IDtmEvents.OnPrint
        Try
            TraceCallbackFDTIn("IDtmEvents->OnPrint")
            TraceCallbackFDTOut("IDtmEvents->OnPrint")
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub


    Public Sub OnProgress(ByVal systemTag As String, ByVal title As String, ByVal percent As Short, ByVal show As Boolean) Implements Fdt100.IDtmEvents.OnProgress
        Try
            TraceCallbackFDTIn("IDtmEvents->OnProgress")
            TraceCallbackFDTOut("IDtmEvents->OnProgress")
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnScanResponse(ByVal invokeId As String, ByVal response As String) Implements Fdt100.IDtmEvents.OnScanResponse
        Try
            TraceCallbackFDTIn("IDtmEvents->OnScanResponse")
            TraceCallbackFDTOut("IDtmEvents->OnScanResponse")
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnUploadFinished(ByVal invokeId As String, ByVal success As Boolean) Implements Fdt100.IDtmEvents.OnUploadFinished
        Try
            ' The only trace here that carries event arguments, giving for example "InvokeId=7,
            ' Success=False".
            TraceCallbackFDTIn("IDtmEvents->OnUploadFinished InvokeId=" & invokeId & ", Success=" & success.ToString)
            TraceCallbackFDTOut("IDtmEvents->OnUploadFinished")
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    '#End Region

    ' ---------------------------------------------------------------
    '#Region "IDtmEvents2"
    Public Sub OnStateChanged(ByVal systemTag As String, ByVal xmldoc As String) Implements Fdt100.IDtmEvents2.OnStateChanged
        Try
            ' IDtmEvents2 state changes are traced and ignored, like the events above.
            TraceCallbackFDTIn("IDtmEvents2->OnStateChanged")
            TraceCallbackFDTOut("IDtmEvents2->OnStateChanged")
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    '#End Region

End Class
