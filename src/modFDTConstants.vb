''' <summary>
''' Collects the FDT version numbers, category identifier strings for DTM, .NET DTM, BTM and
''' communication components, and the node type names CATALOGUENODE, NODE and CHANNEL.
''' </summary>
Module modFDTConstants
    Public Enum FDT_VERSION As Integer
        FDT_1_2_0 = 0
        FDT_1_2_0_ADDENDUM = 1
        FDT_1_2_1 = 2
    End Enum

    Public Const CCATID_DTM As String = "{036D1490-387B-11D4-86E1-00E0987270B9}" ' nicht dotNet
    Public Const CCATID_DTM_DOTNET2 As String = "{15E5ED7E-7D14-4E1C-9F83-C5C07730153F}" ' dotNet
    Public Const CCATID_BTM As String = "{036D1690-387B-11D4-86E1-00E0987270B9}" ' nicht dotNet
    Public Const CCATID_COMMUNICATION As String = "{036D1494-387B-11D4-86E1-00E0987270B9}"

    Public Const CNODETYPE_CATNODE As String = "CATALOGUENODE"
    Public Const CNODETYPE_NODE As String = "NODE"
    Public Const CNODETYPE_CHANNEL As String = "CHANNEL"
End Module
