' Holds the catalogue description of one device type (name, vendor, icon and bitmap, protocols,
' documents, variants, dataset formats, classifications, identification data and version details)
' and converts it to a keyed text record and back. GetData writes every field through a
' PWDataWriter into a UTF-8 string. SetData reads the same keys back and rebuilds each list from
' numbered keys, stopping at the first missing index. Callers can attach extra strings per
' descriptor id with SetPersistentData; these travel inside the record and trigger OnChange on
' each registered event sink. The Changed flag is raised by SetPersistentData and the Visible
' setter and cleared by GetData and SetData, so it marks edits made since the last save or load.
Option Strict Off
Option Explicit On

Imports PWUtil4.Resources
Imports PWUtil4

Public Class clsCatalogueNode
    Inherits clsPWBase
    Implements PWID.IPACTwareCatalogueNode
    Implements PWID.IPACTwarePersistentData
    Implements PWID.IPACTwareControlInformation
    Implements PWID.IPACTwareCatalogueNodeInfo ' neu ab V5.1
    Implements PWID.IPACTwareCatalogueNodeIdentInfo
    Implements PWID.IPACTwareCatalogueNodeInfo1

    'definitionen

    Private Const CAKTVERSION As String = "4"
    ''' <summary>
    ''' These strings are the record keys: GetData writes them and SetData reads them back. List
    ''' entries append a 1-based index, so "RequiredProtocol" becomes "RequiredProtocol1",
    ''' "RequiredProtocol2" and so on. Changing any value here stops previously saved records from
    ''' loading that field.
    ''' </summary>
    Private Const CCAT_UPLOADDOWNLOAD As String = "UploadDownload"
    Private Const CCAT_VERSION As String = "Version"
    Private Const CCAT_VISIBLE As String = "Visible"
    Private Const CCAT_VENDOR As String = "Vendor"
    Private Const CCAT_DESCRIPTION As String = "Description"
    Private Const CCAT_DEVICETYPEID As String = "DeviceTypeId"
    Private Const CCAT_GROUP As String = "Group"
    Private Const CCAT_ICON As String = "Icon"
    Private Const CCAT_ICONPATH As String = "IconPath"
    Private Const CCAT_BITMAP As String = "Bitmap"
    Private Const CCAT_NAME As String = "Name"
    Private Const CCAT_DTMFEATURE As String = "DtmFeature"
    Private Const CCAT_CLASSNAME As String = "Classname"
    Private Const CCAT_CATEGORY As String = "Category"
    Private Const CCAT_DATAID As String = "DataId"
    Private Const CCAT_DATA As String = "Data"
    Private Const CCAT_SUPPPROTOCOL As String = "SupportedProtocol"
    Private Const CCAT_SUPPPROTOCOLNAME As String = "SupportedProtocolName"
    Private Const CCAT_REQPROTOCOL As String = "RequiredProtocol"
    Private Const CCAT_REQPROTOCOLNAME As String = "RequiredProtocolName"
    Private Const CCAT_FDTVERSION As String = "FDTVersion"
    Private Const CCAT_FULLDTMINFORMATION As String = "FullDtmInformation"
    Private Const CCAT_DTMVERSION As String = "DTMVersion"
    Private Const CCAT_DTMVERSIONDATE As String = "DTMVersionDate"

    Private Const CCAT_DOCUMENT_CLASSIFICATION As String = "DocumentClassification"
    Private Const CCAT_DOCUMENT_EXE As String = "DocumentExe"
    Private Const CCAT_DOCUMENT_EXEPARAMETER As String = "DocumentExeParameter"
    Private Const CCAT_DOCUMENT_FILE As String = "DocumentFile"
    Private Const CCAT_DOCUMENT_HELP As String = "DocumentHelp"
    Private Const CCAT_DOCUMENT_LABEL As String = "DocumentLabel"
    Private Const CCAT_DOCUMENT_LANGUAGEID As String = "DocumentLanguageid"
    Private Const CCAT_DOCUMENT_URL As String = "DocumentUrl"

    Private Const CCAT_DEVICEVARIANT_NAME As String = "DeviceVariantName"
    Private Const CCAT_DEVICEVARIANT_INFO As String = "DeviceVariantInfo"
    Private Const CCAT_DEVICEVARIANT_ORDERCODE As String = "DeviceVariantOrderCode"

    ''' <summary>
    ''' Each of these three keys is used in two ways: bare for the single current dataset format and
    ''' with an index suffix for each entry of the format list.
    ''' </summary>
    Private Const CCAT_DATASETFORMAT_ID As String = "DatasetForamtId"
    Private Const CCAT_DATASETFORMAT_DESCRIPTION As String = "DatasetForamtDescription"
    Private Const CCAT_DATASETFORMAT_FULLYSUPPORTED As String = "DatasetForamtFullySupported"

    Private Const CCAT_CLASSIFICATION_CLASSIFICATION As String = "ClassificationClassification"
    Private Const CCAT_CLASSIFICATIONDOMAIN As String = "ClassificationDomain"

    ''' <summary>
    ''' Identification entries are stored as pairs. The ProtID key holds the protocol id that
    ''' SetData uses as the collection key, and the other key holds the data text.
    ''' </summary>
    Private Const CCAT_IDENTIFICATIONINFORMATION_PROTID As String = "IdentificationInformationProtID"
    Private Const CCAT_IDENTIFICATIONINFORMATION As String = "IdentificationInformation"

    Private Const CCAT_PROT_CHANNEL As String = "ProtChannelName"
    Private Const CCAT_PROT_CHANNEL_PROTID As String = "ProtChannelNameProtId"

    'member

    Private m_Changed As Boolean
    ''' <summary>
    ''' Registered event sinks, keyed by their descriptor id. The notification loops walk them by
    ''' 1-based index.
    ''' </summary>
    Private m_CallbackCol As New clsCollection
    ''' <summary>
    ''' clsDataSet entries keyed by descriptor id. GetData saves them as numbered DataId/Data pairs
    ''' and SetData rebuilds the collection from those pairs.
    ''' </summary>
    Private m_PersDataCol As New clsCollection
    Private m_Description As String
    Private m_DeviceTypeid As String
    Private m_Group As String
    Private m_Icon As System.Drawing.Icon
    Private m_IconPath As String = ""
    Private m_Bitmap As System.Drawing.Bitmap
    ''' <summary>
    ''' Only kept in memory. GetData does not write it, so it is lost on a save/load round trip.
    ''' </summary>
    Private m_Language As Integer
    Private m_Name As String
    Private m_RequiredProtocols As PWID.IPACTwareProtocolCollection
    Private m_SupportedProtocols As PWID.IPACTwareProtocolCollection
    Private m_Documents As PWID.IPACTwareDocumentCollection
    Private m_DeviceVariants As PWID.IPACTwareDeviceVariantCollection
    Private m_DatasetFormats As PWID.IPACTwareDatasetFormatCollection
    ''' <summary>
    ''' Separate from m_DatasetFormats and may be Nothing. It is saved under the unsuffixed
    ''' dataset-format keys only when it is set.
    ''' </summary>
    Private m_CurrentDatasetFormat As PWID.IPACTwareDatasetFormat
    Private m_ClassificationDomain As String
    Private m_Classifications As PWID.IPACTwareClassificationCollection
    Private m_Vendor As String
    ''' <summary>
    ''' Starts as True, and SetData falls back to True when the key is absent, so nodes are visible
    ''' unless a record says otherwise.
    ''' </summary>
    Private m_Visible As Boolean = True
    ''' <summary>
    ''' clsDeviceIdentification entries keyed by protocol id. GetIdentificationInformation looks its
    ''' answers up here.
    ''' </summary>
    Private m_IdentInfoCol As clsCollection
    Private m_Classname As String
    Private m_FDTVersion As FDT_VERSION
    Private m_UploadDownloadFlag As Boolean
    Private m_FullDtmInformation As String 'gesamte 1.2-Information des DTMs
    Private m_DtmVersion As String 'DTM Version
    Private m_DtmVersionDate As String 'DTM Version Date


    'functions

    ''' <summary>
    ''' Create Instance of the class
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
        ' Every collection starts empty rather than Nothing. GetData's Count-based loops therefore
        ' run zero times on a fresh node.
        m_SupportedProtocols = New clsProtocolCollection
        m_RequiredProtocols = New clsProtocolCollection
        m_Documents = New clsDocumentCollection
        m_DeviceVariants = New clsDeviceVariantCollection
        m_DatasetFormats = New clsDatasetFormatCollection
        m_Classifications = New clsClassificationCollection
        m_IdentInfoCol = New clsCollection
    End Sub

    ''' <summary>
    ''' Create Instance of the class
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub New(ByVal classname As String, ByVal name As String, ByVal description As String, ByVal vendor As String, ByVal group As String, ByVal icon As System.Drawing.Icon, ByVal suppcol As PWID.IPACTwareProtocolCollection, ByVal reqcol As PWID.IPACTwareProtocolCollection, ByVal fdtversion As FDT_VERSION, ByVal uploaddownloadflag As Boolean, ByVal fulldtminformation As String, ByVal devicetypeid As String, ByVal doccol As PWID.IPACTwareDocumentCollection, ByVal devcol As PWID.IPACTwareDeviceVariantCollection, ByVal bitmap As System.Drawing.Bitmap, ByVal currentdatasetformat As PWID.IPACTwareDatasetFormat, ByVal datasetformatcol As PWID.IPACTwareDatasetFormatCollection, ByVal classificationcol As PWID.IPACTwareClassificationCollection, ByVal classificationdomain As String, ByVal id As String, ByVal identinfocol As PWUtil4.clsCollection, ByVal iconpath As String, ByVal dtmversion As String, ByVal dtmversiondate As String)
        ' Only references are stored, so the node shares the passed collections with the caller,
        ' and later changes on either side are visible to both. Dispose will dispose the icon and
        ' bitmap passed here.
        MyBase.New(id)
        m_Classname = classname
        m_FDTVersion = fdtversion
        m_Name = name
        m_Description = description
        m_Vendor = vendor
        m_Group = group
        m_Icon = icon
        m_IconPath = iconpath
        m_Bitmap = bitmap
        m_SupportedProtocols = suppcol
        m_RequiredProtocols = reqcol
        m_UploadDownloadFlag = uploaddownloadflag
        m_FullDtmInformation = fulldtminformation
        m_DeviceTypeid = devicetypeid
        m_Documents = doccol
        m_DeviceVariants = devcol
        m_CurrentDatasetFormat = currentdatasetformat
        m_DatasetFormats = datasetformatcol
        m_ClassificationDomain = classificationdomain
        m_Classifications = classificationcol
        m_IdentInfoCol = identinfocol
        m_DtmVersion = dtmversion
        m_DtmVersionDate = dtmversiondate
    End Sub

    ''' <summary>
    ''' The icon and bitmap are disposed only when disposing is True. All collection and image
    ''' references are dropped in both cases, and the function always returns True. An exception
    ''' from disposing the images is passed to ShowExeption and does not stop the references from
    ''' being cleared.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dispose = False
        If disposing Then
            Try
                If Not (m_Icon Is Nothing) Then
                    m_Icon.Dispose()
                End If
                If Not (m_Bitmap Is Nothing) Then
                    m_Bitmap.Dispose()
                End If
            Catch ex As Exception
                ShowExeption(ex, "")
            End Try
        End If

        m_SupportedProtocols = Nothing
        m_RequiredProtocols = Nothing
        m_Documents = Nothing
        m_DeviceVariants = Nothing
        m_PersDataCol = Nothing
        m_DatasetFormats = Nothing
        m_CurrentDatasetFormat = Nothing
        m_Classifications = Nothing
        m_Icon = Nothing
        m_Bitmap = Nothing
        Return True

    End Function
    Friend ReadOnly Property FullDTMInformation() As String
        Get
            Return m_FullDtmInformation
        End Get
    End Property
    Friend ReadOnly Property FDTVersion() As FDT_VERSION
        Get
            Return m_FDTVersion
        End Get
    End Property

    Friend ReadOnly Property Classname() As String
        Get
            Return m_Classname
        End Get
    End Property

    ''' <summary>
    ''' Returns the same field as DeviceTypeid; only the name differs.
    ''' </summary>
    Friend ReadOnly Property DeviceTypeXml() As String
        Get
            Return m_DeviceTypeid
        End Get
    End Property

    Friend ReadOnly Property UploadDownloadFlag() As Boolean
        Get
            Return m_UploadDownloadFlag
        End Get
    End Property
    Friend ReadOnly Property IconPath() As String
        Get
            Return m_IconPath
        End Get
    End Property

    ''' <summary>
    ''' Changes the flag only. It does not raise m_Changed or notify any sink, so a caller relying
    ''' on Changed to trigger a save must handle that itself.
    ''' </summary>
    Friend Sub SetUploadDownloadFlag(ByVal newvalue As Boolean)
        m_UploadDownloadFlag = newvalue
    End Sub

    '###################
    Public Function GetUserInterfaceProgId(ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements PWID.IPACTwareCatalogueNode.GetUserInterfaceProgId
        Dim result As String = ""
        Try
            TraceIn(Nothing, Nothing)
            ' The result depends only on typ, and only About maps to a ProgId. Every other type
            ' returns an empty string.
            Select Case typ
                Case PWID.PACTwareEnumUserinterfaceType.About
                    result = "ctrlAbout"
            End Select
            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
        Return result
    End Function

#Region " Call Back "

    '###################
    Public Function AddEventSink(ByVal sink As PWID.IPACTwareCatalogueNodeEvents) As Boolean Implements PWID.IPACTwareCatalogueNode.AddEventSink
        Dim result As Boolean = False
        Try
            TraceIn(Nothing, Nothing)
            ' The sink must also implement IPACTwareDescriptor. With Option Strict Off the
            ' conversion is checked at run time, and a failure lands in the outer catch, which
            ' leaves the result False.
            Dim descriptor As PWID.IPACTwareDescriptor = sink
            Try
                ' The descriptor id is the key. Registering a sink whose id is already present
                ' throws inside Add, the inner catch ignores it, and the call still returns True.
                m_CallbackCol.Add(sink, descriptor.id, Nothing, Nothing)
            Catch ex As Exception
                'bereits vorhanden
            End Try
            result = True
            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
        Return result
    End Function

    '###################
    Public Function RemoveEventSink(ByVal sink As PWID.IPACTwareCatalogueNodeEvents) As Boolean Implements PWID.IPACTwareCatalogueNode.RemoveEventSink
        Dim result As Boolean = False
        Try
            TraceIn(Nothing, Nothing)
            Dim descriptor As PWID.IPACTwareDescriptor = sink
            Try
                ' The result becomes True only when Remove succeeds. An id that was never
                ' registered is swallowed by the inner catch and gives False.
                m_CallbackCol.Remove(descriptor.id)
                result = True
            Catch ex As Exception
                'nicht vorhanden
            End Try
            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
        Return result
    End Function


#End Region

    '###################
    Public Function GetPersistentData(ByVal Descriptor As PWID.IPACTwareDescriptor) As String Implements PWID.IPACTwarePersistentData.GetPersistentData
        Dim result As String = ""
        Try
            TraceIn(Nothing, Nothing)
            Dim data As clsDataSet = Nothing
            Try
                ' A missing id may throw from Item. The empty inner catch absorbs that, so an
                ' unknown descriptor yields an empty string.
                data = m_PersDataCol.Item(Descriptor.id, Nothing)
            Catch ex As Exception
            End Try
            If Not data Is Nothing Then
                result = data.Data
            End If
            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
        Return result
    End Function

    '###################
    Public Function SetPersistentData(ByVal Descriptor As PWID.IPACTwareDescriptor, ByVal data As String) As Boolean Implements PWID.IPACTwarePersistentData.SetPersistentData
        Dim result As Boolean = False
        Try
            TraceIn(Nothing, Nothing)
            Try
                ' Removing first makes this an upsert: a second call with the same id replaces the
                ' earlier data instead of failing on a duplicate key. Removing an absent key is
                ' ignored.
                m_PersDataCol.Remove(Descriptor.id)
            Catch ex As Exception
            End Try
            Dim normaldata As New clsDataSet(Descriptor.id, data)
            m_PersDataCol.Add(normaldata, Descriptor.id, Nothing, Nothing)
            Dim i As Long
            ' The data is already stored before sinks are told. If a sink throws, the outer catch
            ' skips the rest of the sinks, leaves m_Changed untouched and returns False, although
            ' the new data stays in place.
            For i = 1 To m_CallbackCol.Count
                Dim cb As PWID.IPACTwareCatalogueNodeEvents = m_CallbackCol.Item(i, Nothing)
                cb.OnChange(Me)
            Next
            m_Changed = True
            result = True

            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
        Return result
    End Function

#Region " IFdtCatalogNode "

    '###################
    Public ReadOnly Property Description() As String Implements PWID.IPACTwareCatalogueNodeInfo.Description
        Get
            Return m_Description
        End Get
    End Property
    ''' <summary>
    ''' A catalogue node carries no device instance, so this is always Nothing.
    ''' </summary>
    Public ReadOnly Property DeviceObject() As PWID.IPACTwareDevice Implements PWID.IPACTwareCatalogueNodeInfo.DeviceObject
        Get
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property DeviceTypeid() As String Implements PWID.IPACTwareCatalogueNodeInfo.DeviceTypeid
        Get
            Return m_DeviceTypeid
        End Get
    End Property

    '###################
    Public ReadOnly Property Group() As String Implements PWID.IPACTwareCatalogueNodeInfo.Group
        Get
            ' Returns an empty string regardless of m_Group. The group value read by SetData is
            ' only written back out by GetData.
            Return ""
        End Get
    End Property


    '###################
    Public ReadOnly Property Icon() As System.Drawing.Icon Implements PWID.IPACTwareCatalogueNodeInfo.Icon
        Get
            Return m_Icon
        End Get
    End Property

    '###################
    Public Property Language() As Integer Implements PWID.IPACTwareCatalogueNodeInfo.Language
        Get
            Return m_Language
        End Get
        Set(ByVal Value As Integer)
            m_Language = Value
        End Set
    End Property

    '###################
    Public ReadOnly Property Name() As String Implements PWID.IPACTwareCatalogueNodeInfo.Name
        Get
            Return m_Name
        End Get
    End Property

    ''' <summary>
    ''' return the required Protocols
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property RequiredProtocols() As PWID.IPACTwareProtocolCollection Implements PWID.IPACTwareCatalogueNodeInfo.RequiredProtocols
        Get
            Return m_RequiredProtocols
        End Get
    End Property
    Public ReadOnly Property SupportedProtocols() As PWID.IPACTwareProtocolCollection Implements PWID.IPACTwareCatalogueNodeInfo.SupportedProtocols

        Get
            Return m_SupportedProtocols
        End Get
    End Property

    Public ReadOnly Property Vendor() As String Implements PWID.IPACTwareCatalogueNodeInfo.Vendor
        Get
            Return m_Vendor
        End Get
    End Property
    ''' <summary>
    ''' The setter notifies sinks even when the new value equals the old one. Each sink receives
    ''' OnChange followed by OnVisible with the new value.
    ''' </summary>
    Public Property Visible() As Boolean Implements PWID.IPACTwareCatalogueNodeInfo.Visible
        Get
            Return m_Visible
        End Get
        Set(ByVal Value As Boolean)
            Try
                TraceIn(Nothing, Nothing)

                m_Visible = Value

                Dim i As Long
                For i = 1 To m_CallbackCol.Count
                    Dim cb As PWID.IPACTwareCatalogueNodeEvents = m_CallbackCol.Item(i, Nothing)
                    cb.OnChange(Me)
                    cb.OnVisible(Me, Value)
                Next
                ' Set only after all sinks were notified. An exception from a sink leaves the
                ' field changed but m_Changed as before.
                m_Changed = True

                TraceOut(Nothing, Nothing, Nothing)
            Catch ex As Exception
                ShowExeption(ex, "")
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Always False: these nodes are never reported as private.
    ''' </summary>
    Public ReadOnly Property PrivateNode() As Boolean Implements PWID.IPACTwareCatalogueNodeInfo.PrivateNode
        Get
            Return False
        End Get
    End Property

#End Region

    ''' <summary>
    ''' No use case is handled, so the answer is False for every argument.
    ''' </summary>
    Public Function UseCaseSupported(ByVal usecase As PWID.PACTwareEnumDeviceUseCase) As Boolean Implements PWID.IPACTwareCatalogueNodeInfo.UseCaseSupported
        Dim result As Boolean = False
        Try
            TraceIn(Nothing, Nothing)
            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
        Return result
    End Function

