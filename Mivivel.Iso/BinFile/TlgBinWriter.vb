Namespace BinFile

''' <summary>
''' Writes time log records in the layout that TLGBinReader.Read2 reads, with every position
''' attribute (paFull31), as the header written beside it declares them.
''' </summary>
Public Class TlgBinWriter
    Private m_bw As System.IO.BinaryWriter

    Public Sub New(sBinFile As String)
        m_bw = New System.IO.BinaryWriter(IO.File.Open(sBinFile, IO.FileMode.Create, IO.FileAccess.Write))
    End Sub

    ''' <summary>
    ''' Writes one record: the position header, the count byte and nNumDlv process values. Returns
    ''' False when the record cannot be written; the record is built first, so nothing of a failed
    ''' one reaches the file.
    ''' </summary>
    Public Function Write(ByVal tlg As TLGBinReader.TLG_Struct) As Boolean
        Try
            Dim ms As New IO.MemoryStream()
            Dim rec As New IO.BinaryWriter(ms)
            rec.Write(tlg.nTimeOfDay)
            rec.Write(tlg.snDate)
            rec.Write(tlg.nPositionNorth)
            rec.Write(tlg.nPositionEast)
            rec.Write(tlg.nPositionUp)
            rec.Write(tlg.bPositionStatus)
            rec.Write(tlg.snPDOP)
            rec.Write(tlg.snHDOP)
            rec.Write(tlg.bNumberOfSatellites)
            rec.Write(tlg.nGpsUtcTime)
            rec.Write(tlg.snGpsUtcDate)
            rec.Write(CByte(tlg.nNumDlv))
            For idlv As Integer = 0 To tlg.nNumDlv - 1
                rec.Write(tlg.apdvProcessDataValue(idlv).bDlvOrderNumber)
                rec.Write(tlg.apdvProcessDataValue(idlv).nProcessDataValue)
            Next
            m_bw.Write(ms.ToArray())
            Return True
        Catch ex As Exception
            Trace.WriteLine(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A second call does nothing.
    ''' </summary>
    Public Sub Done()
        If m_bw IsNot Nothing Then
            m_bw.Close()
            m_bw = Nothing
        End If
    End Sub
End Class

End Namespace
