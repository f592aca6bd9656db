' Wraps a PWUtil4.clsCollection of device variants behind the PWID collection interface. Items
' enter only through the Friend Add, keyed by each variant's descriptor id; Count and Item forward
' to the backing collection.
Option Explicit On
Public Class clsDeviceVariantCollection
    Inherits PWUtil4.clsPWBase
    Implements PWID.IPACTwareDeviceVariantCollection

    Private m_VariantCol As New PWUtil4.clsCollection

    Public Sub New()
        MyBase.New()
    End Sub

    Friend Sub Add(ByVal var As PWID.IPACTwareDeviceVariant)
        Dim descriptor As PWID.IPACTwareDescriptor

        descriptor = var

        m_VariantCol.Add(var, descriptor.id)
    End Sub

    Public ReadOnly Property Count() As Integer Implements PWID.IPACTwareDeviceVariantCollection.Count
        Get
            Count = m_VariantCol.Count
        End Get
    End Property

    ''' <summary>
    ''' index is handed unchanged to the backing collection, so whatever key or position form that
    ''' collection accepts applies here.
    ''' </summary>
    Public Function Item(ByVal index As Object) As PWID.IPACTwareDeviceVariant Implements PWID.IPACTwareDeviceVariantCollection.Item
        Return m_VariantCol.Item(index)
    End Function
End Class
