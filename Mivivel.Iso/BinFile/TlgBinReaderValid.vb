' Adds validation and resynchronisation on top of the raw record reader so that damaged stretches
' of a binary log can be skipped. TlgBinReaderValid.Read2 calls the base Read2 in a loop and
' judges each record with IsTlgValid and IsTlgPositionValid. When records stop validating, it
' probes byte by byte and then in larger jumps for a place where two consecutive records validate.
' Skipped bytes, valid records and records without a position add up in instance counters, which
' GetReadStatistics and PercentageSkipped expose. TlgBinReaderValidLevenshtein makes IsTlgValid
' stricter by also requiring each record to resemble most of the recently checked ones.
Namespace BinFile
Friend Class TlgBinReaderValid
    Inherits TLGBinReader
    Dim m_nNumDlv As Integer
    ''' <summary>
    ''' A negative nNumDlv turns off the process-data checks in IsTlgValid; otherwise it bounds both
    ''' the entry count and the order numbers.
    ''' </summary>
    Public Sub New(sBinFile As String, nFlags As TlgReaderFlags, nNumDlv As Integer, nPositionAttributes As Xml.BasicComponents.PositionAttributes)
        MyBase.New(sBinFile, nFlags, nPositionAttributes)
        m_nNumDlv = nNumDlv
    End Sub

    ''' Lies den nächsten GÜLTIGEN Satz ein. Habe ich ungültige Bereiche, werden diese überlesen
    Public Overloads Function Read2(ByRef tlgRet As TLG_Struct) As Boolean
        ' Step 1 tolerates up to five invalid records in a row; nChunckLength is how many
        ' single-byte offsets step 2 tries, and it is also how far step 3 jumps.
        Dim nHeadersFound As Integer = 5
        Dim nChunckLength As Integer = Me.m_nRecordLength + 1275
        Dim nCheckLength As Integer = nChunckLength
        '1=HeaderSuchen, 2=HeaderFinden, 3=ChunckSuchen
        Dim nNextStep As Byte = 1
        Dim nSeekPos As Long, nValidRecordPos As Long
        Dim nFaultyDataStart As Long
        Dim nRes As Integer = 0  '-1=Fehler/EOF;0=Keine;1=Gefunden
        Dim tlgCheck As New TLG_Struct

        tlgRet = Nothing
        ' The starting position is the reference for the skipped-bytes figure; nValidRecordPos
        ' starts here so that step 2 probes begin one byte after it.
        nFaultyDataStart = m_br.BaseStream.Seek(0, IO.SeekOrigin.Current)
        nValidRecordPos = nFaultyDataStart

        ' The loop ends only through Exit Do: nRes becomes 1 for an accepted record, or -1 when
        ' the base reader reports end of data or a truncated record.
        Do While nRes = 0
            Select Case nNextStep
                Case 1 ''' suchen in kurzem Bereich
                    nSeekPos = m_br.BaseStream.Seek(0, IO.SeekOrigin.Current)
                    Dim nCountHeaders As Integer = 1
                    ' A valid record without a usable position is counted but does not advance
                    ' nCountHeaders, so any run of such records is read through inside step 1.
                    While nCountHeaders <= nHeadersFound
                        If Not MyBase.Read2(tlgCheck) Then
                            nRes = -1
                            Exit Do
                        End If
                        If Me.IsTlgValid(tlgCheck) Then
                            ''' gefunden, so starte Hochlaufphase
                            nValidRecordPos = m_br.BaseStream.Seek(0, IO.SeekOrigin.Current)
                            If Me.IsTlgPositionValid(tlgCheck) Then
                                nRes = 1
                                Exit Do
                            Else
                                m_cRecodsWithoutPosition += 1
                            End If
                        Else
                            nCountHeaders += 1
                            ' Bytes up to the end of an invalid record count as skipped.
                            nSeekPos = m_br.BaseStream.Seek(0, IO.SeekOrigin.Current)
                        End If
                    End While
                    ''' hier für For gelandet, so ist noch nix OK
                    nNextStep = 2
                Case 2 ''' eben kein HEADER gefunden, so suche in größeren Bereichen
                    Dim nHasValid As Boolean
                    Dim nPosAfterReadingCandidate As Long, tlgKandidat2 As TLG_Struct
                    ' Tries every offset from 1 to nChunckLength bytes past nValidRecordPos. A
                    ' candidate counts only if the record after it also validates, so stray bytes
                    ' that happen to pass IsTlgValid are not accepted.
                    For nCountHeaders As Integer = 1 To nChunckLength
                        nSeekPos = nValidRecordPos + nCountHeaders
                        m_br.BaseStream.Seek(nSeekPos, IO.SeekOrigin.Begin)
                        If Not MyBase.Read2(tlgCheck) Then
                            nRes = -1
                            Exit Do
                        End If
                        If Me.IsTlgValid(tlgCheck) Then
                            '''' OK, ein Kandidat, aber vielleicht war es nur ein Glücksgriff, so dass wir den zweiten Kandidaten aufrufen, und prüfen ob ebenfalls plausibel
                            nPosAfterReadingCandidate = m_br.BaseStream.Position
                            tlgKandidat2 = New TLG_Struct
                            nHasValid = MyBase.Read2(tlgKandidat2)
                            ' Rewinds to just after the candidate so the lookahead record is not
                            ' consumed; if the lookahead read hits the end, nHasValid is False and
                            ' the candidate is rejected.
                            m_br.BaseStream.Seek(nPosAfterReadingCandidate, IO.SeekOrigin.Begin)
                            ' In the Levenshtein subclass every IsTlgValid call here, the
                            ' lookahead included, enters its record into that class's similarity
                            ' ring.
                            If nHasValid AndAlso Me.IsTlgValid(tlgKandidat2) Then
                                If Me.IsTlgPositionValid(tlgCheck) Then
                                    nRes = 1
                                    Exit Do
                                Else
                                    m_cRecodsWithoutPosition += 1
                                    nNextStep = 1
                                    ' Exit Select skips the nNextStep = 3 below, so reading
                                    ' continues record by record in step 1 from just after the
                                    ' candidate.
                                    Exit Select
                                End If
                            End If
                        End If
                    Next
                    ''' hier aus For gelandet? Dann läuft es nicht
                    nNextStep = 3
                Case 3 ''' die Antwort liegt in weiter Ferne
                    ' Jumps nCheckLength bytes past where the last step-2 read left the stream;
                    ' setting nValidRecordPos one byte back makes the next step-2 pass start
                    ' exactly at the landing point.
                    m_br.BaseStream.Seek(nCheckLength, IO.SeekOrigin.Current)
                    nValidRecordPos = m_br.BaseStream.Seek(0, IO.SeekOrigin.Current) - 1
                    nNextStep = 2
            End Select
        Loop
        ' nSeekPos is either the position after the last invalid record in step 1 or the probed
        ' offset in step 2, so the difference is the bytes passed over before the accepted record;
        ' starting at 1000 and accepting a record probed at 1037 adds 37.
        Dim nDifference As Long = nSeekPos - nFaultyDataStart
        If nDifference > 0 Then
            m_cBytesSkipped += nDifference
            m_Log(String.Format("Fehlerhafter Bereich! Start {0}, Länge {1}", nFaultyDataStart, nDifference))
        End If
        ' Assigned, not summed: it is the absolute stream position, so PercentageSkipped compares
        ' all skipped bytes with everything read so far.
        m_cBytesProcessed = Me.m_br.BaseStream.Position
        If nRes > 0 Then
            m_cRecordsValid += 1
            ' tlgCheck went through IsTlgValid ByRef, so any position markers it zeroed are zero
            ' in the returned record as well.
            tlgRet = tlgCheck
            Return True
        ElseIf nRes < 0 Then
            Return False
        End If
    End Function
    ''' <summary>
    ''' Accepts inclusive ranges of ±900,000,000 north and ±1,800,000,000 east and rejects the 0/0
    ''' pair; every other case reaches the end and returns the implicit False. IsTlgValid uses
    ''' exclusive bounds, so exactly 900,000,000 passes here but fails there.
    ''' </summary>
    Function IsTlgPositionValid(ByRef tlg As TLG_Struct) As Boolean
        If tlg.nPositionNorth >= -900000000 AndAlso tlg.nPositionNorth <= 900000000 AndAlso tlg.nPositionEast >= -1800000000 AndAlso tlg.nPositionEast <= 1800000000 Then
            If tlg.nPositionNorth <> 0 OrElse tlg.nPositionEast <> 0 Then
                Return True
            End If
        End If
    End Function
    ''' "Gültig" heißt dass der DatenSatz ausreichend viele Werte für eine Auflösung aufweist. Die Flags m_nPositionAttributes 
    ''' definieren, welche Werte gefordert sind/ busen plausibel gesetzt sein müssen
    Overridable Function IsTlgValid(ByRef tlg As TLG_Struct) As Boolean
        ' Static locals in an instance method are kept per instance, so the year bounds are set on
        ' the first call for each reader and reused afterwards.
        Static snMinYear As UInt16 = 0
        Static snMaxYear As UInt16 = 0
        Dim bValid As Boolean = True
        If snMinYear = 0 Then
            snMinYear = &HE45
            snMaxYear = &H7C62
            ' The clock is consulted only on that first call; the widened upper bound then stays
            ' for the reader's lifetime.
            If Year(Now) > 2050 Then
                'Juchu, nun ist es soweit, wer immer jetzt noch GPS verwendet ist selbst schuld
                snMaxYear = &HFFFF
            End If
        End If

        If bValid Then
            If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paTimeStartA Then
                ' Time of day must lie in 1..86,400,000 inclusive, and the date must lie within
                ' the static bounds.
                bValid = (tlg.nTimeOfDay > 0 And tlg.nTimeOfDay <= 24 * 60 * 60 * 1000) And (tlg.snDate >= snMinYear And tlg.snDate <= snMaxYear)
            End If
        End If

        If bValid Then
            ''' ab 2.0.1-001: if both Nord&&Ost==-1 then set these values to ''0''. This is a special indicator for ''No Fix data'' and should be interpreted ass 0
            If (m_nPositionAttributes And (Xml.BasicComponents.PositionAttributes.paPositionNorthA Or Xml.BasicComponents.PositionAttributes.paPositionEastB)) = (Xml.BasicComponents.PositionAttributes.paPositionNorthA Or Xml.BasicComponents.PositionAttributes.paPositionEastB) Then
                ' Both fields must carry the same marker; &HFFFFFFFF is the Integer -1. The
                ' zeroing happens before the range checks, so a marked record passes them but then
                ' fails IsTlgPositionValid as 0/0 and lands in the without-position count.
                If (tlg.nPositionNorth = &H82D48AFE AndAlso tlg.nPositionEast = &H82D48AFE) OrElse (tlg.nPositionNorth = &HFFFFFFFF AndAlso tlg.nPositionEast = &HFFFFFFFF) Then
                    tlg.nPositionNorth = 0
                    tlg.nPositionEast = 0
                End If
            End If

            If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paPositionNorthA Then
                bValid = (tlg.nPositionNorth > -900000000 And tlg.nPositionNorth < 900000000)
            End If
        End If

        If bValid Then
            If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paPositionEastB Then
                bValid = (tlg.nPositionEast > -1800000000 And tlg.nPositionEast < 1800000000)

            End If
        End If

        If bValid Then
            If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paPositionStatusD Then
                ' Status values above 15 make the record invalid; the Integer from If is converted
                ' to Boolean.
                bValid = If(tlg.bPositionStatus < 0 OrElse tlg.bPositionStatus > 15, 0, 1)
            End If
        End If

        If bValid Then
            bValid = (tlg.nNumDlv >= 0)
        End If
        ' Example with m_nNumDlv = 4: three entries with order numbers 0, 2 and 3 pass, while an
        ' order number of 4 or a count of 5 rejects the record.
        If m_nNumDlv >= 0 Then
            If bValid Then
                bValid = (tlg.nNumDlv <= m_nNumDlv)
            End If
            If bValid Then
                For nCountDlv As Integer = 0 To tlg.nNumDlv - 1
                    If tlg.apdvProcessDataValue(nCountDlv).bDlvOrderNumber >= m_nNumDlv Then
                        bValid = False
                        Exit For

                    End If
                Next
            End If
        End If

        ' Applies only when the GPS date is nonzero and its attribute bit is set, with &HFFFF
        ' accepted as an unset date. When snDate is nonzero, the GPS date is not &HFFFF and
        ' trfAllowDateMismatch is off, the two may differ by at most one: snDate 100 accepts 99 to
        ' 101.
        If tlg.snGpsUtcDate Then
            If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paGpsUtcDateI Then
                If bValid Then
                    bValid = (tlg.snGpsUtcDate >= snMinYear And tlg.snGpsUtcDate <= snMaxYear) OrElse tlg.snGpsUtcDate = &HFFFF
                End If
                If bValid AndAlso tlg.snDate Then
                    'geändert 2.0.8717: &&&!!
                    '2.0.8972 tlg.snGpsUtcDate<> 0xffff: Ein "verspätetes" 31.12.1979 soll nicht bei einer "Freilaufuhr" zum Absturz führen
                    If tlg.snGpsUtcDate <> &HFFFF AndAlso (m_nFlags And TlgReaderFlags.trfAllowDateMismatch) = 0 Then
                        bValid = (Math.Abs(CInt(tlg.snDate) - tlg.snGpsUtcDate) <= 1)
                    End If
                End If
            End If
        End If
        ' In the same way, a nonzero GPS time must lie in 1..86,400,000 or equal the all-ones
        ' value &HFFFFFFFF.
        If tlg.nGpsUtcTime Then
            If m_nPositionAttributes And Xml.BasicComponents.PositionAttributes.paGpsUtcTimeH Then
                If bValid Then
                    bValid = (tlg.nGpsUtcTime > 0 And tlg.nGpsUtcTime <= 24 * 60 * 60 * 1000) OrElse tlg.nGpsUtcTime = &HFFFFFFFFL
                End If
            End If
        End If

        Return bValid
    End Function
    ''' <summary>
    ''' The counters are never reset, so they cover every Read2 call since construction; the return
    ''' value is the EOF flag set by the base reader's length check.
    ''' </summary>
    Public Function GetReadStatistics(Optional ByRef cRetRecordsValid As Integer = 0, Optional ByRef cRetRecordsWithoutPosition As Integer = 0, Optional ByRef cRetBytesProcessed As Long = 0, Optional ByRef cRetBytesSkipped As Long = 0) As Boolean
        ''' 02.02.2011: Die Statistikdaten des letzten Read-Zyklusses liefern
        cRetRecordsValid = m_cRecordsValid
        cRetRecordsWithoutPosition = m_cRecodsWithoutPosition
        cRetBytesProcessed = m_cBytesProcessed
        cRetBytesSkipped = m_cBytesSkipped
        Return m_bEOFReached
    End Function
    ''' <summary>
    ''' A fraction, not multiplied by 100: 300 skipped of 12,000 processed gives 0.025, and the
    ''' result is 0 before anything has been read.
    ''' </summary>
    Public ReadOnly Property PercentageSkipped As Double
        Get
            If m_cBytesProcessed = 0 Then
                Return 0
            Else
                Return CDbl(m_cBytesSkipped) / m_cBytesProcessed
            End If
        End Get
    End Property

    Dim m_cRecordsValid As Integer = 0
    Dim m_cBytesProcessed As Long = 0
    Dim m_cBytesSkipped As Long = 0
    Dim m_cRecodsWithoutPosition As Integer = 0
End Class

''' TlgBinReaderValidLevenshtein is a readerValid that furthermore demands at least 5 similar records within the last 9 recrods
Friend Class TlgBinReaderValidLevenshtein
    Inherits TlgBinReaderValid
    Public Sub New(sBinFile As String, nFlags As TlgReaderFlags, nNumDlv As Integer, nPositionAttributes As Xml.BasicComponents.PositionAttributes)
        MyBase.New(sBinFile, nFlags, nNumDlv, nPositionAttributes)
    End Sub
    ''' <summary>
    ''' Keeps a ring of the last nine LevenshteinString values in Static locals, one ring per
    ''' instance. A record passes when at least five earlier slots are empty or within edit distance
    ''' 4 of it. The first records pass because unfilled slots count as matches, while a record
    ''' resembling only 3 of its 8 predecessors fails.
    ''' </summary>
    Public Overrides Function IsTlgValid(ByRef tlg As TLG_Struct) As Boolean
        Const cCacheSize = 9
        Static aCache(cCacheSize - 1) As String
        Static nCacheIndex As Integer = 0
        Dim nLevenshteinDistance As Integer
        Dim iCacheStart As Integer
        Dim cCountEqualize As Integer = 0
        Dim bIsValid As Boolean = MyBase.IsTlgValid(tlg)
        If Not bIsValid Then
            Return False
        Else
            ' The string is stored before the verdict and the index advances either way, so
            ' rejected records and Read2's lookahead records also become comparison partners.
            aCache(nCacheIndex) = tlg.LevenshteinString
            iCacheStart = nCacheIndex - 1
            Do While cCountEqualize < 5
                If iCacheStart < 0 Then
                    iCacheStart = aCache.Length - 1
                End If
                ' The walk stops after visiting the other eight slots and arriving back at the
                ' current index.
                If iCacheStart = nCacheIndex Then
                    Exit Do
                End If
                If String.IsNullOrEmpty(aCache(iCacheStart)) Then
                    cCountEqualize += 1
                Else
                    nLevenshteinDistance = Mivivel.General.StringRoutines.Levenshtein.LevenshteinDistance(aCache(nCacheIndex), aCache(iCacheStart))
                    If nLevenshteinDistance <= 4 Then
                        cCountEqualize += 1
                    End If
                End If
                If cCountEqualize >= 5 Then
                    Exit Do
                End If
                iCacheStart -= 1
            Loop
            nCacheIndex += 1
            If nCacheIndex >= aCache.Length Then
                nCacheIndex = 0
            End If
            If cCountEqualize >= 5 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
End Class

End Namespace