#Region " PersistentData "

    '###################
    Public ReadOnly Property Changed() As Boolean Implements PWID.IPACTwarePersistentData.Changed
        Get
            Return m_Changed
        End Get
    End Property

    '###################
    Public Function GetData() As String Implements PWID.IPACTwarePersistentData.GetData

        Dim result As String = ""

        'Daten in Result ablegen

        Dim normaldata As clsDataSet
        Dim document As PWID.IPACTwareDocument
        Dim datasetformat As PWID.IPACTwareDatasetFormat
        Dim classification As PWID.IPACTwareClassification
        Dim i As Integer
        Dim identins As clsDeviceIdentification
        Dim protocol As PWID.IPACTwareProtocol
        Dim writer As PWDataWriter
        Dim mstream As System.IO.MemoryStream
        Dim devvar As PWID.IPACTwareDeviceVariant

        Try
            TraceIn(Nothing, Nothing)

            ' The record goes into memory first and is returned as a UTF-8 string at the end,
            ' matching the UTF-8 decoding in SetData.
            mstream = New System.IO.MemoryStream
            writer = New PWDataWriter(mstream, "CATALOGUENODE", CAKTVERSION)
            ' The format version is also written as a data key. SetData reads it to choose how
            ' CCAT_FDTVERSION is interpreted.
            writer.AddData(CCAT_VERSION, CAKTVERSION)

            writer.AddData(CCAT_VISIBLE, m_Visible)
            writer.AddData(CCAT_VENDOR, m_Vendor)
            writer.AddData(CCAT_DESCRIPTION, m_Description)
            writer.AddData(CCAT_DEVICETYPEID, m_DeviceTypeid)
            writer.AddData(CCAT_GROUP, m_Group)
            ' The icon is written even when it is Nothing, whereas the bitmap below is written
            ' only when present. SetData supplies Nothing as the default for both.
            writer.AddData(CCAT_ICON, m_Icon)
            writer.AddData(CCAT_ICONPATH, m_IconPath)
            If Not m_Bitmap Is Nothing Then
                writer.AddData(CCAT_BITMAP, m_Bitmap)
            End If
            writer.AddData(CCAT_NAME, m_Name)
            writer.AddData(CCAT_UPLOADDOWNLOAD, m_UploadDownloadFlag)

            ' Index suffixes come from Trim(Str(i)). Str(3) gives " 3" with a leading sign space,
            ' and Trim turns it into "3", so the key is "RequiredProtocol3". SetData builds its
            ' keys the same way.
            For i = 1 To m_RequiredProtocols.Count
                protocol = m_RequiredProtocols.Item(i)
                writer.AddData(CCAT_REQPROTOCOL & Trim(Str(i)), protocol.Id)
                writer.AddData(CCAT_REQPROTOCOLNAME & Trim(Str(i)), protocol.Name)
            Next

            For i = 1 To m_SupportedProtocols.Count
                protocol = m_SupportedProtocols.Item(i)
                writer.AddData(CCAT_SUPPPROTOCOL & Trim(Str(i)), protocol.Id)
                writer.AddData(CCAT_SUPPPROTOCOLNAME & Trim(Str(i)), protocol.Name)
            Next

            For i = 1 To m_Documents.Count
                document = m_Documents.Item(i)
                ' The enum is stored as its integer value. SetData reads it back as an Integer and
                ' casts it to the enum.
                writer.AddData(CCAT_DOCUMENT_CLASSIFICATION & Trim(Str(i)), CInt(document.Classification))
                writer.AddData(CCAT_DOCUMENT_EXE & Trim(Str(i)), document.Exe)
                writer.AddData(CCAT_DOCUMENT_EXEPARAMETER & Trim(Str(i)), document.ExeParameter)
                writer.AddData(CCAT_DOCUMENT_FILE & Trim(Str(i)), document.File)
                writer.AddData(CCAT_DOCUMENT_HELP & Trim(Str(i)), document.Help)
                writer.AddData(CCAT_DOCUMENT_LABEL & Trim(Str(i)), document.Label)
                writer.AddData(CCAT_DOCUMENT_LANGUAGEID & Trim(Str(i)), document.LanguageId)
                writer.AddData(CCAT_DOCUMENT_URL & Trim(Str(i)), document.Url)
            Next

            For i = 1 To m_DeviceVariants.Count
                devvar = m_DeviceVariants.Item(i)
                writer.AddData(CCAT_DEVICEVARIANT_INFO & Trim(Str(i)), devvar.Info)
                writer.AddData(CCAT_DEVICEVARIANT_NAME & Trim(Str(i)), devvar.Name)
                writer.AddData(CCAT_DEVICEVARIANT_ORDERCODE & Trim(Str(i)), devvar.OrderCode)
            Next

            ' Written under the bare keys, so it never collides with the numbered list entries
            ' that follow.
            If Not m_CurrentDatasetFormat Is Nothing Then
                writer.AddData(CCAT_DATASETFORMAT_ID, m_CurrentDatasetFormat.Id)
                writer.AddData(CCAT_DATASETFORMAT_DESCRIPTION, m_CurrentDatasetFormat.Description)
                writer.AddData(CCAT_DATASETFORMAT_FULLYSUPPORTED, m_CurrentDatasetFormat.FullySupported)
            End If
            For i = 1 To m_DatasetFormats.Count
                datasetformat = m_DatasetFormats.Item(i)
                writer.AddData(CCAT_DATASETFORMAT_ID & Trim(Str(i)), datasetformat.Id)
                writer.AddData(CCAT_DATASETFORMAT_DESCRIPTION & Trim(Str(i)), datasetformat.Description)
                writer.AddData(CCAT_DATASETFORMAT_FULLYSUPPORTED & Trim(Str(i)), datasetformat.FullySupported)
            Next

            For i = 1 To m_Classifications.Count
                classification = m_Classifications.Item(i)
                writer.AddData(CCAT_CLASSIFICATION_CLASSIFICATION & Trim(Str(i)), classification.Classification)
            Next
            writer.AddData(CCAT_CLASSIFICATIONDOMAIN, m_ClassificationDomain)

            For i = 1 To m_IdentInfoCol.Count
                identins = m_IdentInfoCol.Item(i, Nothing)
                writer.AddData(CCAT_IDENTIFICATIONINFORMATION_PROTID & Trim(Str(i)), identins.Protid)
                writer.AddData(CCAT_IDENTIFICATIONINFORMATION & Trim(Str(i)), identins.Data)
            Next

            writer.AddData(CCAT_CLASSNAME, m_Classname)
            ' Stored as an integer. Records with a format version other than "1" are read back
            ' through the integer branch in SetData.
            writer.AddData(CCAT_FDTVERSION, CInt(m_FDTVersion))
            writer.AddData(CCAT_FULLDTMINFORMATION, m_FullDtmInformation)
            writer.AddData(CCAT_DTMVERSION, m_DtmVersion)
            writer.AddData(CCAT_DTMVERSIONDATE, m_DtmVersionDate)

            ' Persistent data comes last. Each entry's key and text are stored as a numbered pair,
            ' which SetData turns back into clsDataSet entries keyed by that id.
            For i = 1 To m_PersDataCol.Count
                normaldata = m_PersDataCol.Item(i, Nothing)
                writer.AddData(CCAT_DATAID & Trim(Str(i)), normaldata.Key)
                writer.AddData(CCAT_DATA & Trim(Str(i)), normaldata.Data)
            Next

            ' Close comes before ToArray so the writer has finished its output.
            ' MemoryStream.ToArray still works on a closed stream.
            writer.Close()
            ' Producing the record counts as saving, so Changed is reset here and not in any
            ' separate save step.
            m_Changed = False
            result = System.Text.Encoding.UTF8.GetString(mstream.ToArray())
            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As System.Exception

        End Try
        ' The catch is empty. Any exception before the final assignment returns an empty string,
        ' and m_Changed is reset only if Close was reached.
        Return result
    End Function

    '###################
    Public Sub SetData(ByVal data As String) Implements PWID.IPACTwarePersistentData.SetData

        Try
            TraceIn(Nothing, Nothing)
            TraceOut(Nothing, Nothing, Nothing)

            Dim normaldata As clsDataSet

            Dim reader As PWDataReader
            Dim mstream As System.IO.MemoryStream

            Dim sversion As String = ""
            Dim skey As String = ""
            Dim svalue As String = ""
            Dim i As Integer

            Dim sprotid As String = ""
            Dim sprotname As String = ""
            Dim documentlanguage As Long

            Dim sidentificationInformation As String = ""
            Dim sidentificationInformationProtId As String = ""


            Dim sdocument_exe As String = ""
            Dim sdocument_exeparameter As String = ""
            Dim sdocument_file As String = ""
            Dim sdocument_help As String = ""
            Dim sdocument_label As String = ""
            Dim sdocument_url As String = ""
            Dim sdatasetformat_id As String = ""
            Dim sdatasetformat_description As String = ""
            Dim sdatasetformat_fullysupported As Boolean
            Dim sclassification_classification As String = ""
            Dim sdevicevariant_name As String = ""
            Dim sdevicevariant_info As String = ""
            Dim sdevicevariant_ordercode As String = ""

            ' The string is turned back into UTF-8 bytes, the inverse of the encoding at the end
            ' of GetData.
            mstream = New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(data))
            reader = New PWDataReader(mstream, True)
            ' Records without a version key are treated as version "1". This selects the
            ' text-based FDT version handling further down.
            reader.GetValue(CCAT_VERSION, sversion, "1")

            ' Each call writes the stored value into the field, or the given default when the key
            ' is absent. For example, a record with no vendor key leaves the vendor as
            ' "<UNKNOWN>".
            reader.GetValue(CCAT_VISIBLE, m_Visible, True)
            reader.GetValue(CCAT_VENDOR, m_Vendor, "<UNKNOWN>")
            reader.GetValue(CCAT_DESCRIPTION, m_Description, "")
            reader.GetValue(CCAT_DEVICETYPEID, m_DeviceTypeid, "")
            reader.GetValue(CCAT_GROUP, m_Group, "")
            ' The node owns its icon and bitmap, so the ones replaced here are disposed.
            Dim oldicon As System.Drawing.Icon = m_Icon
            Dim oldbitmap As System.Drawing.Bitmap = m_Bitmap
            reader.GetValue(CCAT_ICON, m_Icon, Nothing)
            reader.GetValue(CCAT_ICONPATH, m_IconPath, "")
            reader.GetValue(CCAT_BITMAP, m_Bitmap, Nothing)
            ' Disposal happens only after both new images have been read, so the old objects are
            ' released only once the fields no longer point to them.
            If Not oldicon Is Nothing Then oldicon.Dispose()
            If Not oldbitmap Is Nothing Then oldbitmap.Dispose()
            reader.GetValue(CCAT_NAME, m_Name, "")
            reader.GetValue(CCAT_UPLOADDOWNLOAD, m_UploadDownloadFlag, True)

            ' Each list loop reads index 1, 2, ... and stops at the first index whose key yields
            ' Nothing, the vbNullString default. A gap therefore ends the list: entries 1, 2 and 4
            ' load as a two-item list.
            i = 1
            Dim tmpProtCol As New clsProtocolCollection
            Do
                reader.GetValue(CCAT_SUPPPROTOCOL & Trim(Str(i)), sprotid, vbNullString)
                If sprotid Is Nothing Then
                    Exit Do
                Else
                    reader.GetValue(CCAT_SUPPPROTOCOLNAME & Trim(Str(i)), sprotname, "")
                    tmpProtCol.Add(New clsProtocol(sprotid, sprotname))
                End If
                i = i + 1
            Loop
            ' The list is built in a fresh collection and then swapped in. The previous collection
            ' object is replaced rather than cleared, so references held elsewhere still see the
            ' old entries.
            m_SupportedProtocols = tmpProtCol

            i = 1
            tmpProtCol = New clsProtocolCollection
            Do
                reader.GetValue(CCAT_REQPROTOCOL & Trim(Str(i)), sprotid, vbNullString)
                If sprotid Is Nothing Then
                    Exit Do
                Else
                    reader.GetValue(CCAT_REQPROTOCOLNAME & Trim(Str(i)), sprotname, "")
                    tmpProtCol.Add(New clsProtocol(sprotid, sprotname))
                End If
                i = i + 1
            Loop
            m_RequiredProtocols = tmpProtCol


            i = 1
            Dim tmpDocCol As New clsDocumentCollection
            Do
                ' The label key decides whether a document entry exists. The other document keys
                ' of an index are read with defaults and cannot end the loop.
                reader.GetValue(CCAT_DOCUMENT_LABEL & Trim(Str(i)), sdocument_label, vbNullString)
                If sdocument_label Is Nothing Then
                    Exit Do
                Else
                    Dim docclass As PWID.PACTwareEnumDocumentClassification
                    Dim tmp As Integer
                    ' If the classification key is missing, the given default is used before the
                    ' cast to the enum.
                    reader.GetValue(CCAT_DOCUMENT_CLASSIFICATION & Trim(Str(i)), tmp, 3, True)
                    docclass = tmp
                    reader.GetValue(CCAT_DOCUMENT_EXE & Trim(Str(i)), sdocument_exe, "")
                    reader.GetValue(CCAT_DOCUMENT_EXEPARAMETER & Trim(Str(i)), sdocument_exeparameter, "")
                    reader.GetValue(CCAT_DOCUMENT_FILE & Trim(Str(i)), sdocument_file, "")
                    reader.GetValue(CCAT_DOCUMENT_HELP & Trim(Str(i)), sdocument_help, "")
                    reader.GetValue(CCAT_DOCUMENT_LANGUAGEID & Trim(Str(i)), documentlanguage, 0L)
                    reader.GetValue(CCAT_DOCUMENT_URL & Trim(Str(i)), sdocument_url, "")
                    tmpDocCol.Add(New clsDocument(docclass, sdocument_exe, sdocument_exeparameter, sdocument_file, sdocument_help, sdocument_label, documentlanguage, sdocument_url))
                End If
                i = i + 1
            Loop
            m_Documents = tmpDocCol

            i = 1
            Dim tmpDevVarCol As New clsDeviceVariantCollection
            Do
                reader.GetValue(CCAT_DEVICEVARIANT_NAME & Trim(Str(i)), sdevicevariant_name, vbNullString)
                If sdevicevariant_name Is Nothing Then
                    Exit Do
                Else
                    reader.GetValue(CCAT_DEVICEVARIANT_INFO & Trim(Str(i)), sdevicevariant_info, "")
                    reader.GetValue(CCAT_DEVICEVARIANT_ORDERCODE & Trim(Str(i)), sdevicevariant_ordercode, "")

                    tmpDevVarCol.Add(New clsDeviceVariant(sdevicevariant_name, sdevicevariant_info, sdevicevariant_ordercode))
                End If
                i = i + 1
            Loop
            m_DeviceVariants = tmpDevVarCol


            ' Cleared first, so a record without the bare dataset-format id leaves no current
            ' format from earlier data.
            m_CurrentDatasetFormat = Nothing

            reader.GetValue(CCAT_DATASETFORMAT_ID, sdatasetformat_id, vbNullString)
            If Not sdatasetformat_id Is Nothing Then
                reader.GetValue(CCAT_DATASETFORMAT_DESCRIPTION, sdatasetformat_description, "")
                reader.GetValue(CCAT_DATASETFORMAT_FULLYSUPPORTED, sdatasetformat_fullysupported, False)
                m_CurrentDatasetFormat = New clsDatasetFormat(sdatasetformat_fullysupported, sdatasetformat_id, sdatasetformat_description)
            End If

            i = 1
            Dim tmpDsformatCol As New clsDatasetFormatCollection
            Do
                ' The same variable holds the bare id read above. It is overwritten here, and the
                ' Nothing check applies to the indexed key only.
                reader.GetValue(CCAT_DATASETFORMAT_ID & Trim(Str(i)), sdatasetformat_id, vbNullString)
                If sdatasetformat_id Is Nothing Then
                    Exit Do
                Else
                    reader.GetValue(CCAT_DATASETFORMAT_DESCRIPTION & Trim(Str(i)), sdatasetformat_description, "")
                    reader.GetValue(CCAT_DATASETFORMAT_FULLYSUPPORTED & Trim(Str(i)), sdatasetformat_fullysupported, False)

                    tmpDsformatCol.Add(New clsDatasetFormat(sdatasetformat_fullysupported, sdatasetformat_id, sdatasetformat_description))
                End If
                i = i + 1
            Loop
            m_DatasetFormats = tmpDsformatCol

            i = 1
            Dim tmpClassificationCol As New clsClassificationCollection
            Do
                reader.GetValue(CCAT_CLASSIFICATION_CLASSIFICATION & Trim(Str(i)), sclassification_classification, vbNullString)
                If sclassification_classification Is Nothing Then
                    Exit Do
                Else
                    tmpClassificationCol.Add(New clsClassification(sclassification_classification))
                End If
                i = i + 1
            Loop
            m_Classifications = tmpClassificationCol

            reader.GetValue(CCAT_CLASSIFICATIONDOMAIN, m_ClassificationDomain, "")


            i = 1
            ' Identification entries use the protocol id as the collection key, which is what
            ' GetIdentificationInformation looks up.
            m_IdentInfoCol = New clsCollection
            Do
                reader.GetValue(CCAT_IDENTIFICATIONINFORMATION_PROTID & Trim(Str(i)), sidentificationInformationProtId, vbNullString)
                If sidentificationInformationProtId Is Nothing Then
                    Exit Do
                Else
                    reader.GetValue(CCAT_IDENTIFICATIONINFORMATION & Trim(Str(i)), sidentificationInformation, "")
                    m_IdentInfoCol.Add(New clsDeviceIdentification(sidentificationInformationProtId, sidentificationInformation), sidentificationInformationProtId, Nothing, Nothing)
                End If
                i = i + 1
            Loop

            reader.GetValue(CCAT_CLASSNAME, m_Classname, "")
            ' Version "1" records store the FDT version as text. "1.2", or a missing key (default
            ' "1.2"), gives Val = 1.2 >= 1.2 and therefore the addendum value. "1.1" gives 1.1 and
            ' keeps FDT_1_2_0.
            If sversion = "1" Then
                m_FDTVersion = FDT_VERSION.FDT_1_2_0
                Dim sFdtVersion As String = ""
                reader.GetValue(CCAT_FDTVERSION, sFdtVersion, "1.2")
                If Val(sFdtVersion) >= 1.2 Then
                    m_FDTVersion = FDT_VERSION.FDT_1_2_0_ADDENDUM
                End If
            Else
                Dim nVersion As Integer
                ' Later versions store the enum as an integer. It is cast straight back, so a
                ' value with no enum member is kept as is.
                reader.GetValue(CCAT_FDTVERSION, nVersion, 0, True)
                m_FDTVersion = nVersion
            End If
            reader.GetValue(CCAT_FULLDTMINFORMATION, m_FullDtmInformation, "")
            reader.GetValue(CCAT_DTMVERSION, m_DtmVersion, "")
            reader.GetValue(CCAT_DTMVERSIONDATE, m_DtmVersionDate, "")

            i = 1
            ' Replaced wholesale, so persistent data set before loading is dropped unless the
            ' record contains it.
            m_PersDataCol = New clsCollection
            Do
                reader.GetValue(CCAT_DATAID & Trim(Str(i)), skey, vbNullString)
                If skey Is Nothing Then
                    Exit Do
                Else
                    reader.GetValue(CCAT_DATA & Trim(Str(i)), svalue, "")
                    normaldata = New clsDataSet(skey, svalue)
                    m_PersDataCol.Add(normaldata, skey, Nothing, Nothing)
                End If
                i = i + 1
            Loop
            ' Loading does not count as a change, and sinks are not notified of the new content.
            m_Changed = False
        Catch ex As Exception
            ' An exception ends loading midway. Fields read so far keep their new values, later
            ' ones keep their old values, and m_Changed keeps its previous state.
            ShowExeption(ex, "")
        End Try
    End Sub

    '###################
    Public Function LockData() As Boolean Implements PWID.IPACTwarePersistentData.LockData
        Dim result As Boolean = False
        Try
            TraceIn(Nothing, Nothing)
            ' Locking always succeeds; no state is kept for it.
            result = True
            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
        Return result
    End Function

