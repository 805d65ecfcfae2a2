' Reads records one after another from a binary file through a BinaryReader that the constructor
' opens and Done closes. Each record is a header whose fields are chosen by the PositionAttributes
' bit mask. The header is followed by a one-byte count and that many five-byte process-data
' entries, each an order byte plus an Int32. m_CalcHeaderLength turns the mask into the minimum
' record length, and Read2 checks it against the bytes left before it parses anything. The nested
' structures hold one decoded record and its process values. The flag enum selects fixed-length
' mode, date tolerance and trace logging.
Imports System.Diagnostics.Debug

Namespace BinFile

''' <summary>
''' The fields are Protected so that the validating subclasses can read the stream position, the
''' record length and the EOF flag directly.
''' </summary>
Public Class TLGBinReader
    Protected m_nFlags As TlgReaderFlags
    Protected m_nPositionAttributes As Xml.BasicComponents.PositionAttributes

    ''' <summary>
    ''' Minimum bytes in one record: the header fields selected by m_nPositionAttributes plus the
    ''' count byte, with no process-data entries.
    ''' </summary>
    Protected m_nRecordLength As Integer
    Protected m_br As System.IO.BinaryReader
    ''' <summary>
    ''' Set only when fewer than m_nRecordLength bytes remain at the start of Read2; a record whose
    ''' entries are cut short leaves it False.
    ''' </summary>
    Protected m_bEOFReached As Boolean

    Public Sub New(sBinFile As String, nFlags As TlgReaderFlags, nPositionAttributes As Xml.BasicComponents.PositionAttributes)
        m_New(sBinFile, nFlags, nPositionAttributes)
    End Sub
    Private Sub m_New(sBinFile As String, nFlags As TlgReaderFlags, nPositionAttributes As Xml.BasicComponents.PositionAttributes)
        m_nFlags = nFlags
        ' In fixed-length mode the caller's attribute mask is ignored and paFull31 is used, so
        ' every file read that way shares one header layout.
        If nFlags And TlgReaderFlags.trfRsFixedLength Then
            m_nPositionAttributes = Xml.BasicComponents.PositionAttributes.paFull31
            ' m_nPositionAttributes must be assigned before m_CalcHeaderLength runs, because the
            ' length is computed from that field.
            m_nRecordLength = m_CalcHeaderLength
        Else
            m_nPositionAttributes = nPositionAttributes
            m_nRecordLength = m_CalcHeaderLength
        End If

        m_Log(IO.Path.GetFileName(sBinFile))
        ' The file is opened read-only with FileMode.Open, so a missing file throws here; the
        ' stream stays open until Done.
        m_br = New System.IO.BinaryReader(IO.File.Open(sBinFile, IO.FileMode.Open, IO.FileAccess.Read))
        m_bEOFReached = False
    End Sub
    ''' <summary>
    ''' A second call does nothing because the reader is set to Nothing after closing; Read2 after
    ''' Done fails on the Nothing reader.
    ''' </summary>
    Public Sub Done()
        If m_br IsNot Nothing Then
            m_br.Close()
            m_br = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Parses one record at the current position. It returns False without moving when fewer than
    ''' m_nRecordLength bytes remain. It also returns False when the count byte announces more
    ''' entries than the file still holds, leaving the stream just past the header.
    ''' </summary>
    Public Function Read2(ByRef tlgRet As TLG_Struct) As Boolean
        Dim bret As Boolean = True
        Dim idlv As Integer
        Dim nFilePosition As Long
        ' Resets every field to its default, so fields absent from the mask read as zero and the
        ' entry array is Nothing.
        tlgRet = Nothing

        If bret Then
            nFilePosition = m_br.BaseStream.Seek(0, IO.SeekOrigin.Current)
            ' Example: with only paTimeStartA, paPositionNorthA and paPositionEastB set, the
            ' length is 6+4+4+1 = 15, so at position 990 of a 1000-byte file 1005 > 1000 ends the
            ' read.
            If nFilePosition + m_nRecordLength > m_br.BaseStream.Length Then
                m_bEOFReached = True
                bret = False
            End If
        End If

        If bret Then
            ' Fields are read in this fixed order, which must match m_CalcHeaderLength byte for
            ' byte; adding a field needs the same change in both methods.
            If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paTimeStartA Then
                tlgRet.nTimeOfDay = m_br.ReadUInt32
                tlgRet.snDate = m_br.ReadUInt16
            End If
            If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paPositionNorthA Then
                tlgRet.nPositionNorth = m_br.ReadInt32
            End If
            If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paPositionEastB Then
                tlgRet.nPositionEast = m_br.ReadInt32
            End If
            If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paPositionUpC Then
                tlgRet.nPositionUp = m_br.ReadInt32
            End If
            If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paPositionStatusD Then
                tlgRet.bPositionStatus = m_br.ReadByte
            End If
            If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paPdopE Then
                tlgRet.snPDOP = m_br.ReadUInt16
            End If
            If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paHdopF Then
                tlgRet.snHDOP = m_br.ReadUInt16
            End If
            If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paNumberOfSatellitesG Then
                tlgRet.bNumberOfSatellites = m_br.ReadByte
            End If
            If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paGpsUtcTimeH Then
                tlgRet.nGpsUtcTime = m_br.ReadUInt32
            End If
            If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paGpsUtcDateI Then
                tlgRet.snGpsUtcDate = m_br.ReadUInt16
            End If
            ' The count byte is read whatever the mask, so nNumDlv lies in 0..255.
            tlgRet.nNumDlv = m_br.ReadByte


            If tlgRet.nNumDlv > 0 Then
                'Prüfen ob das File hinreichend lang ist, da manche Aufnahmen bereits (mehr oder weniger) einstarteten. 
                If m_br.BaseStream.Seek(0, IO.SeekOrigin.Current) + 5 * tlgRet.nNumDlv > m_br.BaseStream.Length Then
                    bret = False
                Else
                    ' The array holds exactly nNumDlv entries; with a count of 0 it stays Nothing.
                    ReDim tlgRet.apdvProcessDataValue(tlgRet.nNumDlv - 1)
                    For idlv = 0 To tlgRet.nNumDlv - 1
                        With tlgRet.apdvProcessDataValue(idlv)
                            .bDlvOrderNumber = m_br.ReadByte
                            .nProcessDataValue = m_br.ReadInt32
                        End With
                    Next
                End If
            End If
        End If
        Return bret
    End Function

    ''' <summary>
    ''' Sums the byte sizes of the fields Read2 reads for the current mask, plus one for the count
    ''' byte; with no mask bits set the result is 1.
    ''' </summary>
    Private Function m_CalcHeaderLength() As Integer
        Dim nRetHeaderLength As Integer = 0
        If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paTimeStartA Then
            nRetHeaderLength += 4
            nRetHeaderLength += 2
        End If
        If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paPositionNorthA Then
            nRetHeaderLength += 4
        End If
        If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paPositionEastB Then
            nRetHeaderLength += 4
        End If
        If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paPositionUpC Then
            nRetHeaderLength += 4
        End If
        If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paPositionStatusD Then
            nRetHeaderLength += 1
        End If
        If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paPdopE Then
            nRetHeaderLength += 2
        End If
        If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paHdopF Then
            nRetHeaderLength += 2
        End If
        If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paNumberOfSatellitesG Then
            nRetHeaderLength += 1
        End If
        If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paGpsUtcTimeH Then
            nRetHeaderLength += 4
        End If
        If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paGpsUtcDateI Then
            nRetHeaderLength += 2
        End If
        nRetHeaderLength += 1
        Return nRetHeaderLength
    End Function
    ''' <summary>
    ''' Writes through Trace only when trfDebugLog was among the flags passed to the constructor.
    ''' </summary>
    Protected Sub m_Log(sMessage As String)
        If m_nFlags And TlgReaderFlags.trfDebugLog Then
            Trace.WriteLine(sMessage)
        End If
    End Sub

    <System.Diagnostics.DebuggerDisplay("{ToString()}")>
    Public Structure PDV_Struct
        Public bDlvOrderNumber As Byte
        ''' <summary>
        ''' Read2 does not fill bLatencyApplied or nTimeError_ms; they stay at their defaults unless
        ''' other code sets them.
        ''' </summary>
        Public bLatencyApplied As Boolean
        Public nTimeError_ms As Integer
        Public nProcessDataValue As Integer

        Public Overrides Function ToString() As String
            Return String.Format("{{bDlvOrderNumber: {0}; bLatencyApplied: {1}, nTimeError_ms: {2}, nProcessDataValue: {3}}}", bDlvOrderNumber, bLatencyApplied, nTimeError_ms, nProcessDataValue)
        End Function
    End Structure
    <System.Diagnostics.DebuggerDisplay("{ToString()}")>
    Public Structure TLG_Struct
        Public nTimeOfDay As UInt32
        Public snDate As UInt16
        Public nPositionNorth As Int32
        Public nPositionEast As Int32
        Public nPositionUp As Int32
        Public bPositionStatus As Byte
        Public snPDOP As UInt16
        Public snHDOP As UInt16
        Public bNumberOfSatellites As Byte
        Public nGpsUtcTime As UInt32
        Public snGpsUtcDate As UInt16
        ''' <summary>
        ''' Read2 sets this from the count byte, and FindOrderNumber uses it as the bound of its
        ''' scan over apdvProcessDataValue.
        ''' </summary>
        Public nNumDlv As Integer
        Public apdvProcessDataValue() As PDV_Struct
        ''' <summary>
        ''' Read2 sets neither nGeometryOffsetFlags nor mptKras.
        ''' </summary>
        Public nGeometryOffsetFlags As GeometryOffsetFlags
        Public mptKras As MeterPoint


        Public Overrides Function ToString() As String
            Return String.Format("{{nTimeOfDay: {0}; nPositionNorth: {1}, nPositionEast: {2}, nNumDlv: {3}}}", nTimeOfDay, nPositionNorth, nPositionEast, nNumDlv)
        End Function
        ''' <summary>
        ''' Suche in aphdlPdv nach index des Eintrages mit DLV=bOrderNumber2Find. 
        ''' Wenn nicht enthalten, so liefere -1
        ''' </summary>
        Public Function FindOrderNumber(bOrderNumber2Find As Byte) As Integer
            ' Linear scan of the first nNumDlv entries that returns the first match; with a count
            ' of 0 the loop never runs and the result is -1, although the array is Nothing.
            For idlv As Integer = 0 To nNumDlv - 1
                If apdvProcessDataValue(idlv).bDlvOrderNumber = bOrderNumber2Find Then
                    Return idlv
                End If
            Next
            Return -1
        End Function
        ''' <summary>
        ''' Bilde für Levenshtein-Vergleiche einen String mit den wesentlichen Infos
        ''' </summary>
        Public Function LevenshteinString() As String
            ' The / operator yields a Double and Format rounds it, so 43,200,000 / 3,600,000 gives
            ' "12". The date keeps only its last two decimal digits (18,345 becomes 45), and each
            ' position is divided by one million, so records close in time and place give strings
            ' a small edit distance apart.
            Dim sRet As String = Format(nTimeOfDay / (60 * 60 * 1000), "00")
            sRet &= "-" & Format(snDate Mod 100, "00")
            sRet &= "-" & Format(nPositionNorth / 1000000, "000")
            sRet &= "-" & Format(nPositionEast / 1000000, "000")
            Return sRet
        End Function
    End Structure
    <System.Diagnostics.DebuggerDisplay("{ToString()}")>
    Public Structure MeterPoint
        Public dblX As Double
        Public dblY As Double

        Public Overrides Function ToString() As String
            Return String.Format("{{dblX: {0}; dblY: {1}}}", dblX, dblY)
        End Function
    End Structure


    ''' <summary>
    ''' The low four bits (_trfMaskRecordSet) select the record-set mode; the bits in _trfMaskFlags
    ''' are independent switches tested with And.
    ''' </summary>
    Enum TlgReaderFlags As Integer
        '0..15 record-set
        _trfMaskRecordSet = 15
        trfRsFixedLength = 1
        trfRsUsePtnAttributes = 2
        _trfMaskFlags = 240
        trfAllowDateMismatch = 2 ^ 5 ''= 32
        trfDebugLog = 2 ^ 6 ''= 64
    End Enum
    ''' <summary>
    ''' Bit values for nGeometryOffsetFlags, combined with Or.
    ''' </summary>
    Enum GeometryOffsetFlags As Integer
        gofOffsetApplied = 1
        gofKrasAvailable = 2
    End Enum
End Class

End Namespace
