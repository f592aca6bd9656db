' Wraps a .NET Stream so COM code can use it as a stream, a property bag and an error log. Stream
' calls forward to the wrapped stream. Property bag reads and writes go through a ResX reader or
' writer that is created over that same stream on first use. A property bag lookup that misses
' reports to the supplied error log, and this class's own AddError sends the message to debug
' output. After disposal, every stream method except Clone returns at once, writing zero to any
' count or position output it fills.
Imports System.Resources
Imports System.IO
Imports Jigfdt.COMInterop
Imports System.Runtime.InteropServices

' .NET to COM streamable object
<CLSCompliant(False)> _
Public Class clsComStream
  Inherits PWUtil4.clsPWBase
  Implements UCOMIStream
  Implements UCOMIPropertyBag

  Implements UCOMIErrorLog

  ' possible for Seek function
  Private Const STREAM_SEEK_SET As Integer = 0
  Private Const STREAM_SEEK_CUR As Integer = 1
  Private Const STREAM_SEEK_END As Integer = 2

  ' possible for the STATSTG structure type
  Private Const STATFLAG_DEFAULT As Integer = 0
  Private Const STATFLAG_NONAME As Integer = 1
  Private Const STATFLAG_NOOPEN As Integer = 2

  Private m_Stream As Stream = Nothing
  ''' <summary>
  ''' Reader and writer are created lazily and then reused, so several property reads share one
  ''' reader over the stream.
  ''' </summary>
  Private m_PropReader As ResXResourceReader = Nothing
  Private m_PropWriter As ResXResourceWriter = Nothing

  Public Sub New(ByVal stream As stream)
    m_Stream = stream
  End Sub

  ''' <summary>
  ''' Reader and writer are closed only when disposing is True; the references are cleared in both
  ''' cases.
  ''' </summary>
  Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
    If disposing Then
      If Not m_PropWriter Is Nothing Then
        m_PropWriter.Close()
      End If
      If Not m_PropReader Is Nothing Then
        m_PropReader.Close()
      End If
    End If
    m_Stream = Nothing
    m_PropWriter = Nothing
    m_PropReader = Nothing
    Return MyBase.Dispose(disposing)
  End Function

  ''' <summary>
  ''' Scans the entries in order and returns the first whose key matches exactly. For example, key
  ''' "Width" with no such entry sets entryavailable to False and returns defval, which is Nothing
  ''' unless a default is given.
  ''' </summary>
  Private Function GetEntry(ByVal resxml As ResXResourceReader, ByVal key As String, Optional ByVal defval As Object = Nothing, Optional ByRef entryavailable As Boolean = False) As Object
    Dim de As DictionaryEntry
    For Each de In resxml
      If CStr(de.Key) = key Then
        entryavailable = True
        Return de.Value
      End If
    Next
    entryavailable = False
    Return defval
  End Function

#Region "UCOMIStream"

  Public Sub Clone(ByRef ppstm As UCOMIStream) Implements UCOMIStream.Clone
    ' The clone shares the same Stream object, so a seek or write through one wrapper moves and
    ' changes the other; the clone starts with no ResX reader or writer.
    ppstm = New clsComStream(m_Stream)
  End Sub

  Public Sub Commit(ByVal grfCommitFlags As Integer) Implements UCOMIStream.Commit
    If IsDisposed Then Exit Sub
    m_Stream.Flush()
  End Sub

  Public Sub CopyTo(ByVal pstm As UCOMIStream, ByVal cb As Long, ByVal pcbRead As System.IntPtr, ByVal pcbWritten As System.IntPtr) Implements UCOMIStream.CopyTo
    If IsDisposed Then Exit Sub
  End Sub

  Public Sub LockRegion(ByVal libOffset As Long, ByVal cb As Long, ByVal dwLockType As Integer) Implements UCOMIStream.LockRegion
    If IsDisposed Then Exit Sub
  End Sub

  Public Sub Read(ByVal pv() As Byte, ByVal cb As Integer, ByVal pcbRead As System.IntPtr) Implements UCOMIStream.Read
    If IsDisposed Then
      If pcbRead <> IntPtr.Zero Then
        Marshal.WriteInt32(pcbRead, 0)
      End If
      Exit Sub
    End If

    Dim bytecount As Integer
    ' The stream may return fewer bytes than cb, and 0 at end of stream; pcbRead gets the actual
    ' count.
    bytecount = m_stream.Read(pv, 0, cb)
    If pcbRead <> IntPtr.Zero Then
      Marshal.WriteInt32(pcbRead, bytecount)
    End If
  End Sub

  Public Sub Revert() Implements UCOMIStream.Revert
    If IsDisposed Then Exit Sub
    m_Stream.Seek(0, SeekOrigin.Begin)
  End Sub

  Public Sub Seek(ByVal dlibMove As Long, ByVal dwOrigin As Integer, ByVal plibNewPosition As System.IntPtr) Implements UCOMIStream.Seek
    If IsDisposed Then
      If plibNewPosition <> IntPtr.Zero Then
        Marshal.WriteInt64(plibNewPosition, 0)
      End If
      Exit Sub
    End If

    ' Any other origin value leaves the position unchanged, but the current position is still
    ' reported.
    Select Case dwOrigin
      Case STREAM_SEEK_CUR : m_Stream.Seek(dlibMove, SeekOrigin.Current)
      Case STREAM_SEEK_SET : m_Stream.Seek(dlibMove, SeekOrigin.Begin)
      Case STREAM_SEEK_END : m_Stream.Seek(dlibMove, SeekOrigin.End)
    End Select
    If plibNewPosition <> IntPtr.Zero Then
      Marshal.WriteInt64(plibNewPosition, m_Stream.Position)
    End If
  End Sub

  Public Sub SetSize(ByVal libNewSize As Long) Implements UCOMIStream.SetSize
    If IsDisposed Then Exit Sub
    m_Stream.SetLength(libNewSize)
  End Sub

  Public Sub Stat(ByRef pstatstg As System.Runtime.InteropServices.STATSTG, ByVal grfStatFlag As Integer) Implements UCOMIStream.Stat
    If IsDisposed Then Exit Sub
    ' Only a flag of 0 fills in the name; every other flag leaves pwcsName and the other fields as
    ' the caller passed them, except cbSize.
    If grfStatFlag = STATFLAG_DEFAULT Then
      pstatstg.pwcsName = Me.ToString()
    End If
    pstatstg.cbSize = m_stream.Length
  End Sub

  Public Sub UnlockRegion(ByVal libOffset As Long, ByVal cb As Long, ByVal dwLockType As Integer) Implements UCOMIStream.UnlockRegion
    If IsDisposed Then Exit Sub
  End Sub

  Public Sub Write(ByVal pv() As Byte, ByVal cb As Integer, ByVal pcbWritten As System.IntPtr) Implements UCOMIStream.Write
    If IsDisposed Then
      If pcbWritten <> IntPtr.Zero Then
        Marshal.WriteInt32(pcbWritten, 0)
      End If
      Exit Sub
    End If

    ' A zero or negative count writes nothing and leaves pcbWritten untouched.
    If cb <= 0 Then
      Exit Sub
    End If

    m_Stream.Write(pv, 0, cb)
    If pcbWritten <> IntPtr.Zero Then
      ' Stream.Write either writes all cb bytes or throws, so cb is reported as the count written.
      Marshal.WriteInt32(pcbWritten, cb)
    End If
  End Sub

#End Region

#Region "UCOMIPropertyBag"

  Private Sub Read(ByVal pszPropName As String, ByRef pVar As Object, ByVal pErrorLog As UCOMIErrorLog) Implements UCOMIPropertyBag.Read
    If IsDisposed Then Exit Sub
    Dim flg As Boolean = True
    If m_PropReader Is Nothing Then
      m_PropReader = New ResXResourceReader(m_Stream)
    End If

    ' GetEntry overwrites flg, so its starting value of True has no effect; a missing property
    ' returns Nothing in pVar.
    pVar = GetEntry(m_PropReader, pszPropName, , flg)

    If flg = False Then
      Dim ei As New System.Runtime.InteropServices.EXCEPINFO
      ei.bstrDescription = "Not found"
      If Not pErrorLog Is Nothing Then
        pErrorLog.AddError(pszPropName, ei)
      End If
    End If

  End Sub

  Public Sub Write(ByVal pszPropName As String, ByRef pVar As Object) Implements UCOMIPropertyBag.Write
    If IsDisposed Then Exit Sub
    If m_PropWriter Is Nothing Then
      m_PropWriter = New ResXResourceWriter(m_Stream)
    End If
    ' AddResource only queues the value; ResXResourceWriter writes the XML to the stream when it
    ' is generated or closed, which here happens in Dispose.
    m_PropWriter.AddResource(pszPropName, pVar)
  End Sub
#End Region

#Region "UCOMIErrorLog"

  Public Sub AddError(ByVal pszPropName As String, ByVal pExcepInfo As System.Runtime.InteropServices.EXCEPINFO) Implements UCOMIErrorLog.AddError
    modDebug.ShowData(PROT_ERROR, "PropertyBag Reader Error: " & pszPropName & " - " & pExcepInfo.bstrDescription, Nothing, Nothing)
  End Sub

#End Region

End Class
