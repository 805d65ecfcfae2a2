' Loads the XML that accompanies a binary time log and keeps its DataLogValue entries as a
' DLV_Struct array, together with the position attribute flags. ReadAll must run first: it
' deserializes ISO_XmlTimeLog, fills the array and the flags, then relabels some DDI 57342 entries
' as ground speed. Count, PositionAttributes, GetDLV and FindDDI only read the state that ReadAll
' leaves behind, so each call to ReadAll replaces what an earlier call loaded. TLGBinScanner takes
' Count and PositionAttributes from here to configure its binary reader.
#Region "Imports"

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

Imports Mivivel.Iso.Xml.BasicComponents

#End Region

<ComVisible(False)> _
Friend Class TlgXmlReader

#Region "Declarations"
    Private m_sXmlFileName As String
    Private m_nPtnAttributes As PositionAttributes
    Public Structure DLV_Struct
        Public wProcessDataDDI As UInt16
        Public sDeviceElementIdRef As String
        Public nDataLogPGN As Integer
        Public bPGNStartBit As Byte
        Public bPGNStopBit As Byte
    End Structure
    ''' <summary>
    ''' Sized to the number of DataLogValue elements; m_cDlv counts the filled slots and bounds
    ''' every lookup.
    ''' </summary>
    Private m_adlv() As DLV_Struct
    Private m_cDlv As Integer = 0
#End Region

