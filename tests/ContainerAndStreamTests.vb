Imports System.IO
Imports System.Runtime.InteropServices
Imports Jigfdt.COMInterop
Imports PWDO_FDT12_CatalogScanner
Imports Xunit

''' <summary>
''' What DTMs and COM callers use in-process: the FDT container, a channel's protocols and
''' clsComStream.
''' </summary>
Public Class ContainerAndStreamTests

    ''' <summary>
    ''' The answer holds three bus categories: a with a required entry, b with a supported entry,
    ''' and c with no entry at all.
    ''' </summary>
    Private Class Channel
        Implements Jigfdt.Fdt100.IFdtCommunication

        Public Function GetSupportedProtocols() As String Implements Jigfdt.Fdt100.IFdtCommunication.GetSupportedProtocols
            Return "<FDT xmlns=""x-schema:DTMProtocolsSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml""><fdt:BusCategories>" &
                "<fdt:BusCategory busCategory=""a"" busCategoryName=""A""><fdt:CommunicationTypeEntry communicationType=""required""/></fdt:BusCategory>" &
                "<fdt:BusCategory busCategory=""b"" busCategoryName=""B""><fdt:CommunicationTypeEntry communicationType=""supported""/></fdt:BusCategory>" &
                "<fdt:BusCategory busCategory=""c"" busCategoryName=""C""/></fdt:BusCategories></FDT>"
        End Function
    End Class

    <Fact>
    Public Sub ChannelProtocolsHoldEachSupportedBusOnce()
        ' The required category a is dropped, while b and c are each kept once; the ids are
        ' upper-cased and put in braces, and the names come from busCategoryName.
        Dim protocols As PWID.IPACTwareProtocolCollection = modFDT12Utils.GetChannelProtocols(Nothing, New Channel)

        Assert.Equal({"{B}=B", "{C}=C"}, Enumerable.Range(1, protocols.Count).Select(Function(i) protocols.Item(i).Id & "=" & protocols.Item(i).Name))
    End Sub

    <Fact>
    Public Sub PreparedToReleaseDropsTheDtmUnderItsTag()
        Dim container As New clsFDTContainer
        ' Dummy tags count down from "-1", one for each DTM handed in.
        Assert.Equal("-1", container.GetDummyTag(New StubDtms.clsPlainDtm))
        Assert.Equal("-2", container.GetDummyTag(New StubDtms.clsPlainDtm))

        ' Releasing "-1" drops that DTM, so a later RemoveDummyTag("-1") throws; the unknown tag
        ' "-9" is ignored without an exception, and "-2" is still held.
        container.OnPreparedToRelease("-1")
        container.OnPreparedToRelease("-9")

        Assert.ThrowsAny(Of Exception)(Sub() container.RemoveDummyTag("-1"))
        container.RemoveDummyTag("-2")
    End Sub

    <Fact>
    Public Sub ContainerAnswersTheDtmRequests()
        modGlobalVariables.PACTware = New PWUtil4.clsPACTware
        Dim container As Jigfdt.Fdt100.IFdtContainer = New clsFDTContainer

        ' The schema path is the base directory with any trailing '/' removed, followed by
        ' "\Schemas\".
        Assert.Equal(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "\Schemas\", container.GetXmlSchemaPath())
        ' And, unlike AndAlso, calls all three methods, so each must return True for the dummy
        ' tag.
        Assert.True(container.LockDataSet("-1") And container.SaveRequest("-1") And container.UnlockDataSet("-1"))
    End Sub

#Disable Warning BC40000 ' UCOMIStream and STATSTG are what clsComStream implements.
    <Fact>
    Public Sub StreamWritesSeeksReadsAndSizes()
        Dim stream As UCOMIStream = New clsComStream(New MemoryStream)
        ' Write and Read report their count as an Int32 and Seek reports its position as an Int64,
        ' so one 8-byte buffer serves all of them.
        Dim result As IntPtr = Marshal.AllocHGlobal(8)
        Dim buffer(9) As Byte
        Dim stat As New STATSTG
        Try
            stream.Write({1, 2, 3, 4, 5}, 5, result)
            Assert.Equal(5, Marshal.ReadInt32(result))
            ' Origins 0, 1 and 2 are start, current and end. Traced: after writing 5 bytes, a seek
            ' of 1 from the start gives 1, +2 from current gives 3, and -4 from the end (5) gives
            ' 1, so reading up to 10 bytes returns the 4 bytes 2, 3, 4 and 5.
            stream.Seek(1, 0, result)
            Assert.Equal(1L, Marshal.ReadInt64(result))
            stream.Seek(2, 1, result)
            Assert.Equal(3L, Marshal.ReadInt64(result))
            stream.Seek(-4, 2, result)
            Assert.Equal(1L, Marshal.ReadInt64(result))
            stream.Read(buffer, 10, result)
            Assert.Equal(4, Marshal.ReadInt32(result))
            Assert.Equal({2, 3, 4, 5}, buffer.Take(4).Select(Function(b) CInt(b)))

            stream.Stat(stat, 0)
            Assert.Equal(5L, stat.cbSize)
            Assert.NotNull(stat.pwcsName)
            ' SetSize(2) cuts the 5 bytes down to 2, which the next Stat reports.
            stream.SetSize(2)
            stream.Stat(stat, 1)
            Assert.Equal(2L, stat.cbSize)

            ' A clone and Revert move the one shared position.
            Dim clone As UCOMIStream = Nothing
            stream.Clone(clone)
            clone.Revert()
            ' The read returns 2 bytes, the whole shortened stream, so the position is back at 0.
            stream.Read(buffer, 10, result)
            Assert.Equal(2, Marshal.ReadInt32(result))

            CType(stream, IDisposable).Dispose()
            ' After Dispose a read reports 0 bytes instead of throwing.
            stream.Read(buffer, 10, result)
            Assert.Equal(0, Marshal.ReadInt32(result))
        Finally
            ' The buffer is unmanaged, so it is freed here even when an assert fails.
            Marshal.FreeHGlobal(result)
        End Try
    End Sub
#Enable Warning BC40000

    Private Class ErrorLog
        Implements UCOMIErrorLog

        Public Names As New List(Of String)

#Disable Warning BC40000
        Public Sub AddError(ByVal pszPropName As String, ByVal pExcepInfo As EXCEPINFO) Implements UCOMIErrorLog.AddError
#Enable Warning BC40000
            ' Keeps one "name: description" entry for each AddError, which the property bag test
            ' compares.
            Names.Add(pszPropName & ": " & pExcepInfo.bstrDescription)
        End Sub
    End Class

    <Fact>
    Public Sub PropertyBagReadsBackWhatWasWritten()
        Dim bytes As New MemoryStream
        ' The bag writes into bytes, and a second clsComStream reads a copy of them back; the
        ' values are read in a different order from the one in which they were written.
        Dim bag As UCOMIPropertyBag = New clsComStream(bytes)
        bag.Write("Name", "LR 80")
        bag.Write("Count", 3)
        CType(bag, IDisposable).Dispose()

        Dim reader As UCOMIPropertyBag = New clsComStream(New MemoryStream(bytes.ToArray()))
        Dim log As New ErrorLog
        Dim value As Object = Nothing
        reader.Read("Count", value, log)
        Assert.Equal(3, value)
        reader.Read("Name", value, log)
        Assert.Equal("LR 80", value)
        ' A missing name sets value to Nothing and logs "Missing: Not found" once through the
        ' error log.
        reader.Read("Missing", value, log)
        Assert.Null(value)
        Assert.Equal({"Missing: Not found"}, log.Names)
    End Sub

End Class
