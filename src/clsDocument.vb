' Immutable description of a document: its classification, an executable with its parameters, a
' file, help text, a label, a language id and a URL. Every value is fixed by the Friend
' constructor, so only code in this assembly builds instances. Each value is exposed read-only
' through the PWID document interface, and clsDocumentCollection keys these documents by their
' descriptor id.
Option Explicit On
Public Class clsDocument
    Inherits PWUtil4.clsPWBase
    Implements PWID.IPACTwareDocument

    Private m_Classification As PWID.PACTwareEnumDocumentClassification
    Private m_Exe As String
    Private m_ExeParameter As String
    Private m_File As String
    Private m_Help As String
    Private m_Label As String
    ''' <summary>
    ''' Long is 64-bit in .NET, so the language id passes through the constructor and the property
    ''' without narrowing.
    ''' </summary>
    Private m_LanguageId As Long
    Private m_Url As String

    Public ReadOnly Property Classification() As PWID.PACTwareEnumDocumentClassification Implements PWID.IPACTwareDocument.Classification
        Get
            Return m_Classification
        End Get
    End Property

    Public ReadOnly Property Exe() As String Implements PWID.IPACTwareDocument.Exe
        Get
            Return m_Exe
        End Get
    End Property

    Public ReadOnly Property ExeParameter() As String Implements PWID.IPACTwareDocument.ExeParameter
        Get
            Return m_ExeParameter
        End Get
    End Property

    Public ReadOnly Property File() As String Implements PWID.IPACTwareDocument.File
        Get
            Return m_File
        End Get
    End Property

    Public ReadOnly Property Help() As String Implements PWID.IPACTwareDocument.Help
        Get
            Return m_Help
        End Get
    End Property

    Public ReadOnly Property Label() As String Implements PWID.IPACTwareDocument.Label
        Get
            Return m_Label
        End Get
    End Property

    Public ReadOnly Property LanguageId() As Long Implements PWID.IPACTwareDocument.LanguageId
        Get
            Return m_LanguageId
        End Get
    End Property

    Public ReadOnly Property Url() As String Implements PWID.IPACTwareDocument.Url
        Get
            Return m_Url
        End Get
    End Property

    ''' <summary>
    ''' Each argument is stored one-to-one into its field with no check or default, so empty or
    ''' Nothing values come back unchanged from the properties.
    ''' </summary>
    Friend Sub New(ByVal classification As PWID.PACTwareEnumDocumentClassification, _
                    ByVal exe As String, _
                    ByVal exeparameter As String, _
                    ByVal [file] As String, _
                    ByVal help As String, _
                    ByVal label As String, _
                    ByVal languageid As Long, _
                     ByVal url As String)
        m_Classification = classification
        m_Exe = exe
        m_ExeParameter = exeparameter
        m_File = [file]
        m_Help = help
        m_Label = label
        m_LanguageId = languageid
        m_Url = url
    End Sub
End Class
