' Read-only device variant record of name, info and order code, exposed through the PWID device
' variant interface and created only inside this assembly through the Friend constructor.
Option Explicit On
Public Class clsDeviceVariant
    Inherits PWUtil4.clsPWBase
    Implements PWID.IPACTwareDeviceVariant

    Dim m_Info As String
    Dim m_Name As String
    Dim m_OrderCode As String

    Public ReadOnly Property Info() As String Implements PWID.IPACTwareDeviceVariant.Info
        Get
            Return m_Info
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements PWID.IPACTwareDeviceVariant.Name
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property OrderCode() As String Implements PWID.IPACTwareDeviceVariant.OrderCode
        Get
            Return m_OrderCode
        End Get
    End Property

    ''' <summary>
    ''' The parameter order is name, info, ordercode, which differs from the field order, so callers
    ''' must pass values in parameter order.
    ''' </summary>
    Friend Sub New(ByVal name As String, ByVal info As String, ByVal ordercode As String)
        m_Info = info
        m_Name = name
        m_OrderCode = ordercode
    End Sub
End Class
