Imports PWDO_FDT12_CatalogScanner
Imports PWID

''' <summary>
''' Does the host's part of a scan: every CATNODE line of the scanner's output becomes a catalogue
''' node, printed as one line read through the PWID interfaces.
''' </summary>
Module CatalogueList

    Private Function Names(ByVal protocols As IPACTwareProtocolCollection) As String
        Return String.Join(", ", Enumerable.Range(1, protocols.Count).Select(Function(i) protocols.Item(i).Name))
    End Function

    Sub Main()
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            If line.StartsWith("CATNODE:") Then
                Dim node As New clsCatalogueNode
                CType(node, IPACTwarePersistentData).SetData(line.Substring("CATNODE:".Length))
                Dim info As IPACTwareCatalogueNodeInfo = node
                Dim info1 As IPACTwareCatalogueNodeInfo1 = node
                Console.WriteLine(String.Join(" | ", info1.ProgId, info.Name, info.Vendor, info.Description, info1.SpecVersion, info1.DTMVersion,
                    "required: " & Names(info.RequiredProtocols), "supported: " & Names(info.SupportedProtocols),
                    "documents: " & info1.Documents.Count, "variants: " & info1.DeviceVariants.Count, "dataset formats: " & info1.DataSetFormats.Count))
            End If
            line = Console.ReadLine()
        End While
    End Sub

End Module
