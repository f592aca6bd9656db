' Creates COM components by ProgID and prepares them as FDT DTMs. LoadDtm calls LoadComObject,
' views the result as IDtm and then initialises it through whichever persistence interface it
' offers. Both functions report failure through the optional errortext argument instead of
' throwing.
Option Explicit On
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Jigfdt.COMInterop

Module modAssemby

    'loads COM object
    Public Function LoadComObject(ByVal classname As String, Optional ByRef errortext As String = "") As Object

        Dim myComObj As Object

        myComObj = Nothing
        Try
            ' An unregistered ProgID makes CreateObject throw into the catch below.
            myComObj = CreateObject(classname)
            ' Cleared on success, so a caller that reuses the variable does not see an old
            ' message.
            errortext = ""

        Catch ex As Exception
            errortext = ex.Message
        End Try

        Return myComObj
    End Function

    Public Function LoadDtm(ByVal classname As String, Optional ByRef errortext As String = "") As Jigfdt.Fdt100.IDtm

        Dim dtmkomponent As Object
        Dim dtm As Jigfdt.Fdt100.IDtm
        dtm = Nothing

        dtmkomponent = LoadComObject(classname, errortext)

        If Not dtmkomponent Is Nothing Then
            Try
                dtm = dtmkomponent

                ' IPersistStreamInit is checked first, so a component that offers both interfaces
                ' gets only that InitNew call.
                If TypeOf dtmkomponent Is UCOMIPersistStreamInit Then
                    Dim persistInit As UCOMIPersistStreamInit = dtmkomponent
                    persistInit.InitNew()
                ElseIf TypeOf dtmkomponent Is UCOMIPersistPropertyBag Then
                    Dim persistProp As UCOMIPersistPropertyBag = dtmkomponent
                    persistProp.InitNew()
                End If

            Catch ex As Exception
                ' If the IDtm cast fails, dtm stays Nothing; if InitNew fails, the DTM is still
                ' returned while errortext holds the message.
                errortext = ex.Message
            End Try
        End If

        Return dtm
    End Function
End Module
