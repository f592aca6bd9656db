Imports System.Runtime.InteropServices
Imports PWUtil4

Partial Public Class clsCreateCatalogueHelper

    ''' <summary>
    ''' wndhdl is the host window that receives the messages; lastprogid is the last ProgID of an
    ''' earlier scan, "" for a full scan.
    ''' </summary>
    Public Sub New(ByVal wndhdl As IntPtr, ByVal lastprogid As String)
        m_WndHdl = wndhdl
        m_LastProgId = lastprogid
    End Sub

    ''' <summary>
    ''' Arguments: the host window handle, optionally the last ProgID of an earlier scan, and
    ''' /trace. Returns 0 when the scan succeeded, else 1.
    ''' </summary>
    Public Shared Function Main() As Integer
        Dim args As New List(Of String)(System.Environment.GetCommandLineArgs().Skip(1))
        Dim trace As Boolean = args.Remove("/trace")

        PACTware = New clsPACTware
        FDTContainer = New clsFDTContainer
        SetDebugState(trace)

        Dim helper As New clsCreateCatalogueHelper(New IntPtr(CLng(args(0))), If(args.Count > 1, args(1), ""))
        Return If(helper.CreateCatalogue(), 0, 1)
    End Function

    ''' <summary>
    ''' Sends the text as UTF-8 in a WM_COPYDATA message. Once the host answers 0 (no window, or it
    ''' refused the message), m_Cancel stays set.
    ''' </summary>
    Private Sub SendText(ByVal text As String)
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
        Dim cds As New CopyDataStruct

        cds.cbData = bytes.Length
        cds.lpData = LocalAlloc(0, bytes.Length)
        Marshal.Copy(bytes, 0, cds.lpData, bytes.Length)
        If SendMessage(m_WndHdl, WM_COPYDATA, IntPtr.Zero, cds) = 0 Then
            m_Cancel = True
        End If
        cds.Dispose()
    End Sub

End Class
