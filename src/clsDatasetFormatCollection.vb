' Wraps a PWUtil4.clsCollection of dataset formats behind the PWID collection interface. Items
' enter only through the Friend Add, keyed by each item's descriptor id; Count and Item forward to
' the backing collection.
Option Explicit On
Public Class clsDatasetFormatCollection
    Inherits PWUtil4.clsPWBase
    Implements PWID.IPACTwareDatasetFormatCollection

    Private m_DatasetCol As New PWUtil4.clsCollection

    Public Sub New()
        MyBase.New()
    End Sub

    Friend Sub Add(ByVal var As PWID.IPACTwareDatasetFormat)
        Dim descriptor As PWID.IPACTwareDescriptor

        ' The format is viewed as a descriptor only to read the id used as the key.
        descriptor = var

        m_DatasetCol.Add(var, descriptor.id)
    End Sub

    Public ReadOnly Property Count() As Integer Implements PWID.IPACTwareDatasetFormatCollection.Count
        Get
            Count = m_DatasetCol.Count
        End Get
    End Property

    Public Function Item(ByVal index As Object) As PWID.IPACTwareDatasetFormat Implements PWID.IPACTwareDatasetFormatCollection.Item
        Return m_DatasetCol.Item(index)
    End Function
End Class
