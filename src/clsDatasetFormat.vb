' Read-only description of a dataset format, exposed through the PWID dataset format interface.
' Because the constructor is Friend, only code in this assembly creates instances. The id it
' receives is returned as the descriptor ID, which clsDatasetFormatCollection uses as its key.
Option Explicit On
Public Class clsDatasetFormat
    Inherits PWUtil4.clsPWBase
    Implements PWID.IPACTwareDatasetFormat

    Private m_FullySupported As Boolean
    Private m_Id As String
    Private m_Description As String

    Public ReadOnly Property FullySupported() As Boolean Implements PWID.IPACTwareDatasetFormat.FullySupported
        Get
            Return m_FullySupported
        End Get
    End Property

    Public ReadOnly Property Id() As String Implements PWID.IPACTwareDescriptor.ID
        Get
            Return m_Id
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements PWID.IPACTwareDatasetFormat.Description
        Get
            Return m_Description
        End Get
    End Property

    Friend Sub New(ByVal fullysupported As Boolean, ByVal id As String, ByVal description As String)
        m_FullySupported = fullysupported
        m_Id = id
        m_Description = description
    End Sub
End Class
