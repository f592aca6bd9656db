' Provides the logging and error reporting shared across the project. Until SetDebugState turns
' m_DebugActive on, every trace and ShowData call does nothing, while ShowExeption still reports.
' Trace calls come in In/Out pairs around a method: In logs and then raises m_StackDepth, and Out
' lowers it and then logs, so each pair prints at the same indent and nested calls sit one space
' deeper. ShowData sends each line to an optional late-bound trace object and, once a scan has set
' PWDO, to the scan's log.
Imports System
Imports System.Reflection
Imports PWID
Imports PWUtil4
Friend Module modDebug

    ''' <summary>
    ''' These are the log levels for ShowData. PROT_ERROR maps to Fehler, PROT_TRACE to Info3, and
    ''' PROT_INFO or any other value to Info5.
    ''' </summary>
    Public Const PROT_INFO As Integer = 0
    Public Const PROT_ERROR As Integer = 1
    Public Const PROT_TRACE As Integer = 2

    Private m_Name As String

    Private m_DebugClass As clsDebug


    Friend Sub SetDebugState(active As Boolean)
        ' m_Name is derived from the calling assembly's full name and is passed as the source name
        ' to m_TracObj.
        m_Name = Assembly.GetCallingAssembly.FullName
        m_Name = clsStringUtil.NextString(m_Name, ",", "", False)

        m_DebugClass = New clsDebug()
        m_DebugActive = active
    End Sub

    Private m_DebugActive As Boolean = False
    Private m_StackDepth As Integer = 0

    Private m_TracObj As Object = Nothing

    Private Declare Auto Function FindWindow Lib "user32" Alias "FindWindow" ( _
    ByVal lpClassName As Integer, _
    ByVal lpWindowName As String) _
    As Integer


    Public Sub ShowExeption(ByVal exp As System.Exception, Optional ByVal additionalinfo As String = "")
        Try
            Dim local_modebug As Boolean = True
            Dim method As MethodBase
            ' Frame 1 is the method whose Catch called ShowExeption, so the report names that
            ' method rather than ShowExeption itself.
            Dim sf = New StackFrame(1) ' wenn mit show exception gearbeitet wird immer vorherige informationen übernehmen

            method = sf.GetMethod()


            If m_DebugActive Then
                ShowData(PROT_ERROR, Space(m_StackDepth) & "ERROR: " & exp.Message)

            End If
            ' The report goes to the scan through PWDO. If PWDO is Nothing or ShowError throws,
            ' local_modebug becomes False and a message box shows the same text instead.
            If PWDO IsNot Nothing Then
                Try
                    PWDO.ShowError("!!!!! Unhandled PACTware Exception !!!!" & vbCrLf & vbCrLf & _
                                                "METHOD: " & method.ReflectedType.Name & "->" & method.Name & vbCrLf & _
                                                "ERROR : " & exp.ToString & _
                                                IIf(additionalinfo <> "", vbCrLf & "Additional information: " & additionalinfo, ""))

                Catch
                    local_modebug = False
                End Try
            Else
                local_modebug = False
            End If
            If Not local_modebug Then
                MsgBox("!!!!! Unhandled PACTware Exception !!!!" & vbCrLf & vbCrLf & _
                                    "METHOD: " & method.ReflectedType.Name & "->" & method.Name & vbCrLf & _
                                    "ERROR : " & exp.ToString & IIf(additionalinfo <> "", vbCrLf & "Additional information: " & additionalinfo, ""), MsgBoxStyle.Information)

            End If
        Catch
        End Try
    End Sub

    Public Sub ShowData(ByVal typ As Integer, ByVal datastr As String, Optional ByVal src As [Object] = Nothing, Optional ByVal dest As [Object] = Nothing)
        If m_DebugActive Then
            Dim logtyp As PACTwareEnumLogTyp
            Try
                ' typdef zurückcasten
                If m_TracObj IsNot Nothing Then
                    m_TracObj.ShowData(m_Name, CShort(typ), Space(m_StackDepth) & datastr)
                End If
            Catch
                ' Clearing the trace object on any failure stops later lines from calling it
                ' again. PWDO logging below still runs.
                m_TracObj = Nothing
            End Try

            If PWDO IsNot Nothing Then
                Select Case typ
                    Case modDebug.PROT_ERROR
                        logtyp = PACTwareEnumLogTyp.Fehler
                    Case modDebug.PROT_TRACE
                        logtyp = PACTwareEnumLogTyp.Info3
                    Case Else
                        logtyp = PACTwareEnumLogTyp.Info5
                End Select
                PWDO.ShowLog(logtyp, datastr)
            End If
        End If
    End Sub


    Public Sub TraceCallbackFDTIn(ByVal text As String, Optional ByVal src As IPACTwareDescriptor = Nothing)
        If m_DebugActive Then
            Try
                ShowData(PROT_TRACE, "+FDT->" + text, src, PWDO)
                ' Raised only after logging and only while debug is active, so the matching Out
                ' call brings it back. At depth 0, In prints "+FDT->X" with no indent and leaves
                ' depth 1; the matching Out sets depth 0 and prints "-FDT->X" with no indent.
                m_StackDepth += 1
            Catch
            End Try
        End If
    End Sub

    Public Sub TraceFDTIn(ByVal text As String, Optional ByVal dest As IPACTwareDescriptor = Nothing)
        If m_DebugActive Then
            Try
                ShowData(PROT_TRACE, "+FDT->" + text, PWDO, dest)
                m_StackDepth += 1
            Catch
            End Try
        End If
    End Sub


    Public Sub TraceIn(Optional ByVal src As IPACTwareDescriptor = Nothing, Optional ByVal dest As IPACTwareDescriptor = Nothing)
        If m_DebugActive Then
            Try


                Dim method As MethodBase
                ' Frame 1 is the method that called TraceIn, so the line shows its class and
                ' method name.
                Dim sf = New StackFrame(1)

                method = sf.GetMethod()
                ShowData(PROT_TRACE, "+" + method.ReflectedType.Name + "->" + method.Name, src, dest)
                m_StackDepth += 1
            Catch
            End Try
        End If
    End Sub

    Public Sub TraceOut(Optional ByVal debugtime As clsTimeMeasure = Nothing, Optional ByVal src As IPACTwareDescriptor = Nothing, Optional ByVal dest As IPACTwareDescriptor = Nothing)
        If m_DebugActive Then
            Try
                Dim t As String
                Dim method As MethodBase
                Dim sf = New StackFrame(1)

                m_StackDepth -= 1
                ' Clamped so that an Out without its In, for example when debug was switched on
                ' between them, cannot push the indent below zero.
                If m_StackDepth < 0 Then m_StackDepth = 0

                method = sf.GetMethod()
                t = method.ReflectedType.Name + "->" + method.Name
                ' A timing object, if one is given, is appended in parentheses using its ToString.
                If debugtime IsNot Nothing Then t += " (" + debugtime.ToString() + ")"
                ShowData(PROT_TRACE, "-" + t, src, dest)
            Catch
            End Try
        End If
    End Sub

    Public Sub TraceCallbackFDTOut(ByVal text As String, Optional ByVal src As IPACTwareDescriptor = Nothing)
        If m_DebugActive Then
            Try


                m_StackDepth -= 1
                If m_StackDepth < 0 Then m_StackDepth = 0
                ShowData(PROT_TRACE, "-FDT->" + text, src, PWDO)
            Catch
            End Try
        End If
    End Sub

    Public Sub TraceFDTOut(ByVal text As String, Optional ByVal dest As IPACTwareDescriptor = Nothing)
        If m_DebugActive Then
            Try


                m_StackDepth -= 1
                If m_StackDepth < 0 Then m_StackDepth = 0
                ShowData(PROT_TRACE, "-FDT->" + text, PWDO, dest)
            Catch
            End Try
        End If
    End Sub

End Module
