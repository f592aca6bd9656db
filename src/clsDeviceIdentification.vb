' Holds a protocol id and an identification data string as an immutable pair, set by the
' constructor and exposed read-only.
Option Explicit On
Public Class clsDeviceIdentification
    Private m_Protid As String
    Private m_Data As String

    Public ReadOnly Property Protid() As String
        Get
            Protid = m_Protid
        End Get
    End Property

    Public ReadOnly Property Data() As String
        Get
            Data = m_Data
        End Get
    End Property

    Sub New(ByVal protid As String, ByVal data As String)
        m_Protid = protid
        m_Data = data
    End Sub
End Class
