Imports System.IO
Imports PWDO_FDT12_CatalogScanner

''' <summary>
''' A scan in a folder of its own: the registry and information documents written there, the
''' folder as FRAME_PATH, and the program started through stubs/scanner.
''' </summary>
Friend Class ScanRun
    Public Const CATID_DTM As String = "{036D1490-387B-11D4-86E1-00E0987270B9}"
    Public Const CATID_DTM_DOTNET As String = "{15E5ED7E-7D14-4E1C-9F83-C5C07730153F}"
    Public Const CATID_COMMUNICATION As String = "{036D1494-387B-11D4-86E1-00E0987270B9}"
    Public Const HART As String = "036d1498-387b-11d4-86e1-00e0987270b9"

    ' Lower case: the scanner lower-cases icon and bitmap paths.
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "pwdo-" & Guid.NewGuid().ToString("N"))
    Public ExitCode As Integer
    Public Messages As New List(Of String)
    Private m_Registry As String = ""

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    ''' <summary>
    ''' Registers a ProgID; without information no document is written for it.
    ''' </summary>
    Public Sub Register(ByVal progid As String, ByVal categories As String, Optional ByVal information As String = Nothing)
        m_Registry &= "[" & progid & "]" & vbLf & "Categories=" & categories & vbLf & "Information=" & progid & ".xml" & vbLf
        If information IsNot Nothing Then File.WriteAllText(Path.Combine(Folder, progid & ".xml"), information)
    End Sub

    ''' <summary>
    ''' Runs the scanner and splits what the host window received into messages (an ERROR text
    ''' may span lines).
    ''' </summary>
    Public Function Run(ByVal arguments As String, Optional ByVal closeafter As String = "") As ScanRun
        File.WriteAllText(Path.Combine(Folder, "registry.ini"), m_Registry)
        Dim start As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "scanner"), arguments)
        start.UseShellExecute = False
        start.WorkingDirectory = Folder
        start.RedirectStandardOutput = True
        start.EnvironmentVariables("DTM_REGISTRY") = Path.Combine(Folder, "registry.ini")
        start.EnvironmentVariables("FRAME_PATH") = Folder
        start.EnvironmentVariables("HOSTWINDOW_CLOSE_AFTER") = closeafter
        Using scanner As Process = Process.Start(start)
            Dim output As String = scanner.StandardOutput.ReadToEnd()
            scanner.WaitForExit()
            ExitCode = scanner.ExitCode
            For Each line As String In output.Substring(0, Math.Max(0, output.Length - 1)).Split(CChar(vbLf))
                If Text.RegularExpressions.Regex.IsMatch(line, "^[A-Z]+:") OrElse Messages.Count = 0 Then
                    Messages.Add(line)
                Else
                    Messages(Messages.Count - 1) &= vbLf & line
                End If
            Next
        End Using
        Return Me
    End Function

    ''' <summary>
    ''' The messages, each CATNODE cut down to its prefix.
    ''' </summary>
    Public Function Sequence() As String()
        Return Messages.Select(Function(m) If(m.StartsWith("CATNODE:"), "CATNODE:", m)).ToArray()
    End Function

    ''' <summary>
    ''' Every CATNODE rebuilt as the host does it.
    ''' </summary>
    Public Function Nodes() As List(Of clsCatalogueNode)
        Dim result As New List(Of clsCatalogueNode)
        For Each message As String In Messages.Where(Function(m) m.StartsWith("CATNODE:"))
            Dim node As New clsCatalogueNode
            node.SetData(message.Substring(8))
            result.Add(node)
        Next
        Return result
    End Function

    Public Shared Function Information(ByVal fdtversion As String, ByVal devicetypes As String, Optional ByVal schemapaths As String = "") As String
        Return "<?xml version=""1.0""?>" & vbCrLf &
            "<FDT xmlns=""x-schema:DTMInformationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml""><DtmInfo>" &
            "<FDTVersion " & fdtversion & "/>" &
            "<fdt:VersionInformation name=""Sample DTM"" vendor=""Sample"" version=""2.1.0"" date=""2026-11-30""/>" &
            "<DtmSchemaPaths>" & schemapaths & "</DtmSchemaPaths>" &
            "<DtmDeviceTypes>" & devicetypes & "</DtmDeviceTypes></DtmInfo></FDT>"
    End Function

    Public Shared Function DeviceType(ByVal name As String, ByVal vendor As String, Optional ByVal attributes As String = "", Optional ByVal inner As String = "") As String
        Return "<fdt:DtmDeviceType deviceTypeInformation=""" & name & " device"" " & attributes & ">" &
            "<fdt:VersionInformation name=""" & name & """ vendor=""" & vendor & """ version=""1.0"" date=""2026-01-01""/>" &
            inner & "</fdt:DtmDeviceType>"
    End Function

    ''' <summary>
    ''' One bus category; without communicationtypes it has no CommunicationTypeEntry.
    ''' </summary>
    Public Shared Function Bus(ByVal id As String, ByVal name As String, ParamArray communicationtypes As String()) As String
        Return "<fdt:BusCategories><fdt:BusCategory busCategory=""" & id & """" & If(name = "", "", " busCategoryName=""" & name & """") & ">" &
            String.Concat(communicationtypes.Select(Function(t) "<fdt:CommunicationTypeEntry communicationType=""" & t & """/>")) &
            "</fdt:BusCategory></fdt:BusCategories>"
    End Function
End Class
