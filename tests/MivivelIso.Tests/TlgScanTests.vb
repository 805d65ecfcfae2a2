Imports Mivivel.Iso.BinFile

''' <summary>
''' Writes a small binary time log, optionally with its XML header, and checks extremity scanning
''' and DDI lookup in the XML reader.
''' </summary>
Public Class TlgScanTests
    ' North and east in 1e-7 degrees; the fourth record is "no fix" (-1/-1) and is not a position.
    Private Shared ReadOnly Positions As Integer()() = {
        New Integer() {523000000, 101000000},
        New Integer() {523500000, 100500000},
        New Integer() {522500000, 102000000},
        New Integer() {-1, -1},
        New Integer() {523100000, 101500000}}

    ''' <summary>
    ''' Writes one record per entry in Positions, with nTimeOfDay rising by 1000 per record and the
    ''' same single data log value in each. Returns the .bin path. The header, when requested, sits
    ''' beside it with the same base name and an .xml extension.
    ''' </summary>
    Private Shared Function WriteLog(ByVal bWithHeader As Boolean) As String
        Dim sDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        Dim sBin As String = Path.Combine(sDir, "TLG00001.bin")
        Dim writer As New TlgBinWriter(sBin)
        Dim pdv As TLGBinReader.PDV_Struct() = {New TLGBinReader.PDV_Struct With {.bDlvOrderNumber = 0, .nProcessDataValue = 1}}
        For i As Integer = 0 To Positions.Length - 1
            Dim tlg As New TLGBinReader.TLG_Struct With {
                .nTimeOfDay = CUInt(36000000 + i * 1000), .snDate = 16000US,
                .nPositionNorth = Positions(i)(0), .nPositionEast = Positions(i)(1),
                .bPositionStatus = 2, .nNumDlv = 1, .apdvProcessDataValue = pdv}
            Assert.True(writer.Write(tlg))
        Next
        writer.Done()
        If bWithHeader Then
            Dim header As New ISO_XmlTimeLog With {.Start = "", .Position = New PTN_TimeLog With {
                .PositionNorth = "", .PositionEast = "", .PositionUP = "", .PositionStatus = "", .PDOP = "",
                .HDOP = "", .NumberOfSatellites = "", .GpsUtcTime = "", .GpsUtcDate = ""}}
            header.DataLogValue = {New DLV_TimeLog With {.DataLogDDI = "E2F5", .DeviceElementIdRef = "DET1"}}
            Dim xmlWriter As New TlgXMLWriter(Path.ChangeExtension(sBin, ".xml"), header)
            xmlWriter.Write()
        End If
        Return sBin
    End Function

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub ExtremitiesAreTheOutermostValidPositions(ByVal bWithHeader As Boolean)
        Dim ptnWest As PTN = Nothing, ptnNorth As PTN = Nothing, ptnEast As PTN = Nothing, ptnSouth As PTN = Nothing
        ' Positions are divided by 1e7. West is the smallest east value, 100500000 → 10.05, and
        ' north is the largest north value, 523500000 → 52.35. East is 102000000 → 10.2, and south
        ' is 522500000 → 52.25. The -1/-1 record is skipped, so the count is 4 of 5, and status
        ' byte 2 comes back as PTND.DGNSS.
        Dim nCount As Integer = New TLGBinScanner().ExtractExtremities(WriteLog(bWithHeader), ptnWest, ptnNorth, ptnEast, ptnSouth)

        Assert.Equal(4, nCount)
        Assert.Equal(10.05D, ptnWest.PositionEast)
        Assert.Equal(52.35D, ptnNorth.PositionNorth)
        Assert.Equal(10.2D, ptnEast.PositionEast)
        Assert.Equal(52.25D, ptnSouth.PositionNorth)
        Assert.Equal(PTND.DGNSS, ptnSouth.PositionStatus)
    End Sub

    <Fact>
    Public Sub SelectorValveValueOfPgn65096IsReadAsGroundSpeed()
        Dim sXml As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml")
        ' The first DLV carries attributes D, E and F in addition to its DDI DFFE and its element
        ' reference.
        File.WriteAllText(sXml, "<TIM A=""""><PTN A="""" B=""""/>" &
                          "<DLV A=""DFFE"" C=""DET1"" D=""65096"" E=""0"" F=""15""/><DLV A=""0084"" C=""DET1""/></TIM>")
        Dim reader As New TlgXmlReader()
        Assert.Equal(2, reader.ReadAll(sXml))
        ' FindDDI for &HE006 is expected to return 0, the position of the first DLV, which was
        ' declared as DFFE. So the reader maps that DLV to a DDI other than its literal one.
        Assert.Equal(0S, reader.FindDDI(&HE006US, 0))
    End Sub

    <Fact>
    Public Sub MissingLogFileGivesMinusTen()
        Dim ptn As PTN = Nothing
        ' The same variable is passed ByRef for all four outputs. A missing log file returns -10
        ' and leaves it as Nothing.
        Assert.Equal(-10, New TLGBinScanner().ExtractExtremities("/nonexistent/TLG00009.bin", ptn, ptn, ptn, ptn))
        Assert.Null(ptn)
    End Sub
End Class