#Region "Public"
    ' Constructor
    Public Sub New()
    End Sub

    ' Property Count returns number of DataLogValues
    Public ReadOnly Property Count() As Integer
        Get
            Return m_cDlv
        End Get
    End Property

    Public ReadOnly Property PositionAttributes() As PositionAttributes
        Get
            Return m_nPtnAttributes
        End Get
    End Property

    ''' <summary>
    ''' Order numbers are zero-based indexes into the array; any value at or beyond Count returns
    ''' False and resets dlvRet.
    ''' </summary>
    Public Function GetDLV(ByVal bOrderNumber As Byte, ByRef dlvRet As DLV_Struct) As Boolean

        If bOrderNumber < 0 Or bOrderNumber >= m_cDlv Then
            dlvRet = Nothing
            Return False
        End If
        dlvRet = m_adlv(bOrderNumber)
        Return True
    End Function

    ''' <summary>
    ''' Searches forward from bOrderNumberStart for the first entry with the DDI. An empty device
    ''' element id matches any entry; otherwise the id must be equal under =, whereas m_FindDDI
    ''' ignores case.
    ''' </summary>
    Public Function FindDDI(ByVal wDDI As UInt16, _
                           ByVal bOrderNumberStart As Byte, _
                           Optional ByVal sDeviceElementId As String = "") As Short
        ' Not found - return -1
        ' Found = returns order number
        If bOrderNumberStart < 0 OrElse bOrderNumberStart >= m_cDlv Then
            Return -1
        End If

        Dim i As Integer

        For i = bOrderNumberStart To m_cDlv - 1
            If m_adlv(i).wProcessDataDDI = wDDI Then
                If String.IsNullOrEmpty(sDeviceElementId) Then
                    Return i
                Else
                    If m_adlv(i).sDeviceElementIdRef = sDeviceElementId Then
                        Return i
                    End If
                End If
            End If
        Next

        Return -1   ' Not found
    End Function

    Public Function ReadAll(ByVal sXmlFileName As String) As Integer
        Dim obj As Object
        Dim nRet As Integer = -5
        ' State is reset before parsing, so if deserialization throws, the reader is left empty
        ' rather than holding an earlier file's data.
        m_nPtnAttributes = 0
        m_adlv = Nothing
        m_cDlv = 0

        m_sXmlFileName = sXmlFileName

        Dim xmlser As New XmlSerializer(GetType(ISO_XmlTimeLog))
        Dim reader As TextReader = New StreamReader(m_sXmlFileName)

        Try
            obj = xmlser.Deserialize(reader)
        Finally
            ' Closing in Finally releases the file even when deserialization fails; the exception
            ' still propagates to the caller.
            reader.Close()
        End Try

        Dim xmlIso As ISO_XmlTimeLog = DirectCast(obj, ISO_XmlTimeLog)
        m_nPtnAttributes = xmlIso.EmptyPositionAttributes()
        ' The flags from the time log and from its Position element are combined with Or, so a
        ' flag set by either one is kept.
        m_nPtnAttributes = m_nPtnAttributes Or xmlIso.Position.EmptyPositionAttributes()

        Dim nDlv As Integer = 0
        If Not xmlIso.DataLogValue Is Nothing Then
            nDlv = xmlIso.DataLogValue.Length
        End If

        If nDlv <= 0 Then
            ' Nothing to do!
            nRet = 0
        Else
            ReDim m_adlv(nDlv - 1)
            Dim dlvTmp As DLV_TimeLog
            For Each dlvTmp In xmlIso.DataLogValue
                With m_adlv(m_cDlv)
                    If dlvTmp.DataLogDDI.Length > 0 Then
                        ' DDIs are hexadecimal text, so "0174" becomes 372; an empty DDI is stored
                        ' as 0.
                        .wProcessDataDDI = Convert.ToUInt16(dlvTmp.DataLogDDI, 16)
                    Else
                        .wProcessDataDDI = 0
                    End If
                    .sDeviceElementIdRef = dlvTmp.DeviceElementIdRef
                    .nDataLogPGN = dlvTmp.DataLogPGN
                    .bPGNStartBit = dlvTmp.DataLogPGNStartBit
                    .bPGNStopBit = dlvTmp.DataLogPGNStopBit
                End With

                m_cDlv += 1
            Next

            nRet = m_cDlv
        End If
        ' -10 marks a file that supplied neither data log values nor position attributes;
        ' otherwise the result is the number of entries loaded.
        If m_cDlv = 0 AndAlso m_nPtnAttributes = 0 Then
            nRet = -10
        End If
        ' Translation runs only when at least one entry was loaded, and its count of rewritten
        ' entries is not passed on.
        If nRet > 0 Then
            ' Translate user configured PGN extraction
            m_TranslatePGNValues()
        End If

        Return nRet
    End Function
#End Region

#Region "Private methods"
    ' Need to translate the PGN values to generic WS ProcessDataDDI for New Holland device
    ' User will configure extraction outside this code
    Private Function m_TranslatePGNValues() As Integer
        Dim nTotal As Integer = 0
        Dim ixDlv As Integer = 0
        ' WS_SPEED = 372     ' 0x174
        ' WS_SPEED_GND = 57350   ' 0xE006

        ' Current GVC specification and practice
        ' WS_SPEED = 397     ' 0x18D
        ' WS_SPEED_GND = 57350   ' 0xE006
        ' Electronic Selector Valves = 57342  ((Dispense))

        ' 57342 Electronic Selector Valves
        ixDlv = m_FindDDI(ixDlv, 57342US, "")
        ' Each pass starts after the previous hit, and the search returns -1 once it runs past
        ' m_cDlv, which ends the loop.
        Do Until ixDlv < 0
            With m_adlv(ixDlv)
                ' Only an entry that reads PGN 65096 from bit 0 to bit 15 qualifies. It is
                ' relabelled as ground speed (&HE006) when its device element has no entry with
                ' DDI &HE006 or 397.
                If .nDataLogPGN = 65096 AndAlso .bPGNStartBit = 0 AndAlso .bPGNStopBit = 15 Then
                    ' We have a valid hit
                    Dim ixSpeedGnd As Integer = m_FindDDI(0, &HE006US, .sDeviceElementIdRef)
                    If ixSpeedGnd < 0 Then
                        ixSpeedGnd = m_FindDDI(0, 397, .sDeviceElementIdRef)
                    End If
                    If ixSpeedGnd < 0 Then
                        ' We dont have a Speed dlv - set _SPEED_GND and try assign
                        .wProcessDataDDI = &HE006US
                        ' The relabelled entry now carries DDI &HE006, so a second qualifying
                        ' 57342 entry for the same device element finds it and stays unchanged. At
                        ' most one entry per device element is therefore rewritten.
                        nTotal += 1
                    End If


                End If
            End With
            ixDlv = m_FindDDI(ixDlv + 1, 57342US, "")
        Loop

        Return nTotal
    End Function

    ''' <summary>
    ''' Returns the index of the first entry at or after iStart that has the DDI and, unless
    ''' sDeviceElementId is empty, a device element id equal to it ignoring case. Returns -1 when no
    ''' entry matches, including when iStart is at or past m_cDlv.
    ''' </summary>
    Private Function m_FindDDI(ByVal iStart As Integer, _
                           ByVal wDDI2Find As UInt16, _
                            Optional ByVal sDeviceElementId As String = "") As Integer
        Dim nRet As Integer = -1
        ' On success the variable 'nRet' must contain a 
        ' valid index (zero based) into m_adlv() array
        Dim i As Integer
        For i = iStart To m_cDlv - 1
            With m_adlv(i)
                If wDDI2Find = .wProcessDataDDI Then
                    If sDeviceElementId.Length = 0 OrElse .sDeviceElementIdRef.Equals(sDeviceElementId, _
                                                  StringComparison.InvariantCultureIgnoreCase) Then
                        nRet = i
                        Exit For
                    End If
                End If
            End With
        Next
        Return nRet
    End Function


#End Region

End Class
