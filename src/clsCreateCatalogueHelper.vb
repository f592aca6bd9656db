' Reports a catalogue scan as prefixed text messages. CreateCatalogue stores this instance in the
' global PWDO and then runs a clsCreateCatalogueIntern scan that calls back into it. Each callback
' builds a string such as "PROGRESSMAX:", "ERROR:" or "CATNODE:" followed by its data, and hands
' that string to SendText. The m_Cancel flag is the shared state: SetProgressState returns its
' inverse to the scan, and CreateCatalogue folds it into its result.
Imports PWID
Imports PWUtil4

Partial Public Class clsCreateCatalogueHelper
    Inherits clsPWBase

    ' Win32 Declarations
    Private Const WM_COPYDATA As Integer = (&H4A)

    ''' <summary>
    ''' Laid out like the Win32 COPYDATASTRUCT so it can be passed by reference to SendMessage.
    ''' Dispose frees lpData with LocalFree and then zeroes it, so a second Dispose does nothing.
    ''' </summary>
    Private Structure CopyDataStruct
        Implements IDisposable

        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr

        Public Sub Dispose() Implements System.IDisposable.Dispose
            If Me.lpData <> IntPtr.Zero Then
                LocalFree(Me.lpData)
                Me.lpData = IntPtr.Zero
            End If
        End Sub
    End Structure

    <System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True)> _
    Private Shared Function LocalFree(ByVal p As IntPtr) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True)> _
    Private Shared Function LocalAlloc(ByVal flag As Integer, ByVal size As Integer) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll")> _
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByRef lParam As CopyDataStruct) As Integer
    End Function

    ' Window member
    Private m_Cancel As Boolean
    Private m_WndHdl As IntPtr
    Private m_LastProgId As String

    Public Function CreateCatalogue() As Boolean
        Dim helper As clsCreateCatalogueIntern
        Dim ok As Boolean = False

        ' Must be set before the scan starts, because FDT callbacks and modDebug logging reach the
        ' scan only through PWDO.
        PWDO = Me ' setzt globale variable, dass es nur einen scan gibt

        ' start internen Dialog
        helper = New clsCreateCatalogueIntern(m_LastProgId)

        ok = helper.CreateCatalogue(Me)

        ' Returns False if the scan failed or cancel was set, even when the scan itself returned
        ' True.
        Return ok And Not m_Cancel
    End Function

    ' ==========================================================
    Public Sub SetProgressMax(ByVal value As Long)
        SendText("PROGRESSMAX:" & value.ToString)
    End Sub

    ' Abprüfung, ob cancel gedrückt wurde
    Public Function SetProgressState(ByVal value As Long, ByVal text As String) As Boolean
        ' For value 5 and text "Reading", the message is "PROGRESSSTATE:5|Reading". The scan keeps
        ' getting True until cancel is set.
        SendText("PROGRESSSTATE:" & value.ToString & "|" & text)
        Return Not m_Cancel
    End Function

    Public Sub ShowError(ByVal text As String)
        SendText("ERROR:" & text)
    End Sub

    Public Sub ShowLog(ByVal logtyp As PACTwareEnumLogTyp, ByVal text As String)
        SendText("TRACE:" & logtyp.ToString & "|" & text)
    End Sub

    Public Sub AddCatalogueNode(ByVal catnode As clsCatalogueNode)
        Dim text As String = catnode.GetData

        If text <> "" Then
            SendText("CATNODE:" & text)
        Else
            ' A node whose data could not be written is left out, and the scan goes on.
            ShowData(PROT_ERROR, "Error adding catalogue node: " & catnode.ProgId, Nothing, Nothing)
        End If

    End Sub
    Public Sub ScanDone()
        SendText("SCANDONE:")
    End Sub

    Public Sub ProgidDone(ByVal progid As String)
        SendText("PROGIDDONE:" & progid)
    End Sub

End Class
