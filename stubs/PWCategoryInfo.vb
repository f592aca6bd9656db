' Stand-in for the COM component-category registry (PWCategoryInfo) and the frame's DTM factory
' (PACTwareHelper). The registry is an INI file named by DTM_REGISTRY: one section per ProgID in
' registry order, Categories= the CatIds separated by commas, Information= the path of the DTM's
' information document, relative to the registry file.
Imports PWUtil4

Namespace PWCategoryInfo

    Public Class CatInformation
        Private m_File As String = Environment.GetEnvironmentVariable("DTM_REGISTRY")

        Public Function GetProgIdsOfImplementedCategory(ByVal catid As Guid) As String()
            Dim progids As New List(Of String)
            If Not IO.File.Exists(m_File) Then Return progids.ToArray()
            For Each line As String In IO.File.ReadAllLines(m_File)
                line = line.Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    Dim progid As String = line.Substring(1, line.Length - 2).Trim()
                    If Array.IndexOf(GetImplementedCategoriesOfProgid(progid), catid) >= 0 Then progids.Add(progid)
                End If
            Next
            Return progids.ToArray()
        End Function

        Public Function GetImplementedCategoriesOfProgid(ByVal progid As String) As Guid()
            Dim catids As New List(Of Guid)
            For Each catid As String In clsInifile.GetSettingIni(m_File, progid, "Categories", "").Split(","c)
                If catid.Trim() <> "" Then catids.Add(New Guid(catid.Trim()))
            Next
            Return catids.ToArray()
        End Function
    End Class

End Namespace

Namespace PACTwareHelper

    ''' <summary>
    ''' The frame's DTM factory. Here no DTM is held by the factory, so there is nothing to destroy.
    ''' </summary>
    Public Class clsDtmFactory
        Public Sub DestroyDtm()
        End Sub
    End Class

End Namespace
