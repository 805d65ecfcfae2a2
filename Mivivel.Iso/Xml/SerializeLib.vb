' Wraps XmlSerializer and schema validation for reading and writing ISO 11783 data objects.
' BasicComponentsLib holds one IsoBusXml instance given to it at construction. It copies header
' fields into that instance and searches its devices. XMLBasics offers shared helpers that turn
' objects into XML files, streams or strings and back. validateXMLFile works with validationEvent
' through the shared errorMsg field: it resets the field, and the handler overwrites it while the
' file is read.
Option Explicit On 
Imports System
Imports System.IO
Imports System.IO.Stream
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization

Imports Microsoft.VisualBasic

Namespace Xml
''' <summary>
''' Every operation reads or writes the single IsoBusXml object held in m_xtd, so changes are
''' visible to whoever passed it in.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class BasicComponentsLib
#Region "Declarations"
    ''' <summary>
    ''' Set only by the constructor; FindDevice and NewIsoBusXml assume it is not Nothing.
    ''' </summary>
    Dim m_xtd As IsoBusXml
#End Region

    Sub New(ByRef xtd As IsoBusXml)
        m_xtd = xtd
    End Sub

    ''' <summary>
    ''' Copies the version, manufacturer and origin fields from xtd into the held object but always
    ''' overwrites SchemaLocation with a fixed file name. Any failure is rethrown wrapped with the
    ''' original as inner exception.
    ''' </summary>
    Sub NewIsoBusXml(ByRef xtd As IsoBusXml)
        Try
            m_xtd.VersionMajor = xtd.VersionMajor
            m_xtd.VersionMinor = xtd.VersionMinor
            m_xtd.TaskControllerManufacturer = xtd.TaskControllerManufacturer
            m_xtd.TaskControllerVersion = xtd.TaskControllerVersion
            m_xtd.ManagementSoftwareManufacturer = xtd.ManagementSoftwareManufacturer
            m_xtd.ManagementSoftwareVersion = xtd.ManagementSoftwareVersion
            m_xtd.SchemaLocation = "ISO11783_DeviceFile.xsd"
            m_xtd.DataTransferOrigin = xtd.DataTransferOrigin
        Catch ex As Exception
            Throw New Exception("Error Initialising ISOBUSXML", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Picks a search by the tag that IsoLib.isoTagFromIdRef returns for the reference. A DVC
    ''' reference is matched against DeviceID; a DET reference is matched against every
    ''' DeviceElementID of every device, returning the owning device. Matches ignore case, and the
    ''' first match wins.
    ''' </summary>
    Function FindDevice(ByVal sDeviceOrDeviceElementIdRef As String) As BasicComponents.DVC
    ' liefert für einen DeviceIdRef oder einen DeviceElementIdRef das zugehörige Device
        Dim bResult As BasicComponents.DVC
        Dim det As BasicComponents.DET
        Dim dvc_inner As BasicComponents.DVC

        Try
            If Not (m_xtd.Device Is Nothing) Then
                Select Case IsoLib.isoTagFromIdRef(sDeviceOrDeviceElementIdRef)
                    Case "DVC"
                        For Each dvc_inner In m_xtd.Device
                            If dvc_inner.DeviceID.Equals(sDeviceOrDeviceElementIdRef, StringComparison.OrdinalIgnoreCase) Then
                                bResult = dvc_inner
                                Return bResult
                            End If
                        Next
                    Case "DET"
                        For Each dvc_inner In m_xtd.Device
                            If Not (dvc_inner.DeviceElement Is Nothing) Then
                                For Each det In dvc_inner.DeviceElement
                                    If det.DeviceElementID.Equals(sDeviceOrDeviceElementIdRef, StringComparison.OrdinalIgnoreCase) Then
                                        bResult = dvc_inner
                                        Return bResult
                                    End If
                                Next
                            End If
                        Next
                    Case Else
                        ' Any other tag raises an error that the Catch below rethrows as "No
                        ' Device or Device Element found".
                        Err.Raise(5)
                End Select
            End If
            ' Reached when no device list exists or nothing matched, so the caller gets Nothing
            ' rather than an exception.
            bResult = Nothing
        Catch ex As Exception
            Throw New Exception("No Device or Device Element found", ex)
        End Try

        Return bResult
    End Function

End Class

''' <summary>
''' Only shared members are usable, since the constructor is private.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class XMLBasics

    ''' <summary>
    ''' Holds the result text of the latest validateXMLFile call. Because it is shared, concurrent
    ''' validations write to the same field.
    ''' </summary>
    Private Shared errorMsg As String

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Returns -1, -2 or -3 for a missing path, data or type and 0 on success; serializer errors
    ''' are thrown wrapped instead of returned as codes.
    ''' </summary>
    Public Shared Function toXMLFile(ByVal path As String, ByVal typ As System.Type, _
                                    ByVal data As Object) As Integer
        If path Is Nothing Then Return -1
        If data Is Nothing Then Return -2
        If typ Is Nothing Then Return -3

        Try
            Dim serializer As XmlSerializer
            Dim reader As TextWriter

            serializer = New XmlSerializer(typ)
            reader = New StreamWriter(path)
            Try
                serializer.Serialize(reader, data)
            Finally
                ' Closing in Finally releases the file even when serialization fails.
                reader.Close()
            End Try
            serializer = Nothing
            Return 0

        Catch ex As Exception
            Throw New Exception("Serialize to XML-File", ex)
        End Try


    End Function

    ''' <summary>
    ''' Writes data as XML into the caller's stream through a StreamWriter and XmlTextWriter and
    ''' returns that same stream. It returns Nothing if data or typ is missing.
    ''' </summary>
    Public Shared Function toXMLStream(ByRef stream As System.IO.Stream, _
                                    ByVal typ As System.Type, ByVal data As Object) As System.IO.Stream

        If data Is Nothing Then Return Nothing
        If typ Is Nothing Then Return Nothing

        Try
            Dim serializer As XmlSerializer
            Dim reader As TextWriter
            Dim xmlTextWritter As XmlTextWriter

            serializer = New XmlSerializer(typ)
            reader = New StreamWriter(stream)
            xmlTextWritter = New XmlTextWriter(reader)
            serializer.Serialize(xmlTextWritter, data)
            serializer = Nothing
            Return stream

        Catch ex As Exception
            Throw New Exception("Serialize to Stream", ex)
        End Try


    End Function


    ''' <summary>
    ''' Uses the runtime type of obj, so a Nothing argument fails on GetType.
    ''' </summary>
    Public Shared Function xml_serialize(ByVal obj As Object) As String
        ' serialisiert das Objekt als XML
        Dim serializer As System.Xml.Serialization.XmlSerializer
        serializer = New System.Xml.Serialization.XmlSerializer(obj.GetType)
        Dim memStream As New MemoryStream()
        serializer.Serialize(memStream, obj)
        Dim objstreamreader As New StreamReader(memStream)
        ' Serialize leaves the position at the end of the memory stream, so it is rewound before
        ' reading the text back.
        objstreamreader.BaseStream.Seek(0, SeekOrigin.Begin)

        Return objstreamreader.ReadToEnd()

    End Function

    ''' <summary>
    ''' Writes through a UTF8Encoding writer into memory and decodes the collected bytes as UTF-8 to
    ''' build the string.
    ''' </summary>
    Public Shared Function Serialize(ByVal oObjectToSerialize As Object) As String
        Dim memStream As New MemoryStream
        Dim objStreamWriter As New StreamWriter(memStream, New Text.UTF8Encoding)
        Dim xmlSerializer As New System.Xml.Serialization.XmlSerializer(oObjectToSerialize.GetType)

        xmlSerializer.Serialize(objStreamWriter, oObjectToSerialize)

        Dim sTempString As String
        sTempString = System.Text.Encoding.UTF8.GetString(memStream.ToArray)

        memStream.Flush()
        memStream.Close()
        Return sTempString
    End Function

    'DeSerialize an Object from XML-String
    Public Shared Function DeSerialize(ByVal sXMLStringToDeSerialize As String, ByVal tType As Type) As Object
        ' tType must be the type the XML was produced from, or Deserialize throws.
        Dim tempStringReader As New System.IO.StringReader(sXMLStringToDeSerialize)
        Dim xmlSerializer As New System.Xml.Serialization.XmlSerializer(tType)
        Return xmlSerializer.Deserialize(tempStringReader)
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing file name or type. The file is read with StreamReader's
    ''' default encoding detection.
    ''' </summary>
    Public Shared Function fromXMLFile(ByVal sXmlFile As String, _
                                    ByVal typ As System.Type) As Object
        If sXmlFile Is Nothing Then Return Nothing
        If typ Is Nothing Then Return Nothing

        Try
            Dim serializer As XmlSerializer
            Dim reader As TextReader
            Dim data As Object

            serializer = New XmlSerializer(typ)
            reader = New StreamReader(sXmlFile)
            Try
                data = serializer.Deserialize(reader)
            Finally
                reader.Close()
            End Try
            serializer = Nothing
            Return data
        Catch ex As Exception
            Throw New Exception("Deserialize XML-File", ex)
        End Try
    End Function

    ''' <summary>
    ''' When mit_encoding is True, the encoding named in the XML declaration is used to reopen the
    ''' file before deserializing.
    ''' </summary>
    Public Shared Function fromXMLFile_enc(ByVal sXmlFile As String, _
                                    ByVal typ As System.Type, ByVal mit_encoding As Boolean) As Object
        If sXmlFile Is Nothing Then Return Nothing
        If typ Is Nothing Then Return Nothing

        Try
            Dim serializer As XmlSerializer
            Dim reader As TextReader
            Dim data As Object
            Dim sTemp As String
            Dim iPos As Integer

            serializer = New XmlSerializer(typ)
            reader = New StreamReader(sXmlFile)
            Try

            ' Only the first line is inspected, so the declaration must sit on line one.
            If mit_encoding = True Then
                sTemp = reader.ReadLine

            ' Example: for a first line of <?xml version="1.0" encoding="UTF-8"?>, iPos points at
            ' encoding=", and Mid from iPos+10 gives UTF-8"?>.
            iPos = InStr(sTemp, "encoding=" & Chr(34))
                sTemp = Mid(sTemp, iPos + 10)
            iPos = InStr(sTemp, Chr(34))
                ' The next quote is at position 6, so Left keeps 5 characters, giving UTF-8.
                sTemp = Left(sTemp, iPos - 1)

                reader.Close()
                reader = Nothing
                ' The reader is reopened so deserialization starts at the beginning of the file
                ' with the named encoding.
                reader = New StreamReader(sXmlFile, System.Text.Encoding.GetEncoding(sTemp))

            End If
            data = serializer.Deserialize(reader)
            Finally
                If reader IsNot Nothing Then reader.Close()
            End Try
            serializer = Nothing
            Return data
        Catch ex As Exception
            Throw New Exception("Deserialize XML-File", ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns a German message for missing arguments, "ok" when no validation event fired, or else
    ''' the text of the last event.
    ''' </summary>
    Public Shared Function validateXMLFile(ByVal xmlFilePath As String, ByVal schemaFilePath As String) As String
    'check XML file against a XSD schema
        If xmlFilePath Is Nothing Then Return "keine xml übergeben"
        If schemaFilePath Is Nothing Then Return "kein schema übergeben"
        ' Must be reset before reading, because the shared field still holds the previous call's
        ' result.
        errorMsg = "ok"

        Dim reader As XmlReader
        Dim sc As XmlSchemaSet
        sc = New XmlSchemaSet
        sc.Add(Nothing, schemaFilePath)
        Dim settings As XmlReaderSettings = New XmlReaderSettings
        settings.ValidationType = ValidationType.Schema
        settings.Schemas = sc
        ' Without this handler, schema violations would be raised as exceptions instead of being
        ' recorded in errorMsg.
        AddHandler settings.ValidationEventHandler, AddressOf validationEvent
        reader = XmlReader.Create(xmlFilePath, settings)
        Try
            ' Reading every node is what drives validation; the events fire during Read.
            Do While (reader.Read())
                ' empty fallthru
            Loop
        Finally
            reader.Close()
        End Try
        settings = Nothing
        sc = Nothing

        Return errorMsg
    End Function

    Private Shared Sub validationEvent(ByVal sender As Object, ByVal e As ValidationEventArgs)

        ' Each event replaces the previous message, so only the last error found survives, stamped
        ' with the current time.
        errorMsg = "Validation Error: " & Now & " -> " & e.Message

    End Sub

End Class

End Namespace
