' Stand-in for the frame application's utility library PWUtil4: a small working version of the
' classes the scanner uses, with only the members it calls.
Imports System.Globalization
Imports System.IO
Imports System.Xml

Namespace PWUtil4

    ''' <summary>
    ''' Base of the frame's objects: a descriptor with an id that is unique per instance unless
    ''' one is given, and a Dispose that runs the overridable Dispose(Boolean) once.
    ''' </summary>
    Public Class clsPWBase
        Implements PWID.IPACTwareDescriptor
        Implements IDisposable

        Private m_Id As String
        Private m_Disposed As Boolean

        Public Sub New()
            Me.New("")
        End Sub

        Public Sub New(ByVal id As String)
            If id = "" Then id = Guid.NewGuid().ToString("B")
            m_Id = id
        End Sub

        Public ReadOnly Property IPACTwareDescriptor_id() As String Implements PWID.IPACTwareDescriptor.id
            Get
                Return m_Id
            End Get
        End Property

        Public Overridable ReadOnly Property IPACTwareInfomation_Name() As String
            Get
                Return TypeName(Me)
            End Get
        End Property

        Public ReadOnly Property IsDisposed() As Boolean
            Get
                Return m_Disposed
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not m_Disposed Then m_Disposed = Dispose(True)
        End Sub

        ''' <summary>
        ''' Returns True when the object is disposed.
        ''' </summary>
        Protected Overridable Function Dispose(ByVal disposing As Boolean) As Boolean
            Return True
        End Function
    End Class

    ''' <summary>
    ''' 1-based collection with optional keys. Item gives the default for a missing key; Add of an
    ''' existing key and Remove of a missing one throw.
    ''' </summary>
    Public Class clsCollection
        Private m_Col As New Collection

        Public Sub Add(ByVal item As Object, Optional ByVal key As String = Nothing, Optional ByVal before As Object = Nothing, Optional ByVal after As Object = Nothing)
            m_Col.Add(item, key, before, after)
        End Sub

        Public Function Item(ByVal index As Object, Optional ByVal [default] As Object = Nothing) As Object
            If TypeOf index Is String AndAlso Not m_Col.Contains(CStr(index)) Then Return [default]
            Return m_Col.Item(index)
        End Function

        Public Sub Remove(ByVal key As String)
            m_Col.Remove(key)
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return m_Col.Count
            End Get
        End Property
    End Class

    Public Class clsStringUtil
        ''' <summary>
        ''' Returns the text before the first delimiter and leaves the text after it in text; found
        ''' gets the delimiter. Without the delimiter the whole text is returned, text and found
        ''' become "".
        ''' </summary>
        Public Shared Function NextString(ByRef text As String, ByVal delimiter As String, ByRef found As String, ByVal ignorecase As Boolean) As String
            Dim result As String = text
            Dim pos As Integer = text.IndexOf(delimiter, If(ignorecase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal))
            If pos < 0 Then
                text = ""
                found = ""
            Else
                result = text.Substring(0, pos)
                text = text.Substring(pos + delimiter.Length)
                found = delimiter
            End If
            Return result
        End Function

        Public Shared Function ResolveString(ByVal text As String, ByVal placeholder As String, ByVal value As String) As String
            Return text.Replace(placeholder, value)
        End Function
    End Class

    Public Class clsFile
        Public Shared Function FileExist(ByVal path As String) As Boolean
            Return File.Exists(path)
        End Function

        ''' <summary>
        ''' The file name after the last "\" or "/".
        ''' </summary>
        Public Shared Function StripPath(ByVal path As String) As String
            Return path.Substring(path.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
        End Function
    End Class

    Public Class clsInifile
        ''' <summary>
        ''' Reads key=value from [section] of an INI file; names are compared without case. A
        ''' missing file, section or key gives the default.
        ''' </summary>
        Public Shared Function GetSettingIni(ByVal file As String, ByVal section As String, ByVal key As String, ByVal [default] As String) As String
            If Not IO.File.Exists(file) Then Return [default]
            Dim insection As Boolean = False
            For Each line As String In IO.File.ReadAllLines(file)
                line = line.Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    insection = String.Equals(line.Substring(1, line.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase)
                ElseIf insection AndAlso line.Contains("=") Then
                    Dim pos As Integer = line.IndexOf("="c)
                    If String.Equals(line.Substring(0, pos).Trim(), key, StringComparison.OrdinalIgnoreCase) Then Return line.Substring(pos + 1).Trim()
                End If
            Next
            Return [default]
        End Function
    End Class

    ''' <summary>
    ''' An XML document read by paths. The document's own prefixes are bound, and "x" is bound to
    ''' its default namespace. In GetInformation the last step of a path is an attribute.
    ''' </summary>
    Public Class clsXml
        Private m_Doc As New XmlDocument
        Private m_Ns As New XmlNamespaceManager(New NameTable)

        Public WriteOnly Property XmlStream() As String
            Set(ByVal value As String)
                m_Doc = New XmlDocument
                m_Doc.LoadXml(value)
                m_Ns = New XmlNamespaceManager(m_Doc.NameTable)
                For Each element As XmlElement In m_Doc.GetElementsByTagName("*")
                    For Each att As XmlAttribute In element.Attributes
                        If att.Prefix = "xmlns" Then
                            m_Ns.AddNamespace(att.LocalName, att.Value)
                        ElseIf att.Name = "xmlns" Then
                            m_Ns.AddNamespace("x", att.Value)
                        End If
                    Next
                Next
            End Set
        End Property

        Public ReadOnly Property OuterXml() As String
            Get
                Return m_Doc.OuterXml
            End Get
        End Property

        Public Function GetInformation(ByVal path As String, ByVal element As XmlElement, Optional ByVal [default] As String = "") As String
            Dim pos As Integer = path.LastIndexOf("/"c)
            Dim node As XmlNode = Context(element).SelectSingleNode(path.Substring(0, pos + 1) & "@" & path.Substring(pos + 1), m_Ns)
            If node Is Nothing Then Return [default]
            Return node.Value
        End Function

        Public Function GetFirstElement(ByVal path As String, Optional ByVal element As XmlElement = Nothing) As XmlElement
            Return TryCast(Context(element).SelectSingleNode(path, m_Ns), XmlElement)
        End Function

        ''' <summary>
        ''' The next sibling element of the same name, or Nothing.
        ''' </summary>
        Public Function GetNextElement(ByVal element As XmlElement) As XmlElement
            Dim node As XmlNode = element.NextSibling
            While node IsNot Nothing AndAlso node.Name <> element.Name
                node = node.NextSibling
            End While
            Return node
        End Function

        ''' <summary>
        ''' All elements of this name in the document that have an attribute with the value given.
        ''' </summary>
        Public Function FindElements(ByVal name As String, ByVal value As String) As XmlNodeList
            Return m_Doc.SelectNodes("//" & name & "[@*=""" & value & """]", m_Ns)
        End Function

        Private Function Context(ByVal element As XmlElement) As XmlNode
            If element Is Nothing Then Return m_Doc
            Return element
        End Function
    End Class

    ''' <summary>
    ''' The frame's folders: Path from FRAME_PATH, else the program's folder.
    ''' </summary>
    Public Class clsPACTware
        Private m_Path As String

        Public Sub New()
            m_Path = Environment.GetEnvironmentVariable("FRAME_PATH")
            If m_Path = "" Then m_Path = AppDomain.CurrentDomain.BaseDirectory
            m_Path = m_Path.TrimEnd("\"c, "/"c)
        End Sub

        Public ReadOnly Property Path() As String
            Get
                Return m_Path
            End Get
        End Property

        Public ReadOnly Property XMLSchemaPath() As String
            Get
                Return m_Path & "\Schemas\"
            End Get
        End Property

        Public ReadOnly Property XMLTemplatePath() As String
            Get
                Return m_Path & "\Templates\"
            End Get
        End Property
    End Class

    Public Class clsProtocol
        Implements PWID.IPACTwareProtocol

        Private m_Id As String
        Private m_Name As String

        Public Sub New(ByVal id As String, ByVal name As String)
            m_Id = id
            m_Name = name
        End Sub

        Public ReadOnly Property Id() As String Implements PWID.IPACTwareProtocol.Id
            Get
                Return m_Id
            End Get
        End Property

        Public ReadOnly Property Name() As String Implements PWID.IPACTwareProtocol.Name
            Get
                Return m_Name
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A plain 1-based list: the same protocol may stand in it more than once.
    ''' </summary>
    Public Class clsProtocolCollection
        Implements PWID.IPACTwareProtocolCollection

        Private m_List As New List(Of PWID.IPACTwareProtocol)

        Public Sub Add(ByVal protocol As PWID.IPACTwareProtocol)
            m_List.Add(protocol)
        End Sub

        Public ReadOnly Property IPACTwareProtocolCollection_Count() As Integer Implements PWID.IPACTwareProtocolCollection.Count
            Get
                Return m_List.Count
            End Get
        End Property

        Public Function IPACTwareProtocolCollection_Item(ByVal index As Object) As PWID.IPACTwareProtocol Implements PWID.IPACTwareProtocolCollection.Item
            Return m_List(CInt(index) - 1)
        End Function
    End Class

    ''' <summary>
    ''' Writes key/value data as one line of text: header and version, then key=value entries, all
    ''' separated by ";". Each value starts with its type letter (S string, N Nothing, B Boolean,
    ''' I Integer, L Long, C icon, P bitmap); icons and bitmaps are Base64. "%", ";", "=", CR and LF
    ''' are escaped, so the line holds no raw line break.
    ''' </summary>
    Public Class PWDataWriter
        Private m_Stream As Stream
        Private m_Text As New Text.StringBuilder

        Public Sub New(ByVal stream As Stream, ByVal header As String, ByVal version As String)
            m_Stream = stream
            m_Text.Append(Escape(header)).Append(";").Append(Escape(version))
        End Sub

        Private Shared Function Escape(ByVal text As String) As String
            Return text.Replace("%", "%25").Replace(";", "%3B").Replace("=", "%3D").Replace(vbCr, "%0D").Replace(vbLf, "%0A")
        End Function

        Private Sub Add(ByVal key As String, ByVal typ As String, ByVal value As String)
            m_Text.Append(";").Append(Escape(key)).Append("=").Append(typ).Append(Escape(value))
        End Sub

        Public Sub AddData(ByVal key As String, ByVal value As String)
            If value Is Nothing Then Add(key, "N", "") Else Add(key, "S", value)
        End Sub

        Public Sub AddData(ByVal key As String, ByVal value As Boolean)
            Add(key, "B", If(value, "1", "0"))
        End Sub

        Public Sub AddData(ByVal key As String, ByVal value As Integer)
            Add(key, "I", value.ToString(CultureInfo.InvariantCulture))
        End Sub

        Public Sub AddData(ByVal key As String, ByVal value As Long)
            Add(key, "L", value.ToString(CultureInfo.InvariantCulture))
        End Sub

        Public Sub AddData(ByVal key As String, ByVal value As System.Drawing.Icon)
            If value Is Nothing Then Add(key, "N", "") : Return
            Dim ms As New MemoryStream
            value.Save(ms)
            Add(key, "C", Convert.ToBase64String(ms.ToArray()))
        End Sub

        Public Sub AddData(ByVal key As String, ByVal value As System.Drawing.Bitmap)
            If value Is Nothing Then Add(key, "N", "") : Return
            Dim ms As New MemoryStream
            value.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
            Add(key, "P", Convert.ToBase64String(ms.ToArray()))
        End Sub

        Public Sub Close()
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(m_Text.ToString())
            m_Stream.Write(bytes, 0, bytes.Length)
            m_Stream.Flush()
        End Sub
    End Class

    ''' <summary>
    ''' Reads what PWDataWriter wrote. GetValue leaves the default when the key is missing.
    ''' </summary>
    Public Class PWDataReader
        Private m_Values As New Dictionary(Of String, String)

        Public Sub New(ByVal stream As Stream, ByVal closestream As Boolean)
            Dim bytes(CInt(stream.Length - stream.Position) - 1) As Byte
            stream.Read(bytes, 0, bytes.Length)
            If closestream Then stream.Close()
            Dim parts As String() = Text.Encoding.UTF8.GetString(bytes).Split(";"c)
            For i As Integer = 2 To parts.Length - 1
                Dim pos As Integer = parts(i).IndexOf("="c)
                m_Values(Unescape(parts(i).Substring(0, pos))) = Unescape(parts(i).Substring(pos + 1))
            Next
        End Sub

        Private Shared Function Unescape(ByVal text As String) As String
            Return text.Replace("%0A", vbLf).Replace("%0D", vbCr).Replace("%3D", "=").Replace("%3B", ";").Replace("%25", "%")
        End Function

        ''' <summary>
        ''' The stored entry, type letter first, or Nothing when the key is missing.
        ''' </summary>
        Private Function Lookup(ByVal key As String) As String
            Dim raw As String = Nothing
            m_Values.TryGetValue(key, raw)
            Return raw
        End Function

        Public Sub GetValue(ByVal key As String, ByRef value As String, ByVal [default] As String)
            Dim raw As String = Lookup(key)
            If raw Is Nothing Then
                value = [default]
            ElseIf raw.StartsWith("N") Then
                value = Nothing
            Else
                value = raw.Substring(1)
            End If
        End Sub

        Public Sub GetValue(ByVal key As String, ByRef value As Boolean, ByVal [default] As Boolean)
            Dim raw As String = Lookup(key)
            value = If(raw Is Nothing, [default], raw = "B1")
        End Sub

        ''' <summary>
        ''' With exacttype, an entry that was not written as Integer leaves the default; without
        ''' it, the entry's leading number is taken.
        ''' </summary>
        Public Sub GetValue(ByVal key As String, ByRef value As Integer, ByVal [default] As Integer, Optional ByVal exacttype As Boolean = False)
            Dim raw As String = Lookup(key)
            If raw Is Nothing OrElse (exacttype And Not raw.StartsWith("I")) Then
                value = [default]
            Else
                value = CInt(Val(raw.Substring(1)))
            End If
        End Sub

        Public Sub GetValue(ByVal key As String, ByRef value As Long, ByVal [default] As Long)
            Dim raw As String = Lookup(key)
            value = If(raw Is Nothing, [default], CLng(Val(raw.Substring(1))))
        End Sub

        Public Sub GetValue(ByVal key As String, ByRef value As System.Drawing.Icon, ByVal [default] As System.Drawing.Icon)
            Dim raw As String = Lookup(key)
            If raw Is Nothing Then
                value = [default]
            ElseIf raw.StartsWith("C") Then
                value = New System.Drawing.Icon(New MemoryStream(Convert.FromBase64String(raw.Substring(1))))
            Else
                value = Nothing
            End If
        End Sub

        Public Sub GetValue(ByVal key As String, ByRef value As System.Drawing.Bitmap, ByVal [default] As System.Drawing.Bitmap)
            Dim raw As String = Lookup(key)
            If raw Is Nothing Then
                value = [default]
            ElseIf raw.StartsWith("P") Then
                value = New System.Drawing.Bitmap(New MemoryStream(Convert.FromBase64String(raw.Substring(1))))
            Else
                value = Nothing
            End If
        End Sub
    End Class

    ''' <summary>
    ''' The frame's trace sink; the scanner only creates it.
    ''' </summary>
    Public Class clsDebug
    End Class

    ''' <summary>
    ''' Measures from its creation; ToString gives the time passed.
    ''' </summary>
    Public Class clsTimeMeasure
        Private m_Watch As Stopwatch = Stopwatch.StartNew()

        Public Overrides Function ToString() As String
            Return m_Watch.ElapsedMilliseconds.ToString(CultureInfo.InvariantCulture) & " ms"
        End Function
    End Class

End Namespace
