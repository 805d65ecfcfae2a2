' Scans a binary time-log file and reports the positions farthest west, north, east and south
' among the records that its reader marks as valid. Reader settings come from a companion XML file
' with the same base name when one exists, and from fixed defaults otherwise. The result is -10
' when the binary file is missing, and otherwise the number of valid positions.
Imports System.IO
Imports Mivivel.Iso.Xml.BasicComponents

Namespace BinFile
Public Class TLGBinScanner

#Region "Public Functions"

    Public Function ExtractExtremities(ByVal sBinFile As String, _
                            ByRef ptnRetLeft As Xml.BasicComponents.PTN, _
                            ByRef ptnRetTop As Xml.BasicComponents.PTN, _
                            ByRef ptnRetRight As Xml.BasicComponents.PTN, _
                            ByRef ptnRetBottom As Xml.BasicComponents.PTN) As Integer
        ' Cleared first, so a missing file or a file with no valid positions leaves all four
        ' outputs as Nothing.
        ptnRetLeft = Nothing
        ptnRetTop = Nothing
        ptnRetRight = Nothing
        ptnRetBottom = Nothing

        Dim nRet As Integer

        If nRet >= 0 Then
            ' Validate BinFile
            If Not File.Exists(sBinFile) Then
                nRet = -10
            End If
        End If
        If nRet >= 0 Then
            ' GetExtremities ...
            Dim nCount As Integer
            Dim pa As PositionAttributes
            ' For example, TLG00001.bin is paired with TLG00001.xml in the same folder.
            Dim sXmlFile As String = Path.ChangeExtension(sBinFile, ".xml")
            If Not File.Exists(sXmlFile) Then
                nCount = 255    ' 31 PTN elements per DPTN set
                pa = PositionAttributes.paFull31
            Else
                Dim XReader As New TlgXmlReader
                XReader.ReadAll(sXmlFile)
                nCount = XReader.Count
                pa = XReader.PositionAttributes
            End If
            Dim eFlags As TLGBinReader.TlgReaderFlags
            eFlags = TLGBinReader.TlgReaderFlags.trfRsUsePtnAttributes Or TLGBinReader.TlgReaderFlags.trfAllowDateMismatch Or TLGBinReader.TlgReaderFlags.trfDebugLog
            Dim Reader As New TlgBinReaderValid(sBinFile, eFlags, nCount, pa)
            Dim tlgPtn As TLGBinReader.TLG_Struct = Nothing
            Dim ptnTLG As PTN = Nothing
            While Reader.Read2(tlgPtn)
                If Reader.IsTlgPositionValid(tlgPtn) Then
                    ' nRet also counts valid positions, so the first valid record (nRet = 1) sets
                    ' all four extremes at once.
                    nRet += 1
                    m_Assign(ptnTLG, tlgPtn)
                    If nRet = 1 Then
                        ptnRetLeft = ptnTLG  ' West
                        ptnRetTop = ptnTLG   ' North
                        ptnRetRight = ptnTLG    ' East
                        ptnRetBottom = ptnTLG  ' South
                    Else
                        ' Every extreme starts from the same first point, so a point west of the
                        ' current left cannot also be east of the current right, and ElseIf loses
                        ' no update; the same holds for north and south.
                        If ptnTLG.PositionEast < ptnRetLeft.PositionEast Then
                            ptnRetLeft = ptnTLG  ' West
                        ElseIf ptnTLG.PositionEast > ptnRetRight.PositionEast Then
                            ptnRetRight = ptnTLG    ' East
                        End If

                        If ptnTLG.PositionNorth > ptnRetTop.PositionNorth Then
                            ptnRetTop = ptnTLG   ' North
                        ElseIf ptnTLG.PositionNorth < ptnRetBottom.PositionNorth Then
                            ptnRetBottom = ptnTLG  ' South
                        End If

                    End If
                End If
            End While
            Reader.Done()
            Reader = Nothing
        End If

        Return nRet
    End Function

#End Region

#Region "Private Implementation"
    Private Sub m_Assign(ByRef ptnDst As PTN, ByVal tlgSrc As Mivivel.Iso.BinFile.TLGBinReader.TLG_Struct)
        ' A new PTN for each record matters, because the output parameters keep references to
        ' earlier objects that later records would otherwise overwrite.
        ptnDst = New PTN()
        ' PTN
        With ptnDst
            ' Raw coordinates are scaled by 1e-7, so 523456789 becomes 52.3456789; the east value
            ' is scaled the same way, while altitude is copied unscaled.
            .PositionNorth = CDec(tlgSrc.nPositionNorth * 0.0000001)
            .PositionEast = CDec(tlgSrc.nPositionEast * 0.0000001)
            .PositionUP = tlgSrc.nPositionUp

            .PositionStatus = CType(tlgSrc.bPositionStatus, PTND)
            ' DOP
            .PDOP = CDec(tlgSrc.snPDOP * 0.1)
            .HDOP = CDec(tlgSrc.snHDOP * 0.1)

            .NumberOfSatellites = tlgSrc.bNumberOfSatellites

            .GpsUtcTime = tlgSrc.nGpsUtcTime
            .GpsUtcDate = tlgSrc.snGpsUtcDate
        End With
    End Sub
#End Region


End Class
End Namespace
