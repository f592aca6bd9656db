' Wraps a PWUtil4.clsCollection of documents behind the PWID collection interface. Items enter
' only through the Friend Add, keyed by each document's descriptor id; Count and Item forward to
' the backing collection.
Option Explicit On
Public Class clsDocumentCollection
    Inherits PWUtil4.clsPWBase
    Implements PWID.IPACTwareDocumentCollection

    Private m_DocumentCol As New PWUtil4.clsCollection

    Public Sub New()
        MyBase.New()
    End Sub

    Friend Sub Add(ByVal document As PWID.IPACTwareDocument)
        Dim descriptor As PWID.IPACTwareDescriptor

        ' The document is viewed as a descriptor only to read the id used as its key.
        descriptor = document

        m_DocumentCol.Add(document, descriptor.id)
    End Sub

    Public ReadOnly Property Count() As Integer Implements PWID.IPACTwareDocumentCollection.Count
        Get
            Count = m_DocumentCol.Count
        End Get
    End Property

    Public Function Item(ByVal index As Object) As PWID.IPACTwareDocument Implements PWID.IPACTwareDocumentCollection.Item
        Return m_DocumentCol.Item(index)
    End Function
End Class