#End Region

#Region " IFDTControl "

    '###################
    Public ReadOnly Property ParentNode() As PWID.IPACTwareDescriptor Implements PWID.IPACTwareControlInformation.ParentNode
        Get
            ' Always Nothing; no parent is tracked.
            Return Nothing
        End Get
    End Property

    '###################
    Public Function UnlockData() As Boolean Implements PWID.IPACTwareControlInformation.UnlockData
        ' Nothing converts to False for a Boolean, so callers always see False.
        Return Nothing
    End Function

#End Region

#Region "IFdtDescriptor"


    '###################
    Public Overrides ReadOnly Property IPACTwareInfomation_Name() As String
        Get
            ' The descriptor name is the class name, the same value ProgId returns.
            Return Classname
        End Get
    End Property

#End Region

#Region " IFdtCatalogNodeIdentInfo "

    '#############################
    Public Function GetIdentificationInformation(ByVal protocollid As String) As String Implements PWID.IPACTwareCatalogueNodeIdentInfo.GetIdentificationInformation
        Dim result As String = ""
        Try
            TraceIn(Nothing, Nothing)
            ' An unknown protocol id yields an empty string, either through the Nothing check or,
            ' if Item throws, through the catch.
            Dim irecord As clsDeviceIdentification = m_IdentInfoCol.Item(protocollid, Nothing)
            If Not irecord Is Nothing Then
                result = irecord.Data
            End If
            TraceOut(Nothing, Nothing, Nothing)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
        Return result
    End Function

