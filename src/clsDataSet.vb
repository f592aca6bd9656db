' Immutable key/data string pair: both values are set once by the constructor and only exposed
' through read-only properties.
Option Explicit On
Public Class clsDataSet
    Private m_Key As String
    Private m_Data As String

    Public ReadOnly Property Key() As String
        Get
            Key = m_Key
        End Get
    End Property

    Public ReadOnly Property Data() As String
        Get
            Data = m_Data
        End Get
    End Property

    Sub New(ByVal key As String, ByVal data As String)
        m_Key = key
        m_Data = data
    End Sub
End Class
