''' <summary>
''' Exercises round trips of ISO11783 task data through XMLBasics, both as files and as strings,
''' along with reading by declared encoding, XSD validation, device lookup through
''' BasicComponentsLib and the IsoLib ID and name helpers. The shared helpers give each test its own
''' temporary path and a small task-data tree. Tests write that tree, read it back and assert on the
''' result. The tree holds a farm, two devices (one with an element) and a task that refers to the
''' farm.
''' </summary>
Public Class IsoXmlFileTests
    ''' <summary>
    ''' A fresh GUID-named directory is created on each call, so every test can use the same file
    ''' name, such as TASKDATA.XML, without colliding. The directory is not removed afterwards.
    ''' </summary>
    Private Shared Function TempFile(ByVal sName As String) As String
        Dim sDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        Return Path.Combine(sDir, sName)
    End Function

    Private Shared Function SampleTaskData() As IsoBusXml
        Dim xtd As New IsoBusXml()
        Mivivel.Iso2.IsoLib2.WriteIsoHeader(xtd)
        xtd.Farm = {New FRM With {.FarmId = "FRM1", .FarmDesignator = "Hof Ost"}}
        ' DET7 is nested inside DVC1, so a lookup by element ID has to walk a device's elements to
        ' find the device that owns it.
        Dim det As New DET With {.DeviceElementID = "DET7", .DeviceElementDesignator = "Boom", .DeviceElementType = DETC.Device}
        xtd.Device = {New DVC With {.DeviceID = "DVC1", .DeviceDesignator = "Sprayer", .DeviceElement = {det}},
                      New DVC With {.DeviceID = "DVC2", .DeviceDesignator = "Tractor"}}
        xtd.Task = {New TSK With {.TaskID = "TSK1", .TaskDesignator = "Spritzen", .FarmIdRef = "FRM1", .TaskStatus = TSKG.Finished}}
        Return xtd
    End Function

    <Fact>
    Public Sub TaskDataFileReadsBackAndFindsDeviceOfElement()
        Dim sFile As String = TempFile("TASKDATA.XML")
        ' The test counts a return value of 0 from toXMLFile as a successful write.
        Assert.Equal(0, XMLBasics.toXMLFile(sFile, GetType(IsoBusXml), SampleTaskData()))

        Dim xtd As IsoBusXml = CType(XMLBasics.fromXMLFile(sFile, GetType(IsoBusXml)), IsoBusXml)
        Assert.Equal("4", xtd.VersionMajor)
        Assert.Equal("Hof Ost", xtd.Farm(0).FarmDesignator)
        Assert.Equal(TSKG.Finished, xtd.Task(0).TaskStatus)
        Assert.Equal("FRM1", xtd.Task(0).FarmIdRef)

        Dim components As New BasicComponentsLib(xtd)
        ' The lookup ignores case: "det7" resolves to DVC1, the device that owns the element. A
        ' DVC ID returns that device, an unknown DET ID gives Nothing, and a PFD ID throws.
        Assert.Equal("DVC1", components.FindDevice("det7").DeviceID)
        Assert.Equal("DVC2", components.FindDevice("DVC2").DeviceID)
        Assert.Null(components.FindDevice("DET99"))
        Assert.Throws(Of Exception)(Function() components.FindDevice("PFD1"))
    End Sub

    <Fact>
    Public Sub EncodedFileReadsWithItsDeclaredEncoding()
        Dim sFile As String = TempFile("TASKDATA.XML")
        ' The text is written as Latin-1 bytes, so "ü" is the single byte 0xFC, which is not valid
        ' UTF-8. The assert shows that attribute B is read into FarmDesignator.
        File.WriteAllText(sFile, "<?xml version=""1.0"" encoding=""ISO-8859-1""?>" & vbCrLf &
                          "<ISO11783_TaskData VersionMajor=""4""><FRM A=""FRM1"" B=""Müller"" /></ISO11783_TaskData>",
                          Text.Encoding.GetEncoding("ISO-8859-1"))
        Dim xtd As IsoBusXml = CType(XMLBasics.fromXMLFile_enc(sFile, GetType(IsoBusXml), True), IsoBusXml)
        Assert.Equal("Müller", xtd.Farm(0).FarmDesignator)
    End Sub

    <Fact>
    Public Sub SerializedStringDeserializesToTheSameTask()
        Dim sXml As String = XMLBasics.Serialize(SampleTaskData())
        Assert.StartsWith("<?xml", sXml)
        Dim xtd As IsoBusXml = CType(XMLBasics.DeSerialize(sXml, GetType(IsoBusXml)), IsoBusXml)
        Assert.Equal("Spritzen", xtd.Task(0).TaskDesignator)
    End Sub

    <Fact>
    Public Sub ValidationReportsTheLastSchemaError()
        Dim sXsd As String = TempFile("farm.xsd")
        ' The schema requires attribute A to be an xs:int, so "1" passes and "x" fails.
        File.WriteAllText(sXsd, "<xs:schema xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" &
                          "<xs:element name=""FRM""><xs:complexType><xs:attribute name=""A"" type=""xs:int"" /></xs:complexType></xs:element></xs:schema>")
        Dim sGood As String = Path.Combine(Path.GetDirectoryName(sXsd), "good.xml")
        Dim sBad As String = Path.Combine(Path.GetDirectoryName(sXsd), "bad.xml")
        File.WriteAllText(sGood, "<FRM A=""1"" />")
        File.WriteAllText(sBad, "<FRM A=""x"" />")
        ' validateXMLFile returns a string rather than throwing. It gives "ok", a message starting
        ' with "Validation Error", or a fixed German text when no schema path is passed.
        Assert.Equal("ok", XMLBasics.validateXMLFile(sGood, sXsd))
        Assert.StartsWith("Validation Error", XMLBasics.validateXMLFile(sBad, sXsd))
        Assert.Equal("kein schema übergeben", XMLBasics.validateXMLFile(sGood, Nothing))
    End Sub

    <Fact>
    Public Sub IdAndNameHelpers()
        ' An ID reference splits into an uppercased tag and a number: "pfd12" gives the tag "PFD",
        ' and "PFD12" gives 12. A two-character reference such as "PF" throws.
        Assert.Equal("PFD", IsoLib.isoTagFromIdRef("pfd12"))
        Assert.Equal(12, IsoLib.isoIdFromIdRef("PFD12"))
        Assert.Throws(Of Exception)(Function() IsoLib.isoTagFromIdRef("PF"))
        ' The string is cut to the maximum length: "Field 12" with a limit of 5 becomes "Field".
        Assert.Equal("Field", IsoLib.TrimToIsoStringLength("Field 12", 5))
        Assert.Equal("2024-05-06T07:08:09", IsoLib.IsoDateTimeEncode(New Date(2024, 5, 6, 7, 8, 9)))
        Dim sName As String = Nothing, sNumber As String = Nothing
        ' The leading number is split from the name. "0154-01 Acker 2" gives the number "0154-01",
        ' while with a " - " separator, as in "0154 - Acker 2", the dash and spaces are dropped
        ' and the number is "0154".
        IsoLib.GetSplitFieldNameAndNumber("0154-01 Acker 2", sName, sNumber)
        Assert.Equal("Acker 2", sName)
        Assert.Equal("0154-01", sNumber)
        IsoLib.GetSplitFieldNameAndNumber("0154 - Acker 2", sName, sNumber)
        Assert.Equal("Acker 2", sName)
        Assert.Equal("0154", sNumber)
    End Sub
End Class