#End Region

#Region " IFdtCatalogNodeInfo1 "

    '######################################
    Public ReadOnly Property ClassificationDomain() As String Implements PWID.IPACTwareCatalogueNodeInfo1.ClassificationDomain
        Get
            Return m_ClassificationDomain
        End Get
    End Property

    '######################################
    Public ReadOnly Property Classifications() As PWID.IPACTwareClassificationCollection Implements PWID.IPACTwareCatalogueNodeInfo1.Classifications
        Get
            Return m_Classifications
        End Get
    End Property

    '######################################
    Public ReadOnly Property CurrentDatasetFormat() As PWID.IPACTwareDatasetFormat Implements PWID.IPACTwareCatalogueNodeInfo1.CurrentDatasetFormat
        Get
            Return m_CurrentDatasetFormat
        End Get
    End Property

    '######################################
    Public ReadOnly Property DataSetFormats() As PWID.IPACTwareDatasetFormatCollection Implements PWID.IPACTwareCatalogueNodeInfo1.DataSetFormats
        Get
            Return m_DatasetFormats
        End Get
    End Property

    '######################################
    Public ReadOnly Property DeviceBitmap() As System.Drawing.Bitmap Implements PWID.IPACTwareCatalogueNodeInfo1.DeviceBitmap
        Get
            Return m_Bitmap
        End Get
    End Property

    '######################################
    Public ReadOnly Property DeviceVariants() As PWID.IPACTwareDeviceVariantCollection Implements PWID.IPACTwareCatalogueNodeInfo1.DeviceVariants
        Get
            Return m_DeviceVariants
        End Get
    End Property

    '######################################
    Public ReadOnly Property Documents() As PWID.IPACTwareDocumentCollection Implements PWID.IPACTwareCatalogueNodeInfo1.Documents
        Get
            Return m_Documents
        End Get
    End Property
    ''' <summary>
    ''' Returns the Progid of this CatalogNode
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property ProgId() As String Implements PWID.IPACTwareCatalogueNodeInfo1.ProgId
        Get
            ' Returns the stored class name; this is the same value as the Friend Classname
            ' property.
            Return m_Classname
        End Get
    End Property

    '######################################
    Public ReadOnly Property SpecVersion() As String Implements PWID.IPACTwareCatalogueNodeInfo1.SpecVersion
        Get
            Dim result As String = ""
            ' Only the three listed enum values get fixed version text.
            Select Case m_FDTVersion
                Case FDT_VERSION.FDT_1_2_0
                    result = "1.2.0"
                Case FDT_VERSION.FDT_1_2_0_ADDENDUM
                    result = "1.2.0 Addendum"
                Case FDT_VERSION.FDT_1_2_1
                    result = "1.2.1"
                Case Else
                    ' Any other value falls back to Enum.ToString. That gives the member name, or
                    ' just the digits when the number has no enum member, as can happen after
                    ' SetData reads an unlisted integer.
                    result = m_FDTVersion.ToString
            End Select
            Return result
        End Get
    End Property


    '######################################
    Public ReadOnly Property DTMVersion() As String Implements PWID.IPACTwareCatalogueNodeInfo1.DTMVersion
        Get
            Return m_DtmVersion
        End Get
    End Property

    '######################################
    Public ReadOnly Property DTMVersionDate() As String Implements PWID.IPACTwareCatalogueNodeInfo1.DTMVersionDate
        Get
            Return m_DtmVersionDate
        End Get
    End Property

#End Region

End Class
