' Wraps outgoing FDT calls that the frame makes on DTMs, channels and their ActiveX controls in
' one shape: trace and count the entry, cast the passed object to the FDT interface the call
' needs, make the call inside Try/Catch, then trace and uncount the exit. Exceptions from the cast
' or the call are caught and turned into a False, empty-string or Nothing result plus a message in
' the optional ByRef errstr, and most wrappers also report them through ShowData with PROT_ERROR.
' The private counter m_FDTStackDepth is raised in TraceFDTIn, lowered in TraceFDTOut and exposed
' as FDTCallActive, so other code can tell whether it is running inside such a call, including
' nested calls made while a DTM calls back. The project node argument is used only for tracing and
' error attribution.
Imports Jigfdt.Fdt100
Imports System.Windows.Forms
Imports PWID
Imports System.Runtime.InteropServices

Module modFdtCall

    ''' <summary>
    ''' Count of wrapper calls currently in progress. It starts at 0, so FDTCallActive is False
    ''' until the first wrapper runs. Calls can nest: if a DTM calls back into the frame during
    ''' Config and that path then calls SetParameters, the count goes 0→1→2 and back 2→1→0, and
    ''' FDTCallActive stays True for the whole span.
    ''' </summary>
    Private m_FDTStackDepth As Int32 = 0

    ''' <summary>
    ''' Tests depth &gt; 0 rather than = 1, so a nested call still counts as active.
    ''' </summary>
    Public ReadOnly Property FDTCallActive() As Boolean
        Get
            Return (m_FDTStackDepth > 0)
        End Get
    End Property

    ''' <summary>
    ''' Entry half of the trace pair, used by every wrapper below except SetChildrenAddresses, and
    ''' only conditionally in GetChannels and ExitApplication. The increment comes before the trace,
    ''' so the depth already counts this call while modDebug logs it. Interlocked makes the update
    ''' atomic, so wrappers running at the same time cannot lose a count.
    ''' </summary>
    Private Sub TraceFDTIn(ByVal text As String, Optional ByVal dest As IPACTwareProjectNode = Nothing)
        Threading.Interlocked.Increment(m_FDTStackDepth)
        modDebug.TraceFDTIn(text, dest)
    End Sub

    ''' <summary>
    ''' Exit half of the pair; each wrapper that called TraceFDTIn calls this once after its Try
    ''' block, so the depth drops back even when the FDT call threw and was caught. It is Public
    ''' while TraceFDTIn is Private, so a call from outside this module also lowers the shared
    ''' count.
    ''' </summary>
    Public Sub TraceFDTOut(ByVal text As String, Optional ByVal dest As IPACTwareProjectNode = Nothing)
        Threading.Interlocked.Decrement(m_FDTStackDepth)
        modDebug.TraceFDTOut(text, dest)
    End Sub

    ''' <summary>
    ''' Passes the user info string to IDtm.Config. This is the pattern most wrappers below share.
    ''' The Object argument is cast with CType inside the Try, so three cases end in the same Catch:
    ''' an object that does not implement the interface (InvalidCastException), a Nothing object
    ''' (the call hits a null reference), and an exception raised by the DTM itself. The result is
    ''' then False, errstr holds "Error in IDtm-&gt;Config (" plus ex.Message plus ")", and that
    ''' text goes to ShowData for this node. On success errstr is reset to empty.
    ''' </summary>
    Public Function Config(ByVal node As IPACTwareProjectNode, _
                           ByVal dtm As Object, _
                           ByVal userinfo As String, _
                           Optional ByRef errstr As String = "") As Boolean

        Dim rvalue As Boolean = False

        TraceFDTIn("IDtm->Config", node)
        Try
            rvalue = CType(dtm, IDtm).Config(userinfo)
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in IDtm->Config (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, node)
            rvalue = False
        End Try
        ' The result is appended to the exit trace; after a caught exception, for example, the
        ' trace reads "IDtm->Config RETURN: False".
        TraceFDTOut("IDtm->Config RETURN: " & rvalue.ToString, node)
        Return rvalue

    End Function

    ''' <summary>
    ''' Hands the DTM its system tag and the container it works in through IDtm.Environment.
    ''' Failures follow the Config pattern, with the error attributed to node in ShowData.
    ''' </summary>
    Public Function Environment(ByVal node As IPACTwareProjectNode, _
                           ByVal dtm As Object, _
                           ByVal systemtag As String, _
                           ByVal container As IFdtContainer, _
                           Optional ByRef errstr As String = "") As Boolean

        Dim rvalue As Boolean = False

        TraceFDTIn("IDtm->Environment", node)
        Try
            rvalue = CType(dtm, IDtm).Environment(systemtag, container)
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in IDtm->Environment (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, node)
            rvalue = False
        End Try
        TraceFDTOut("IDtm->Environment RETURN: " & rvalue.ToString, node)
        Return rvalue

    End Function

    ''' <summary>
    ''' Returns the string produced by IDtm.GetFunctions for the given operation state. Any failure
    ''' yields "", so only errstr tells a thrown call apart from a DTM that returned an empty
    ''' string. The exit trace carries no result.
    ''' </summary>
    Public Function GetFunctions(ByVal node As IPACTwareProjectNode, _
                           ByVal dtm As Object, _
                           ByVal operationstate As String, _
                           Optional ByRef errstr As String = "") As String

        Dim rvalue As String = ""

        TraceFDTIn("IDtm->GetFunctions", node)
        Try
            rvalue = CType(dtm, IDtm).GetFunctions(operationstate)
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in IDtm->GetFunctions (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, node)
            rvalue = ""
        End Try
        TraceFDTOut("IDtm->GetFunctions", node)
        Return rvalue

    End Function

    ''' <summary>
    ''' Calls IDtm.InitNew with the device type. It returns the DTM's answer, or False with errstr
    ''' set if the cast or call threw.
    ''' </summary>
    Public Function InitNew(ByVal node As IPACTwareProjectNode, _
                           ByVal dtm As Object, _
                           ByVal devicetype As String, _
                           Optional ByRef errstr As String = "") As Boolean


        Dim rvalue As Boolean = False
        TraceFDTIn("IDtm->InitNew", node)
        Try
            rvalue = CType(dtm, IDtm).InitNew(devicetype)
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in IDtm->InitNew (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, node)
            rvalue = False
        End Try
        TraceFDTOut("IDtm->InitNew RETURN: " & rvalue.ToString, node)
        Return rvalue

    End Function

    ''' <summary>
    ''' dtm is already typed IDtm here, so no cast happens; a Nothing dtm still lands in the Catch
    ''' through the null reference. invokeid and functioncall are passed unchanged.
    ''' </summary>
    Public Function InvokeFunctionRequest(ByVal node As IPACTwareProjectNode, _
                           ByVal dtm As IDtm, _
                           ByVal invokeid As String, _
                           ByVal functioncall As String, _
                           Optional ByRef errstr As String = "") As Boolean


        Dim rvalue As Boolean = False
        TraceFDTIn("IDtm->InvokeFunctionRequest", node)
        Try
            rvalue = dtm.InvokeFunctionRequest(invokeid, functioncall)
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in IDtm->InvokeFunctionRequest (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, node)
            rvalue = False
        End Try
        TraceFDTOut("IDtm->InvokeFunctionRequest RETURN: " & rvalue.ToString, node)
        Return rvalue

    End Function

    ''' <summary>
    ''' Calls IDtm.PrepareToDelete and logs any exception against node. The errstr prefix here is
    ''' "Error in Dtm.", not "Error in IDtm-&gt;".
    ''' </summary>
    Public Function PrepareToDelete(ByVal node As IPACTwareProjectNode, _
                           ByVal dtm As Object, _
                           Optional ByRef errstr As String = "") As Boolean


        Dim rvalue As Boolean = False
        TraceFDTIn("IDtm->PrepareToDelete", node)
        Try
            rvalue = CType(dtm, IDtm).PrepareToDelete()
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in Dtm.PrepareToDelete (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, node)
            rvalue = False
        End Try
        TraceFDTOut("IDtm->PrepareToDelete RETURN: " & rvalue.ToString, node)
        Return rvalue

    End Function

    ''' <summary>
    ''' Unlike the wrappers above, this one writes errstr only in the Catch, so on success errstr
    ''' keeps whatever the caller passed in. Use the Boolean result to decide success. The same
    ''' holds for PrepareToReleaseCommunication and ReleaseCommunication below.
    ''' </summary>
    Public Function PrepareToRelease(ByVal node As IPACTwareProjectNode, _
                           ByVal dtm As Object, _
                           Optional ByRef errstr As String = "") As Boolean


        Dim rvalue As Boolean = False
        TraceFDTIn("IDtm->PrepareToRelease", node)
        Try
            rvalue = CType(dtm, IDtm).PrepareToRelease()
        Catch ex As System.Exception
            errstr = "Error in Dtm.PrepareToRelease (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, node)
            rvalue = False
        End Try
        TraceFDTOut("IDtm->PrepareToRelease RETURN: " & rvalue.ToString, node)
        Return rvalue

    End Function

    ''' <summary>
    ''' Calls IDtm.PrepareToReleaseCommunication. As in PrepareToRelease, errstr is written only
    ''' when the call throws.
    ''' </summary>
    Public Function PrepareToReleaseCommunication(ByVal node As IPACTwareProjectNode, _
                           ByVal dtm As Object, _
                           Optional ByRef errstr As String = "") As Boolean


        Dim rvalue As Boolean = False
        TraceFDTIn("IDtm->PrepareToReleaseCommunication", node)
        Try
            rvalue = CType(dtm, IDtm).PrepareToReleaseCommunication()
        Catch ex As System.Exception
            errstr = "Error in Dtm.PrepareToReleaseCommunication. (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, node)
            rvalue = False
        End Try
        TraceFDTOut("IDtm->PrepareToReleaseCommunication RETURN: " & rvalue.ToString, node)
        Return rvalue

    End Function

    ''' <summary>
    ''' Forwards the enabled flag to IDtm.PrivateDialogEnabled and returns the DTM's answer, or
    ''' False if the call threw.
    ''' </summary>
    Public Function PrivateDialogEnabled(ByVal node As IPACTwareProjectNode, _
                           ByVal dtm As Object, _
                           ByVal enabled As Boolean, _
                           Optional ByRef errstr As String = "") As Boolean


        Dim rvalue As Boolean = False
        TraceFDTIn("IDtm->PrivateDialogEnabled", node)
        Try
            rvalue = CType(dtm, IDtm).PrivateDialogEnabled(enabled)
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in IDtm->PrivateDialogEnabled (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, node)
            rvalue = False
        End Try
        TraceFDTOut("IDtm->PrivateDialogEnabled RETURN: " & rvalue.ToString, node)
        Return rvalue

    End Function

    ''' <summary>
    ''' Calls IDtm.ReleaseCommunication. The result is False on exception, and errstr is left
    ''' unchanged on success.
    ''' </summary>
    Public Function ReleaseCommunication(ByVal node As IPACTwareProjectNode, _
                           ByVal dtm As Object, _
                           Optional ByRef errstr As String = "") As Boolean


        Dim rvalue As Boolean = False
        TraceFDTIn("IDtm->ReleaseCommunication", node)
        Try
            rvalue = CType(dtm, IDtm).ReleaseCommunication()
        Catch ex As System.Exception
            errstr = "Error in Dtm.ReleaseCommunication. (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, node)
            rvalue = False
        End Try
        TraceFDTOut("IDtm->ReleaseCommunication RETURN: " & rvalue.ToString, node)
        Return rvalue

    End Function

    ''' <summary>
    ''' Passes the IFdtCommunication object to the DTM through IDtm.SetCommunication. The
    ''' communication argument is not checked here, so a Nothing value reaches the DTM as is.
    ''' </summary>
    Public Function SetCommunication(ByVal node As IPACTwareProjectNode, _
                           ByVal dtm As Object, _
                           ByVal communication As IFdtCommunication, _
                           Optional ByRef errstr As String = "") As Boolean


        Dim rvalue As Boolean = False
        TraceFDTIn("IDtm->SetCommunication", node)
        Try
            rvalue = CType(dtm, IDtm).SetCommunication(communication)
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in IDtm->SetCommunication (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, node)
            rvalue = False
        End Try
        TraceFDTOut("IDtm->SetCommunication RETURN: " & rvalue.ToString, node)
        Return rvalue

    End Function

    ''' <summary>
    ''' rvalue has no initializer, but a VB Boolean defaults to False, so every path returns a
    ''' defined value. This error text starts with "Exception in FDT call" rather than "Error in".
    ''' </summary>
    Public Function SetLanguage(ByVal node As IPACTwareProjectNode, _
                           ByVal dtm As Object, _
                           ByVal languageid As Integer, _
                           Optional ByRef errstr As String = "") As Boolean

        Dim rvalue As Boolean

        TraceFDTIn("IDtm->SetLanguage", node)
        Try

            rvalue = CType(dtm, IDtm).SetLanguage(languageid)
            errstr = ""
        Catch ex As System.Exception
            errstr = "Exception in FDT call IDtm->SetLanguage. (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, node)
            rvalue = False
        End Try
        TraceFDTOut("IDtm->SetLanguage RETURN: " & rvalue.ToString, node)
        Return rvalue

    End Function

    ''' <summary>
    ''' Calls IDtm2.Environment2, which adds frameInfo to what Environment passes. dtm is typed
    ''' IDtm2, so the caller must cast it first. ShowData receives Nothing instead of node, so the
    ''' error is not tied to a project node, and the exit trace omits the result.
    ''' </summary>
    Public Function Environment2(ByVal node As IPACTwareProjectNode, _
                           ByVal dtm As IDtm2, _
                           ByVal systemTag As String, _
                           ByVal container As IFdtContainer, _
                           ByVal frameInfo As String, _
                           Optional ByRef errstr As String = "") As Boolean

        Dim rvalue As Boolean

        TraceFDTIn("IDtm2->Environment2", node)
        Try
            rvalue = dtm.Environment2(systemTag, container, frameInfo)
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in IDtm2->Environment2 (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, Nothing)
            rvalue = False
        End Try
        TraceFDTOut("IDtm2->Environment2", node)
        Return rvalue

    End Function

    ''' <summary>
    ''' Sends the label through IDtm2.SetSystemGuiLabel. Error routing is the same as in
    ''' Environment2: not attributed to the node, and the result is not traced.
    ''' </summary>
    Public Function SetSystemGuiLabel(ByVal node As IPACTwareProjectNode, _
                           ByVal dtm As IDtm2, _
                           ByVal systemGuiLabel As String, _
                           Optional ByRef errstr As String = "") As Boolean

        Dim rvalue As Boolean

        TraceFDTIn("IDtm2->SetSystemGuiLabel", node)
        Try
            rvalue = dtm.SetSystemGuiLabel(systemGuiLabel)
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in IDtm2->SetSystemGuiLabel (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, Nothing)
            rvalue = False
        End Try
        TraceFDTOut("IDtm2->SetSystemGuiLabel", node)
        Return rvalue

    End Function

    ''' <summary>
    ''' The cast is applied to activexobj, not dtm. The ActiveX control must implement
    ''' IDtmActiveXControl, and the DTM is handed to its Init as the third argument along with
    ''' invokeid and functioncall.
    ''' </summary>
    Public Function ActiveXControl_Init(ByVal projnod As IPACTwareProjectNode, _
                           ByVal dtm As IDtm, _
                           ByVal activexobj As Object, _
                           ByVal invokeid As String, _
                           ByVal functioncall As String, _
                           Optional ByRef errstr As String = "") As Boolean

        Dim rvalue As Boolean

        TraceFDTIn("IDtmActiveXControl->Init", projnod)
        Try
            rvalue = CType(activexobj, IDtmActiveXControl).Init(invokeid, functioncall, dtm)
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in IDtmActiveXControl->Init (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, Nothing)
            rvalue = False
        End Try
        TraceFDTOut("IDtmActiveXControl->Init", projnod)
        Return rvalue

    End Function

    ''' <summary>
    ''' Calls PrepareToRelease on the control object cast to IDtmActiveXControl. The result is False
    ''' if the object lacks that interface or the call throws.
    ''' </summary>
    Public Function ActiveXControl_PrepareToRelease(ByVal projnod As IPACTwareProjectNode, _
                           ByVal activexobj As Object, _
                           Optional ByRef errstr As String = "") As Boolean

        Dim rvalue As Boolean

        TraceFDTIn("IDtmActiveXControl->PrepareToRelease", projnod)
        Try
            rvalue = CType(activexobj, IDtmActiveXControl).PrepareToRelease
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in IDtmActiveXControl->PrepareToRelease (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, Nothing)
            rvalue = False
        End Try
        TraceFDTOut("IDtmActiveXControl->PrepareToRelease", projnod)
        Return rvalue

    End Function

    ''' <summary>
    ''' Casts the IDtm to IDtmActiveXInformation and asks for the ProgId matching funccallstr; a DTM
    ''' without that interface is caught and yields "". On failure errstr gets only ex.Message with
    ''' no prefix, while the prefixed text goes to ShowData. On success errstr is not touched.
    ''' </summary>
    Public Function GetActiveXProgId(ByVal projnod As IPACTwareProjectNode, _
                           ByVal dtm As IDtm, _
                           ByVal funccallstr As String, _
                           Optional ByRef errstr As String = "") As String

        Dim installstr As String

        TraceFDTIn("IDtmActiveXInformation->GetActiveXProgId", projnod)
        Try

            installstr = CType(dtm, IDtmActiveXInformation).GetActiveXProgId(funccallstr)

        Catch ex As System.Exception
            errstr = ex.Message
            ShowData(PROT_ERROR, "Exception in FDT call IDtmActiveXInformation->GetActiveXProgId. (" & errstr & ")", Nothing, Nothing)
            installstr = ""
        End Try
        TraceFDTOut("IDtmActiveXInformation->GetActiveXProgId", projnod)
        Return installstr

    End Function

    ''' <summary>
    ''' Checks TypeOf before casting, unlike the cast-and-catch wrappers. An object without
    ''' IDtmChannel returns Nothing with errstr empty, and it neither traces nor changes the depth.
    ''' Nothing with a non-empty errstr means the GetChannels call itself threw. Callers must handle
    ''' a Nothing collection on both paths.
    ''' </summary>
    Friend Function GetChannels(ByVal projnod As IPACTwareProjectNode, _
                           ByVal chobj As Object, _
                           Optional ByRef errstr As String = "") As IFdtChannelCollection

        Dim chcol As IFdtChannelCollection = Nothing

        errstr = ""
        If TypeOf chobj Is IDtmChannel Then
            TraceFDTIn("IDtmChannel->GetChannels", projnod)
            Try
                chcol = CType(chobj, IDtmChannel).GetChannels()
            Catch ex As System.Exception
                errstr = ex.Message
                ShowData(PROT_ERROR, "Exception in FDT call IDtmChannel->GetChannels. (" & errstr & ")", Nothing, Nothing)
                chcol = Nothing
            End Try
            TraceFDTOut("IDtmChannel->GetChannels", projnod)
        End If
        Return chcol

    End Function

    ''' <summary>
    ''' Casts the IDtm to IDtmApplication and passes invokeid, functioncall and windowtitle
    ''' unchanged. There is no TypeOf check here, unlike ExitApplication; a DTM lacking the
    ''' interface fails in the cast and returns False.
    ''' </summary>
    Public Function StartApplication(ByVal projnod As IPACTwareProjectNode, _
                           ByVal dtm As IDtm, _
                           ByVal invokeid As String, _
                           ByVal functioncall As String, _
                           ByVal windowtitle As String, _
                           Optional ByRef errstr As String = "") As Boolean

        Dim rvalue As Boolean
        TraceFDTIn("IDtmApplication->StartApplication", projnod)
        Try

            rvalue = CType(dtm, IDtmApplication).StartApplication(invokeid, functioncall, windowtitle)
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in IDtmApplication->StartApplication (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, Nothing)
            rvalue = False
        End Try
        TraceFDTOut("IDtmApplication->StartApplication", projnod)
        Return rvalue


    End Function

    ''' <summary>
    ''' Returns the IDtmInformation.GetInformation string, or "" if the cast or call fails. errstr
    ''' receives only ex.Message and is not cleared on success.
    ''' </summary>
    Public Function GetInformation(ByVal projnod As IPACTwareProjectNode, _
                           ByVal dtm As IDtm, _
                           Optional ByRef errstr As String = "") As String

        Dim rvalue As String

        TraceFDTIn("IDtmInformation->GetInformation", projnod)
        Try
            rvalue = CType(dtm, IDtmInformation).GetInformation()

        Catch ex As System.Exception
            errstr = ex.Message
            ShowData(PROT_ERROR, "Exception in FDT call IDtmInformation->GetInformation. (" & errstr & ")", Nothing, Nothing)
            rvalue = ""
        End Try
        TraceFDTOut("IDtmInformation->GetInformation", projnod)
        Return rvalue

    End Function

    ''' <summary>
    ''' Casts to IDtmInformation2 and passes request and protid unchanged. Result and errstr follow
    ''' the GetInformation rules: "" on failure, with errstr written only then.
    ''' </summary>
    Public Function GetDeviceIdentificiationInformation(ByVal projnod As IPACTwareProjectNode, _
                           ByVal dtm As IDtm, _
                           ByVal request As String, _
                           ByVal protid As String, _
                           Optional ByRef errstr As String = "") As String


        Dim rvalue As String

        TraceFDTIn("IDtmInformation2->GetDeviceIdentificiationInformation", projnod)
        Try
            rvalue = CType(dtm, IDtmInformation2).GetDeviceIdentificationInformation(request, protid)
        Catch ex As System.Exception
            errstr = ex.Message
            ShowData(PROT_ERROR, "Exception in FDT call IDtmInformation2->GetDeviceIdentificiationInformation. (" & errstr & ")", Nothing, Nothing)
            rvalue = ""
        End Try
        TraceFDTOut("IDtmInformation2->GetDeviceIdentificiationInformation", projnod)
        Return rvalue


    End Function

    ''' <summary>
    ''' invokeid is written into the entry trace, so the log shows which request each upload belongs
    ''' to. Unlike most wrappers, a failure here is not sent to ShowData. It surfaces only through
    ''' the False result and errstr, and errstr is not cleared on success.
    ''' </summary>
    Public Function UploadRequest(ByVal projnod As IPACTwareProjectNode, _
                           ByVal dtm As Object, _
                           ByVal invokeid As String, _
                           ByVal parameterpath As String, _
                           Optional ByRef errstr As String = "") As Boolean

        Dim rvalue As Boolean

        TraceFDTIn("IDtmOnlineParameter->UploadRequest InvokeId = " & invokeid, projnod)
        Try
            rvalue = CType(dtm, IDtmOnlineParameter).UploadRequest(invokeid, parameterpath)
        Catch ex As System.Exception
            errstr = "Error in IDtmOnlineParameter->UploadRequest. (" & ex.Message & ")"
            rvalue = False
        End Try
        TraceFDTOut("IDtmOnlineParameter->UploadRequest RETURN: " & rvalue.ToString, projnod)
        Return rvalue

    End Function

    ''' <summary>
    ''' Same shape as UploadRequest with DownloadRequest. dtm is typed IDtm but is still cast to
    ''' IDtmOnlineParameter, so a DTM without that interface returns False.
    ''' </summary>
    Public Function DownloadRequest(ByVal projnod As IPACTwareProjectNode, _
                           ByVal dtm As IDtm, _
                           ByVal invokeid As String, _
                           ByVal parameterpath As String, _
                           Optional ByRef errstr As String = "") As Boolean

        Dim rvalue As Boolean

        TraceFDTIn("IDtmOnlineParameter->DownloadRequest InvokeId = " & invokeid, projnod)
        Try
            rvalue = CType(dtm, IDtmOnlineParameter).DownloadRequest(invokeid, parameterpath)
        Catch ex As System.Exception
            errstr = "Error in IDtmOnlineParameter->DownloadRequest. (" & ex.Message & ")"
            rvalue = False
        End Try
        TraceFDTOut("IDtmOnlineParameter->DownloadRequest RETURN: " & rvalue.ToString, projnod)
        Return rvalue

    End Function

    ''' <summary>
    ''' Cancels the online-parameter action identified by invokeid. As with Upload/DownloadRequest,
    ''' failures show up only in the result and errstr, not in ShowData.
    ''' </summary>
    Public Function CancelAction(ByVal projnod As IPACTwareProjectNode, _
                           ByVal dtm As Object, _
                           ByVal invokeid As String, _
                           Optional ByRef errstr As String = "") As Boolean

        Dim rvalue As Boolean

        TraceFDTIn("IDtmOnlineParameter->CancelAction", projnod)
        Try
            rvalue = CType(dtm, IDtmOnlineParameter).CancelAction(invokeid)
        Catch ex As System.Exception
            errstr = "Error in IDtmOnlineParameter->CancelAction. (" & ex.Message & ")"
            rvalue = False
        End Try
        TraceFDTOut("IDtmOnlineParameter->CancelAction RETURN: " & rvalue.ToString, projnod)
        Return rvalue

    End Function

    ''' <summary>
    ''' Reads the parameter string at parameterpath through IDtmParameter.GetParameters. It returns
    ''' "" on failure, and the message is also sent to ShowData without a node.
    ''' </summary>
    Public Function GetParameters(ByVal projnode As IPACTwareProjectNode, _
                           ByVal dtm As Object, _
                           ByVal parameterpath As String, _
                           Optional ByRef errstr As String = "") As String

        Dim rvalue As String = ""

        TraceFDTIn("IDtmParameter->GetParameters", projnode)
        Try
            rvalue = CType(dtm, IDtmParameter).GetParameters(parameterpath)
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in IDtmParameter->GetParameters (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, Nothing)
            rvalue = ""
        End Try
        TraceFDTOut("IDtmParameter->GetParameters", projnode)
        Return rvalue

    End Function

    ''' <summary>
    ''' Writes xmldoc to parameterpath through IDtmParameter.SetParameters, passing the string
    ''' through unchecked. The result is False on any exception.
    ''' </summary>
    Public Function SetParameters(ByVal projnode As IPACTwareProjectNode, _
                           ByVal dtm As IDtm, _
                           ByVal parameterpath As String, _
                           ByVal xmldoc As String, _
                           Optional ByRef errstr As String = "") As Boolean

        Dim rvalue As Boolean = False

        TraceFDTIn("IDtmParameter->SetParameters", projnode)
        Try
            rvalue = CType(dtm, IDtmParameter).SetParameters(parameterpath, xmldoc)
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in IDtmParameter->SetParameters (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, Nothing)
            rvalue = False
        End Try
        TraceFDTOut("IDtmParameter->SetParameters", projnode)
        Return rvalue

    End Function

    ''' <summary>
    ''' errstr is cleared up front. On success the method returns the string from
    ''' IFdtCommunication.GetSupportedProtocols. On failure it returns Nothing rather than "", so
    ''' callers must test for Nothing before using string members.
    ''' </summary>
    Friend Function GetSupportedProtocols(ByVal projnod As IPACTwareProjectNode, _
                           ByVal chobj As Object, _
                           Optional ByRef errstr As String = "") As String

        Dim chcol As String = ""

        errstr = ""
        TraceFDTIn("IFdtCommunication->GetSupportedProtocols", projnod)
        Try
            chcol = CType(chobj, IFdtCommunication).GetSupportedProtocols()
        Catch ex As System.Exception
            errstr = ex.Message
            ShowData(PROT_ERROR, "Exception in FDT call IFdtCommunication->GetSupportedProtocols. (" & errstr & ")", Nothing, Nothing)
            chcol = Nothing
        End Try
        TraceFDTOut("IFdtCommunication->GetSupportedProtocols", projnod)

        Return chcol

    End Function

    ''' <summary>
    ''' Same shape as GetSupportedProtocols, for IFdtChannel.GetChannelPath. It returns the channel
    ''' path on success and Nothing on failure, with errstr cleared first.
    ''' </summary>
    Friend Function GetChannelPath(ByVal projnod As IPACTwareProjectNode, _
                           ByVal chobj As Object, _
                           Optional ByRef errstr As String = "") As String

        Dim chpath As String = ""

        errstr = ""
        TraceFDTIn("IFdtChannel->GetChannelPath", projnod)
        Try
            chpath = CType(chobj, IFdtChannel).GetChannelPath()
        Catch ex As System.Exception
            errstr = ex.Message
            ShowData(PROT_ERROR, "Exception in FDT call IFdtChannel->GetChannelPath. (" & errstr & ")", Nothing, Nothing)
            chpath = Nothing
        End Try
        TraceFDTOut("IFdtChannel->GetChannelPath", projnod)

        Return chpath

    End Function

    ''' <summary>
    ''' Channel counterpart of GetActiveXProgId. chobj is typed IFdtChannel and cast to
    ''' IFdtChannelActiveXInformation. The result is "" on failure, and errstr is written only then.
    ''' </summary>
    Public Function GetChannelActiveXProgId(ByVal projnod As IPACTwareProjectNode, _
                           ByVal chobj As IFdtChannel, _
                           ByVal funccallstr As String, _
                           Optional ByRef errstr As String = "") As String

        Dim installstr As String = ""

        TraceFDTIn("IFdtChannelActiveXInformation->GetChannelActiveXProgId", projnod)
        Try
            installstr = CType(chobj, IFdtChannelActiveXInformation).GetChannelActiveXProgId(funccallstr)
        Catch ex As System.Exception
            errstr = ex.Message
            ShowData(PROT_ERROR, "Exception in FDT call IFdtChannelActiveXInformation->GetChannelActiveXProgId. (" & errstr & ")", Nothing, Nothing)
            installstr = ""
        End Try
        TraceFDTOut("IFdtChannelActiveXInformation->GetChannelActiveXProgId", projnod)
        Return installstr

    End Function

    ''' <summary>
    ''' The Catch does not reset functionstring, so a failure returns its initial "". errstr is
    ''' cleared on success and gets a prefixed message on failure.
    ''' </summary>
    Public Function GetChannelFunctions(ByVal projnod As IPACTwareProjectNode, _
                           ByVal chobj As IFdtChannel, _
                           ByVal operationstate As String, _
                           Optional ByRef errstr As String = "") As String

        Dim functionstring As String = ""

        TraceFDTIn("IFdtChannelActiveXInformation->GetChannelFunctions", projnod)
        Try
            functionstring = CType(chobj, IFdtChannelActiveXInformation).GetChannelFunctions(operationstate)
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in IFdtChannelActiveXInformation->GetChannelFunctions (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, Nothing)
        End Try
        TraceFDTOut("IFdtChannelActiveXInformation->GetChannelFunctions", projnod)
        Return functionstring

    End Function

    ''' <summary>
    ''' activexobj is cast to IFdtChannelActiveXControl and receives invokeid and the channel
    ''' object. It returns False if the cast or Init throws.
    ''' </summary>
    Public Function IFdtChannelActiveXControl_Init(ByVal projnod As IPACTwareProjectNode, _
                           ByVal activexobj As Object, _
                           ByVal invokeid As String, _
                           ByVal chobj As IFdtChannel, _
                           Optional ByRef errstr As String = "") As Boolean

        Dim rvalue As Boolean

        TraceFDTIn("IFdtChannelActiveXControl->Init", projnod)
        Try
            rvalue = CType(activexobj, IFdtChannelActiveXControl).Init(invokeid, chobj)
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in IFdtChannelActiveXControl->Init (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, Nothing)
            rvalue = False
        End Try
        TraceFDTOut("IFdtChannelActiveXControl->Init", projnod)
        Return rvalue

    End Function

    ''' <summary>
    ''' Calls PrepareToRelease on a channel ActiveX control. It returns False if activexobj lacks
    ''' IFdtChannelActiveXControl or the call throws.
    ''' </summary>
    Public Function IFdtChannelActiveXControl_PrepareToRelease(ByVal projnod As IPACTwareProjectNode, _
                           ByVal activexobj As Object, _
                           Optional ByRef errstr As String = "") As Boolean

        Dim rvalue As Boolean

        TraceFDTIn("IFdtChannelActiveXControl->PrepareToRelease", projnod)
        Try
            rvalue = CType(activexobj, IFdtChannelActiveXControl).PrepareToRelease
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in IFdtChannelActiveXControl->PrepareToRelease (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, Nothing)
            rvalue = False
        End Try
        TraceFDTOut("IFdtChannelActiveXControl->PrepareToRelease", projnod)
        Return rvalue

    End Function

    ''' <summary>
    ''' Like IFdtChannelActiveXControl_Init, but also passes functioncall. activexobj must implement
    ''' IFdtChannelActiveXControl2; otherwise the cast fails and False is returned.
    ''' </summary>
    Public Function IFdtChannelActiveXControl2_Init2(ByVal projnod As IPACTwareProjectNode, _
                           ByVal activexobj As Object, _
                           ByVal invokeid As String, _
                           ByVal functioncall As String, _
                           ByVal chobj As IFdtChannel, _
                           Optional ByRef errstr As String = "") As Boolean

        Dim rvalue As Boolean

        TraceFDTIn("IFdtChannelActiveXControl2->Init2", projnod)
        Try
            rvalue = CType(activexobj, IFdtChannelActiveXControl2).Init2(invokeid, functioncall, chobj)
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in IFdtChannelActiveXControl2->Init2 (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, Nothing)
            rvalue = False
        End Try
        TraceFDTOut("IFdtChannelActiveXControl2->Init2", projnod)
        Return rvalue

    End Function

    ''' <summary>
    ''' Asks the communication object, through IFdtChannelSubTopology, whether the child with
    ''' childsystemtag may be removed. False covers both a refusal and a failed call; errstr is
    ''' empty after a refusal and set after an exception.
    ''' </summary>
    Public Function ValidateRemoveChild(ByVal projnod As IPACTwareProjectNode, _
                           ByVal communication As Object, _
                           ByVal childsystemtag As String, _
                           Optional ByRef errstr As String = "") As Boolean

        Dim rvalue As Boolean = False

        TraceFDTIn("IFdtChannelSubTopology->ValidateRemoveChild", projnod)
        Try
            rvalue = CType(communication, IFdtChannelSubTopology).ValidateRemoveChild(childsystemtag)
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in IFdtChannelSubTopology->ValidateRemoveChild (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, Nothing)
            rvalue = False
        End Try
        TraceFDTOut("IFdtChannelSubTopology->ValidateRemoveChild", projnod)
        Return rvalue

    End Function

    ''' <summary>
    ''' Counterpart of ValidateRemoveChild for adding a child. A False with an empty errstr is the
    ''' channel's own refusal.
    ''' </summary>
    Public Function ValidateAddChild(ByVal projnod As IPACTwareProjectNode, _
                           ByVal communication As Object, _
                           ByVal childsystemtag As String, _
                           Optional ByRef errstr As String = "") As Boolean

        Dim rvalue As Boolean = False

        TraceFDTIn("IFdtChannelSubTopology->ValidateAddChild", projnod)
        Try
            rvalue = CType(communication, IFdtChannelSubTopology).ValidateAddChild(childsystemtag)
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in IFdtChannelSubTopology->ValidateAddChild (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, Nothing)
            rvalue = False
        End Try
        TraceFDTOut("IFdtChannelSubTopology->ValidateAddChild", projnod)
        Return rvalue

    End Function

    ''' <summary>
    ''' A Sub, so the only failure signal is errstr: empty after a successful notification, prefixed
    ''' message after an exception.
    ''' </summary>
    Public Sub OnAddChild(ByVal projnod As IPACTwareProjectNode, _
                           ByVal communication As Object, _
                           ByVal childsystemtag As String, _
                           Optional ByRef errstr As String = "")

        TraceFDTIn("IFdtChannelSubTopology->OnAddChild", projnod)
        Try
            CType(communication, IFdtChannelSubTopology).OnAddChild(childsystemtag)
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in IFdtChannelSubTopology->OnAddChild (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, Nothing)
        End Try
        TraceFDTOut("IFdtChannelSubTopology->OnAddChild", projnod)

    End Sub

    ''' <summary>
    ''' Mirrors OnAddChild for removal. errstr is the only way the caller learns the notification
    ''' failed.
    ''' </summary>
    Public Sub OnRemoveChild(ByVal projnod As IPACTwareProjectNode, _
                           ByVal communication As Object, _
                           ByVal childsystemtag As String, _
                           Optional ByRef errstr As String = "")

        TraceFDTIn("IFdtChannelSubTopology->OnRemoveChild", projnod)
        Try
            CType(communication, IFdtChannelSubTopology).OnRemoveChild(childsystemtag)
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in IFdtChannelSubTopology->OnRemoveChild (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, Nothing)
        End Try
        TraceFDTOut("IFdtChannelSubTopology->OnRemoveChild", projnod)

    End Sub

    ''' <summary>
    ''' The Catch leaves rvalue at its initial False instead of assigning it, so the outcome matches
    ''' the other wrappers.
    ''' </summary>
    Public Function ScanRequest(ByVal projnod As IPACTwareProjectNode, _
                           ByVal communication As Object, _
                           ByVal invokeid As String, _
                           Optional ByRef errstr As String = "") As Boolean

        Dim rvalue As Boolean = False

        TraceFDTIn("IFdtChannelSubTopology->ScanRequest", projnod)
        Try
            rvalue = CType(communication, IFdtChannelSubTopology).ScanRequest(invokeid)
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in IFdtChannelSubTopology->ScanRequest (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, Nothing)
        End Try
        TraceFDTOut("IFdtChannelSubTopology->ScanRequest", projnod)
        Return rvalue

    End Function

    ''' <summary>
    ''' Passes devicelist to IFdtChannelSubTopology2.SetChildrenAdresses and returns the resulting
    ''' string. It traces through modDebug directly instead of TraceFDTIn/TraceFDTOut, so
    ''' m_FDTStackDepth is not changed and FDTCallActive does not cover this call. The node goes to
    ''' the trace through TryCast to IPACTwareDescriptor, which yields Nothing if node does not
    ''' implement that interface.
    ''' </summary>
    Public Function SetChildrenAddresses(ByVal node As IPACTwareProjectNode, _
                                         ByVal topology As IFdtChannelSubTopology2, _
                                         ByVal devicelist As String, _
                           Optional ByRef errstr As String = "") As String

        Dim rvalue As String = ""

        modDebug.TraceFDTIn("IFdtChannelSubTopology2->SetChildrenAddressesDEVICELIST: " & devicelist, TryCast(node, IPACTwareDescriptor))
        Try
            rvalue = topology.SetChildrenAdresses(devicelist)
            errstr = ""
            ' A Nothing result is turned into "", so callers always get a string and
            ' rvalue.ToString in the exit trace cannot fail. For example, a Nothing from the
            ' channel is traced as "…RETURN: " with nothing after it.
            If Nothing Is rvalue Then
                rvalue = ""
            End If
        Catch ex As System.Exception
            errstr = "Error in IFdtChannelSubTopology2->SetChildrenAddresses(" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, node)
            rvalue = ""
        End Try
        modDebug.TraceFDTOut("IFdtChannelSubTopology2->SetChildrenAddresses RETURN: " & rvalue.ToString, TryCast(node, IPACTwareDescriptor))
        Return rvalue

    End Function

    ''' <summary>
    ''' Tells the DTM, through IFdtEvents, that the child named by childsystemtag changed its
    ''' parameters. As a Sub it reports failure only through errstr.
    ''' </summary>
    Public Sub OnChildParameterChanged(ByVal projnod As IPACTwareProjectNode, _
                           ByVal dtm As Object, _
                           ByVal childsystemtag As String, _
                           Optional ByRef errstr As String = "")

        TraceFDTIn("IFdtEvents->OnChildParameterChanged", projnod)
        Try
            CType(dtm, IFdtEvents).OnChildParameterChanged(childsystemtag)
            errstr = ""
        Catch ex As System.Exception
            errstr = "Error in IFdtEvents->OnChildParameterChanged (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, Nothing)
        End Try
        TraceFDTOut("IFdtEvents->OnChildParameterChanged", projnod)

    End Sub

    ''' <summary>
    ''' Checks TypeOf before casting. When dtm lacks IDtmApplication, it reports that through
    ''' ShowData, leaves errstr empty and returns rvalue's default False, without tracing or
    ''' touching the depth. invokeid is passed through RemoveBraces first; the other invokeid-taking
    ''' wrappers here pass it unchanged.
    ''' </summary>
    Friend Function ExitApplication(ByVal projnod As IPACTwareProjectNode, _
                           ByVal dtm As Object, _
                           ByVal invokeid As String, _
                           Optional ByRef errstr As String = "") As Boolean

        Dim rvalue As Boolean

        errstr = ""
        If TypeOf dtm Is IDtmApplication Then
            TraceFDTIn("IDtmApplication->ExitApplication", projnod)
            Try
                rvalue = CType(dtm, IDtmApplication).ExitApplication(RemoveBraces(invokeid))
            Catch ex As System.Exception
                errstr = ex.Message
                ShowData(PROT_ERROR, "Exception in FDT call IDtmApplication->ExitApplication. (" & errstr & ")", Nothing, Nothing)
                rvalue = False
            End Try
            TraceFDTOut("IDtmApplication->ExitApplication", projnod)
        Else
            ShowData(PROT_ERROR, "Dtm does not support IDTMApplication", Nothing, Nothing)
        End If
        Return rvalue

    End Function

    ''' <summary>
    ''' rvalue starts True and the call's own result, if any, is not read. True means only that no
    ''' exception occurred; False comes solely from the Catch.
    ''' </summary>
    Friend Function ItemListRequest(ByVal projnod As IPACTwareProjectNode, _
                           ByVal dtm As Object, _
                           ByVal invokeid As String, _
                           Optional ByRef errstr As String = "") As Boolean

        Dim rvalue As Boolean = True

        TraceFDTIn("IDtmSingleDeviceDataAccess->ItemListRequest InvokeId = " & invokeid, projnod)
        Try
            CType(dtm, IDtmSingleDeviceDataAccess).ItemListRequest(invokeid)
        Catch ex As System.Exception
            errstr = "Error in IDtmSingleDeviceDataAccess->ItemListRequest (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, Nothing)
            rvalue = False
        End Try
        TraceFDTOut("IDtmSingleDeviceDataAccess->ItemListRequest", projnod)
        Return rvalue

    End Function

    ''' <summary>
    ''' Requests the items listed in itemSelectionListXml under invokeid. As in ItemListRequest,
    ''' True only means the call did not throw.
    ''' </summary>
    Friend Function ReadRequest(ByVal projnod As IPACTwareProjectNode, _
                           ByVal dtm As Object, _
                           ByVal invokeid As String, _
                           ByVal itemSelectionListXml As String, _
                           Optional ByRef errstr As String = "") As Boolean

        Dim rvalue As Boolean = True

        TraceFDTIn("IDtmSingleDeviceDataAccess->ReadRequest InvokeId = " & invokeid, projnod)
        Try
            CType(dtm, IDtmSingleDeviceDataAccess).ReadRequest(invokeid, itemSelectionListXml)
        Catch ex As System.Exception
            errstr = "Error in IDtmSingleDeviceDataAccess->ReadRequest (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, Nothing)
            rvalue = False
        End Try
        TraceFDTOut("IDtmSingleDeviceDataAccess->ReadRequest", projnod)
        Return rvalue

    End Function

    ''' <summary>
    ''' Wraps IDtmSingleDeviceDataAccess.CancelRequest and, unlike the two requests above, returns
    ''' that call's own Boolean. The traces and errstr use the interface method name CancelRequest,
    ''' not this wrapper's name.
    ''' </summary>
    Friend Function CancelDiagnosisRequest(ByVal projnod As IPACTwareProjectNode, _
                           ByVal dtm As Object, _
                           ByVal invokeid As String, _
                           Optional ByRef errstr As String = "") As Boolean

        Dim rvalue As Boolean = True


        TraceFDTIn("IDtmSingleDeviceDataAccess->CancelRequest InvokeId = " & invokeid, projnod)
        Try
            rvalue = CType(dtm, IDtmSingleDeviceDataAccess).CancelRequest(invokeid)
        Catch ex As System.Exception
            errstr = "Error in IDtmSingleDeviceDataAccess->CancelRequest (" & ex.Message & ")"
            ShowData(PROT_ERROR, errstr, Nothing, Nothing)
            rvalue = False
        End Try
        TraceFDTOut("IDtmSingleDeviceDataAccess->CancelRequest", projnod)
        Return rvalue

    End Function

End Module
