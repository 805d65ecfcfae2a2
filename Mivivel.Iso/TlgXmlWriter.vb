#Region "Imports"

Imports System.IO
Imports System.Xml.Serialization

#End Region

''' <summary>
''' Writes the XML header of a time log (TLGnnnnn.xml), the file that TlgXmlReader reads. An empty
''' position attribute declares that the binary file holds that value for every record.
''' </summary>
Public Class TlgXMLWriter

    Private m_sXmlFileName As String
    Private m_xmlTimeLog As ISO_XmlTimeLog

    Public Sub New(ByVal sXmlFileName As String, ByVal xmlTimeLog As ISO_XmlTimeLog)
        m_sXmlFileName = sXmlFileName
        m_xmlTimeLog = xmlTimeLog
    End Sub

    Public Sub Write()
        Dim xmlser As New XmlSerializer(GetType(ISO_XmlTimeLog))
        Using writer As TextWriter = New StreamWriter(m_sXmlFileName)
            xmlser.Serialize(writer, m_xmlTimeLog)
        End Using
    End Sub

End Class
