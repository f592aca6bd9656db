''' <summary>
''' Holds one read-only classification string set by a Friend constructor, plus a collection class
''' that stores such items keyed by their descriptor id. The collection is filled only through its
''' Friend Add, so outside callers can only count items and fetch them by index or key.
''' </summary>
Public Class clsClassification
  Inherits PWUtil4.clsPWBase
  Implements PWID.IPACTwareClassification

  Private m_Classification As String

  Public ReadOnly Property _
      Classification() As String _
      Implements PWID.IPACTwareClassification.Classification
    Get
      Return m_Classification
    End Get
  End Property

  Friend Sub new( _
      ByVal classification As String)
    m_Classification = classification
  End Sub
End Class

Public Class clsClassificationCollection
  Inherits PWUtil4.clsPWBase
  Implements PWID.IPACTwareClassificationCollection

  Private m_Col As New PWUtil4.clsCollection()

  Friend Sub Add(ByVal var As PWID.IPACTwareClassification)
    ' The item must also implement IPACTwareDescriptor, because its id becomes the collection key;
    ' an item without that interface raises a cast error here, and nothing is added.
    Dim descriptor As PWID.IPACTwareDescriptor = var
    m_Col.Add(var, descriptor.id, Nothing, Nothing)
  End Sub

  Public ReadOnly Property Count() As Integer Implements PWID.IPACTwareClassificationCollection.Count
    Get
      Return m_Col.Count
    End Get
  End Property

  Function Item(ByVal index) As PWID.IPACTwareClassification Implements PWID.IPACTwareClassificationCollection.Item
    Item = m_Col.Item(index, Nothing)
  End Function

End Class
