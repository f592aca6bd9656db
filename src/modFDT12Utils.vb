' Shared helpers and state for FDT 1.2 handling. This covers a table of standard application ids
' with their menu labels, collections for applications, scans and groups, and routines that read
' FDT XML for protocols, menu status flags and function ids. Init must run before GetStdAppLabel,
' because it sizes and fills the id and label arrays. DeInit drops the application and scan
' collections and shrinks the arrays to one slot. GetFDTFunctionCall reads its template once
' through LoadXmlFile, which resolves names against PACTware.XMLTemplatePath.
Option Explicit On
Imports System.Xml
Imports System.Runtime.InteropServices
Imports Jigfdt.FDT
Imports Jigfdt.Fdt100
Imports Jigfdt.COMInterop
Imports PWUtil4
Imports PWUtil4.clsInifile
Imports PWUtil4.clsXml
Imports PWUtil4.clsPWBase
Imports System.Reflection
Imports PWID

Module modFDT12Utils

    ''' <summary>
    ''' One function found by GetFuncIDs: label is filled only for Function elements, and funcid
    ''' comes from the functionId attribute.
    ''' </summary>
    Public Structure FDT_FUNCTION
        Dim label As String
        Dim funcid As Long
    End Structure

    ''' <summary>
    ''' Id of the parameter application; Init stores it as the first standard application id.
    ''' </summary>
    Public Const CFDT_PWPARAMETER As String = "pwParameter"

    ''' <summary>
    ''' Id prefix constants for the FDT print, user, scan and channel windows and for the print
    ''' menu.
    ''' </summary>
    Public Const ID_FDT_PRINTWND As String = "FDTPRINTWINDOW_"
    Public Const ID_FDT_USERWND As String = "FDTUSERWINDOW_"
    Public Const ID_FDT_PRINTPREFIX As String = "FDTPRINTMENU"
    Public Const ID_FDT_SCANWND As String = "FDTSCANWINDOW"
    Public Const ID_FDT_CHANNELWND As String = "FDTCHANNELWINDOW_"
    Public Const ID_FDT_CHANNELWND_SEP As String = "##FDT##"


    Public Const COPERATIONPHASETEMPLATE As String = "PWOperationPhase.xml"
    Public Const COPERATIONPHASE As String = "FDT12OPERATIONPHASE"
    ''' <summary>
    ''' Parallel arrays: StdAppIds(i) and StdAppIdsLabel(i) belong together, and StdAppIdsLabelDef
    ''' keeps a copy of each label as Init set it. Index 0 is never filled.
    ''' </summary>
    Public StdAppIds As String()
    Public StdAppIdsLabel As String()
    Public StdAppIdsLabelDef As String()
    Public CreateChildStr As String
    Public ScanMenueStr As String
    Public ChannelStr As String
    Public ChannelsStr As String
    Public ShowChannelsStr As String
    Public HideChannelsStr As String
    ''' <summary>
    ''' GroupCol is created by Init but is not released by DeInit.
    ''' </summary>
    Public GroupCol As clsCollection
    Public AppCol As Collection
    Public ScanCol As Collection

    'Protocols in Form of FDT12 functions
    Friend Function GetChannelProtocols(ByVal projnod As IPACTwareProjectNode, _
                                        ByVal chobj As Object) As clsProtocolCollection
        Dim protdefs As clsProtocolCollection = Nothing
        Dim protxml As clsXml
        Dim busCategories As XmlElement
        Dim communicationType As XmlElement
        Dim prot As String
        Dim protname As String
        Dim protocol As clsProtocol

        ' The collection is created up front, so the caller gets an empty collection rather than
        ' Nothing when no protocol string comes back.
        protdefs = New clsProtocolCollection

        Dim helpstring As String
        Dim errortext As String
        errortext = ""
        helpstring = GetSupportedProtocols(projnod, chobj, errortext)

        If helpstring <> "" Then
            protxml = New clsXml
            protxml.XmlStream = helpstring

            busCategories = protxml.GetFirstElement("x:FDT/fdt:BusCategories/fdt:BusCategory")
            While Not busCategories Is Nothing
                ' Bus category ids are upper-cased and wrapped in braces, so abc-12 becomes
                ' {ABC-12}; this braced form is also the key looked up in PWFDT.INI.
                prot = "{" & UCase(protxml.GetInformation("busCategory", busCategories, "")) & "}"
                protname = protxml.GetInformation("busCategoryName", busCategories, "")
                ' Name fallback order: the busCategoryName attribute, then the PROTOCOLLNAMES
                ' section of PWFDT.INI in the PACTware path, then the braced id itself.
                If protname = "" Then protname = GetSettingIni(PACTware.Path & "\PWFDT.INI", "PROTOCOLLNAMES", prot, "")
                If protname = "" Then protname = prot
                protocol = New clsProtocol(prot, protname)
                communicationType = protxml.GetFirstElement("fdt:CommunicationTypeEntry", busCategories)
                If Not communicationType Is Nothing Then
                    While Not communicationType Is Nothing
                        ' helpstring is reused here to hold each communicationType value.
                        helpstring = Trim(protxml.GetInformation("communicationType", communicationType, ""))
                        ' A "required" entry adds nothing, and every other value adds the protocol
                        ' once per entry, so a category with two non-required entries is added
                        ' twice.
                        Select Case helpstring
                            Case "required"

                            Case "supported"
                                protdefs.Add(protocol)
                            Case Else
                                protdefs.Add(protocol)
                        End Select
                        communicationType = protxml.GetNextElement(communicationType)
                    End While
                Else
                    ' A category without any CommunicationTypeEntry element is added exactly once.
                    protdefs.Add(protocol)
                End If

                busCategories = protxml.GetNextElement(busCategories)
            End While
        End If
        Return protdefs

    End Function

    ''' <summary>
    ''' Calls ReleaseComObject until the wrapper's reference count reaches zero, so the COM object
    ''' is freed even when several references were marshalled. Any exception ends the loop, and
    ''' non-COM objects are ignored. The wrapper must not be used afterwards by any holder.
    ''' </summary>
    Friend Sub ReleaseComDtm(ByVal obj As Object)

        Dim res As Integer
        If Marshal.IsComObject(obj) Then
            Do
                Try
                    res = Marshal.ReleaseComObject(obj)
                Catch
                    Exit Do
                End Try
            Loop While res > 0
        End If
    End Sub

    ''' <summary>
    ''' Returns what clsStringUtil.NextString leaves in actstring after processing the path with "/"
    ''' as separator; channelpath itself is passed by value and stays unchanged.
    ''' </summary>
    Friend Function GetChannelName(ByVal channelpath As String) As String
        Dim actstring As String

        actstring = channelpath
        clsStringUtil.NextString(actstring, "/", "", False)
        Return actstring

    End Function

    ''' <summary>
    ''' Reads menu status values from the Status child of element into the ByRef outputs. enabled is
    ''' False only for the text "0", and checked is True only for "1". printable is written only
    ''' when showonlyprintables is True, and caption only when the separator flag is "1"; otherwise
    ''' the caller's values are kept.
    ''' </summary>
    Public Sub GetStatusFlags(ByRef xml As clsXml, _
                                    ByRef element As XmlElement, _
                                    ByRef showonlyprintables As Boolean, _
                                    ByRef nodename As String, _
                                    ByRef caption As String, _
                                    ByRef enabled As Boolean, _
                                    ByRef [checked] As Boolean, _
                                    ByRef printable As Boolean, _
                                    ByRef hidden As Boolean)

        Dim statusstring As String

        statusstring = xml.GetInformation("x:Status/enabled", element)
        enabled = statusstring <> "0"
        statusstring = xml.GetInformation("x:Status/checked", element)
        [checked] = statusstring = "1"

        'printable
        If showonlyprintables Then
            ' Defaults differ: a StandardFunction counts as printable unless its attribute says
            ' otherwise, a Function only when its attribute is "1", and any other node never. In
            ' this mode hidden is forced False.
            Select Case nodename
                Case "StandardFunction"
                    statusstring = xml.GetInformation("printableStandardFunction", element, "1")
                    printable = statusstring = "1"
                Case "Function"
                    statusstring = xml.GetInformation("printable", element, "0")
                    printable = statusstring = "1"
                Case Else
                    printable = False
            End Select
            hidden = False
        Else
            statusstring = xml.GetInformation("x:Status/hidden", element)
            hidden = statusstring = "1"
        End If

        ' A separator replaces the caption with "-" whatever the other flags are.
        statusstring = xml.GetInformation("x:Status/separator", element)
        If statusstring = "1" Then
            caption = "-"
        End If

    End Sub

    ''' <summary>
    ''' Strips at most one leading "{" and one trailing "}", each independently, so "{ABC}" and
    ''' "{ABC" both give "ABC".
    ''' </summary>
    Friend Function RemoveBraces(ByVal id As String) As String
        Dim helptext As String

        helptext = id
        If helptext <> "" Then
            If Left(helptext, 1) = "{" Then
                helptext = Mid(helptext, 2)
            End If

            If Right(helptext, 1) = "}" Then
                helptext = Left(helptext, helptext.Length - 1)
            End If
        End If
        Return helptext
    End Function

    ''' <summary>
    ''' Adds whichever brace is missing, so "ABC}" becomes "{ABC}", and an id that already has both
    ''' braces is returned unchanged.
    ''' </summary>
    Friend Function AddBraces(ByVal id As String) As String
        Dim helptext As String

        helptext = id

        If Left(helptext, 1) <> "{" Then
            helptext = "{" & helptext
        End If

        If Right(helptext, 1) <> "}" Then
            helptext = helptext & "}"
        End If
        Return helptext
    End Function

    Public Function GetFDTFunctionCall(ByVal id As Long) As String

        ' Static keeps the template across calls. It is reloaded only while it is still empty, so
        ' a missing PWFunctionCall.xml is retried on every call.
        Static fdtnodefunctioncall As String
        If fdtnodefunctioncall = "" Then
            fdtnodefunctioncall = LoadXmlFile("PWFunctionCall.xml")
        End If
        ' Str puts a leading space before non-negative numbers, which Trim removes, so 42 becomes
        ' "42" before it replaces CFDT_FUNCID_PLACEHOLDER in the template.
        GetFDTFunctionCall = clsStringUtil.ResolveString(fdtnodefunctioncall, CFDT_FUNCID_PLACEHOLDER, Trim(Str(id)))

    End Function

    ''' <summary>
    ''' Collects FDT_FUNCTION entries for elements of type section whose key equals data. For
    ''' appId:ApplicationId the applicationId attribute is compared and the owning function is
    ''' looked for above the element. For any other section the fdt:name attribute is compared, and
    ''' the element itself must be the function. Only Function and StandardFunction owners produce
    ''' entries.
    ''' </summary>
    Public Function GetFuncIDs(ByVal xml As clsXml, _
                                ByVal data As String, _
                                ByVal section As String) As Collection
        Dim func As FDT_FUNCTION
        Dim funcids As New Collection
        Dim funcelem_parent As XmlElement
        Dim funcelems As XmlNodeList
        Dim funcelem As XmlElement
        Dim funcok As Boolean

        With xml

            funcelems = .FindElements(section, data)
            For Each funcelem In funcelems

                'check if relevant node
                funcok = False
                If section = "appId:ApplicationId" Then
                    If .GetInformation("applicationId", funcelem) = data Then
                        ' When the id sits inside an appId:FDTApplicationIds list, the function is
                        ' its grandparent; otherwise it is the direct parent.
                        If funcelem.ParentNode.Name = "appId:FDTApplicationIds" Then
                            funcelem_parent = funcelem.ParentNode
                        Else
                            funcelem_parent = funcelem
                        End If
                        funcelem_parent = funcelem_parent.ParentNode

                        funcok = True
                    End If
                Else
                    If .GetInformation("fdt:name", funcelem) = data Then
                        funcok = True
                        funcelem_parent = funcelem
                    End If
                End If

                'search function ids
                If funcok Then
                    Select Case funcelem_parent.Name
                        Case "Function", "StandardFunction"
                            If funcelem_parent.Name = "Function" Then
                                func.label = .GetInformation("label", funcelem_parent)
                            Else
                                func.label = ""
                            End If
                            ' Val parses a leading number and the Double is converted to Long.
                            ' func is a structure, so Add stores a boxed copy, and reusing func
                            ' for the next match leaves earlier entries intact.
                            func.funcid = Val(.GetInformation("functionId", funcelem_parent))
                            funcids.Add(func)
                    End Select
                End If
            Next
        End With
        Return funcids
    End Function

    'returns std application label
    Public Function GetStdAppLabel(ByVal appstr As String) As String
        Dim i As Integer

        ' Input is trimmed before matching, so " fdtDiagnosis " finds index 6 and returns
        ' "&Diagnose", while no match gives an empty string. The arrays must already be sized by
        ' Init or DeInit, since UBound throws on Nothing.
        appstr = Trim(appstr)
        For i = 0 To UBound(StdAppIdsLabel)
            If appstr = StdAppIds(i) Then
                Return StdAppIdsLabel(i)
            End If
        Next

        GetStdAppLabel = ""

    End Function

    'converts id to string
    Public Function GetTag(ByVal id As Long) As String
        ' Str leaves a leading space for non-negative values, so Trim turns 7 into "7"; negatives
        ' keep their sign, as in "-5".
        Return Trim(Str(id))
    End Function
    'converts string to id
    Public Function GetId(ByVal Tag As String) As Long

        ' Val reads only a leading number, e.g. "12abc" gives 12 and "abc" gives 0. A fraction is
        ' rounded when returned as Long.
        Return Val(Tag)
    End Function

    'testet on fdt catid
    Public Function HasFDTCatID(ByVal guids As Guid(), ByVal catid As Guid) As Boolean
        Dim hasid As Boolean
        Dim idx As Integer

        ' Linear scan comparing Guids by value; a Nothing array, or an array without catid, gives
        ' False.
        hasid = False
        If Not guids Is Nothing Then
            For idx = 0 To guids.Length - 1
                If catid = guids(idx) Then
                    hasid = True
                    Exit For
                End If
            Next
        End If
        Return hasid
    End Function

    Public Sub DeInit()

        ' The arrays are resized to one slot rather than set to Nothing, so UBound in
        ' GetStdAppLabel still works after DeInit; GroupCol is left in place.
        AppCol = Nothing
        ScanCol = Nothing
        ReDim StdAppIds(0)
        ReDim StdAppIdsLabel(0)
        ReDim StdAppIdsLabelDef(0)
    End Sub

    Public Sub Init()

        Dim i As Integer

        'create collections
        AppCol = New Collection
        ScanCol = New Collection

        ' An upper bound of 13 gives slots 0 to 13; the thirteen entries below fill 1 to 13, and
        ' slot 0 stays empty.
        ReDim StdAppIds(13)
        ReDim StdAppIdsLabel(13)
        ReDim StdAppIdsLabelDef(13)

        ' Each & marks the letter after it as the menu access key.
        i = 1
        StdAppIds(i) = CFDT_PWPARAMETER
        StdAppIdsLabel(i) = "&Parameter"

        i = i + 1
        StdAppIds(i) = "fdtAdjustSetValue"
        StdAppIdsLabel(i) = "S&ollwert"

        i = i + 1
        StdAppIds(i) = "fdtAssetManagement"
        StdAppIdsLabel(i) = "&Asset Management"

        i = i + 1
        StdAppIds(i) = "fdtAuditTrail"
        StdAppIdsLabel(i) = "Audit &Trail"

        i = i + 1
        StdAppIds(i) = "fdtConfiguration"
        StdAppIdsLabel(i) = "&Konfiguration"

        i = i + 1
        StdAppIds(i) = "fdtDiagnosis"
        StdAppIdsLabel(i) = "&Diagnose"

        i = i + 1
        StdAppIds(i) = "fdtForce"
        StdAppIdsLabel(i) = "&Simulation"

        i = i + 1
        StdAppIds(i) = "fdtManagement"
        StdAppIdsLabel(i) = "&Management"

        i = i + 1
        StdAppIds(i) = "fdtObserve"
        StdAppIdsLabel(i) = "Mess&wert"

        i = i + 1
        StdAppIds(i) = "fdtOfflineCompare"
        StdAppIdsLabel(i) = "Offline &Vergleich"

        i = i + 1
        StdAppIds(i) = "fdtOfflineParameterize"
        StdAppIdsLabel(i) = "Offline &Parametrierung"

        i = i + 1
        StdAppIds(i) = "fdtOnlineCompare"
        StdAppIdsLabel(i) = "Online &Vergleich"

        i = i + 1
        StdAppIds(i) = "fdtOnlineParameterize"
        StdAppIdsLabel(i) = "Online &Parametrierung"

        ' Copies every label from index 1 up, so StdAppIdsLabelDef holds the labels as Init set
        ' them even if StdAppIdsLabel is changed later.
        For i = 1 To UBound(StdAppIdsLabel)
            StdAppIdsLabelDef(i) = StdAppIdsLabel(i)
        Next

        ScanMenueStr = "&Bus Teilnehmer Liste"
        GroupCol = New clsCollection

    End Sub

    ''' <summary>
    ''' Returns the whole file as one string, or an empty string when the file does not exist or any
    ''' step throws. With usetemplatepath the name is appended to PACTware.XMLTemplatePath as it
    ''' stands, so it must be a name relative to that path.
    ''' </summary>
    Public Function LoadXmlFile(ByVal File As String, _
                                Optional ByVal notfoundiserror As Boolean = False, _
                                Optional ByVal usetemplatepath As Boolean = True) As String

        Dim handle As Integer
        Dim xml As String
        Dim helpstring As String

        Try
            xml = ""
            If usetemplatepath Then
                File = PACTware.XMLTemplatePath & File
            End If
            If clsFile.FileExist(File) Then

                handle = FreeFile()
                FileOpen(handle, File, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
                ' The buffer is pre-sized to the file length so that a single FileGet reads the
                ' whole file into it.
                helpstring = Space(LOF(handle))
                FileGet(handle, helpstring, , False)
                FileClose(handle)
                xml = helpstring
            End If
            LoadXmlFile = xml

        Catch
            LoadXmlFile = ""
        End Try

    End Function
End Module
