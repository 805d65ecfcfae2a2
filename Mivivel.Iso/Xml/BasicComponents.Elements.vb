' Defines the classes that XmlSerializer maps to and from ISO 11783 task data XML, where elements
' and attributes are named by short codes and each nested class stands for one element. IsoBusXml
' and IsoDeviceDataXml are document roots whose arrays hold child records, and those records hold
' further nested arrays, e.g. partfield to polygon to linestring to point. Records link to one
' another only through matching ID and IDREF string values. ISO_XmlTimeLog, with PTN_TimeLog and
' DLV_TimeLog, describes a time-log header whose attributes are placeholders, and
' EmptyPositionAttributes turns the absent ones into PositionAttributes flags. The read-only
' Length properties are constant limits for callers and are not serialized.
Imports System
Imports System.Xml.Serialization

Namespace Xml
    Partial Public Class BasicComponents
#Region "Basic Components"

#Region "Root Elements"

        ''' <summary>
        ''' Root of a task data document. Each array below is written as repeated child elements
        ''' straight under the root, with no wrapping element. An array left as Nothing writes no
        ''' elements, and string attributes left as Nothing are omitted, so an empty instance writes
        ''' only the header attributes that were set.
        ''' </summary>
        <Serializable()> _
        <XmlRoot("ISO11783_TaskData")> _
        Public Class IsoBusXml
            ' IsoBus XML root element
            <XmlAttribute("VersionMajor")> Public VersionMajor As String
            <XmlAttribute("VersionMinor")> Public VersionMinor As String
            <XmlAttribute("TaskControllerManufacturer")> Public TaskControllerManufacturer As String
            <XmlAttribute("TaskControllerVersion")> Public TaskControllerVersion As String
            <XmlAttribute("ManagementSoftwareManufacturer")> Public ManagementSoftwareManufacturer As String
            <XmlAttribute("ManagementSoftwareVersion")> Public ManagementSoftwareVersion As String
            ''' <summary>
            ''' Lives in the XML Schema instance namespace rather than the empty one, so it is
            ''' written with that namespace's prefix instead of as a plain attribute like the ones
            ''' above.
            ''' </summary>
            <XmlAttribute(AttributeName:="noNamespaceSchemaLocation", Namespace:="http://www.w3.org/2001/XMLSchema-instance")> Public SchemaLocation As String
            <XmlAttribute("DataTransferOrigin")> Public DataTransferOrigin As String

            ''' <summary>
            ''' Child arrays are written in the order the fields are declared, so moving a field
            ''' changes the order of element groups in the output. On reading, every CCG element
            ''' among the root's children lands in this array, wherever it appears.
            ''' </summary>
            <XmlElement("CCG")> Public CodedCommentGroup As CCG()
            <XmlElement("CCT")> Public CodedComment As CCT()
            <XmlElement("CTR")> Public Customer As CTR()
            <XmlElement("FRM")> Public Farm As FRM()
            <XmlElement("CTP")> Public CropType As CTP()
            <XmlElement("PFD")> Public Partfield As PFD()
            ''' <summary>
            ''' XmlIgnore overrides XmlAttribute, so this value is never read from or written to the
            ''' XML; it only carries state in memory alongside the document.
            ''' </summary>
            <XmlAttribute("WriteFieldNumber")> <XmlIgnore()> Public WriteFieldNumber As Integer
            <XmlElement("WKR")> Public Worker As WKR()
            <XmlElement("DVC")> Public Device As DVC()
            <XmlElement("CPC")> Public CulturePractice As CPC()
            <XmlElement("TSK")> Public Task As TSK()
            <XmlElement("VPN")> Public ValuePresentation As VPN()

            ''' <summary>
            ''' Like WriteFieldNumber, this is kept in memory only; the serializer ignores it
            ''' despite the attribute name.
            ''' </summary>
            <XmlIgnore()> <XmlAttribute(AttributeName:="Directory")> Public Directory As String
        End Class

        ''' <summary>
        ''' Root of a device data document. It has the same header attributes as IsoBusXml under a
        ''' different root name, and devices are its only children, so the same DVC objects can be
        ''' placed under either root.
        ''' </summary>
        <Serializable()> _
        <XmlRoot("ISO11783_DeviceData")> _
        Public Class IsoDeviceDataXml
            ' IsoBus XML root element
            <XmlAttribute("VersionMajor")> Public VersionMajor As String
            <XmlAttribute("VersionMinor")> Public VersionMinor As String
            <XmlAttribute("TaskControllerManufacturer")> Public TaskControllerManufacturer As String
            <XmlAttribute("TaskControllerVersion")> Public TaskControllerVersion As String
            <XmlAttribute("ManagementSoftwareManufacturer")> Public ManagementSoftwareManufacturer As String
            <XmlAttribute("ManagementSoftwareVersion")> Public ManagementSoftwareVersion As String
            <XmlAttribute(AttributeName:="noNamespaceSchemaLocation", Namespace:="http://www.w3.org/2001/XMLSchema-instance")> Public SchemaLocation As String
            <XmlAttribute("DataTransferOrigin")> Public DataTransferOrigin As String

            <XmlElement("DVC")> Public Device As DVC()
        End Class

        ' ISO XML Time Log BinBytes level file
        <Serializable()> _
        <XmlRoot("TIM")> _
        Public Class ISO_XmlTimeLog
            ' TimeLog BinBytes xml level file
            <XmlAttribute("A")> Public Start As String = "A"
            ''' <summary>
            ''' Time-log header layout made of one position template and a list of value templates.
            ''' Start defaults to the text A, the same as its attribute name, so a new header writes
            ''' A="A" until Start is cleared.
            ''' </summary>
            <XmlElement("PTN")> Public Position As PTN_TimeLog
            <XmlElement("DLV")> Public DataLogValue As DLV_TimeLog()

            ''' <summary>
            ''' Returns paTimeStartA when Start is Nothing or empty, and otherwise Nothing, which
            ''' for an enum is 0, i.e. no flags. A new instance, with Start = "A", returns 0; after
            ''' Start = Nothing it returns &amp;H1. Only the start flag is checked here; the
            ''' position flags come from PTN_TimeLog.EmptyPositionAttributes.
            ''' </summary>
            Public Function EmptyPositionAttributes() As PositionAttributes
                If String.IsNullOrEmpty(Start) Then Return PositionAttributes.paTimeStartA
                Return Nothing
            End Function

        End Class

#End Region 'Root Elements

#Region "Child Elements"

#Region "CCG Group"

        ''' <summary>
        ''' Coded comment group; its A value is typed xs:ID so that CCT.CodedCommentGroupIdRef can
        ''' point at it.
        ''' </summary>
        <Serializable()> _
        <XmlRoot("CCG")> _
        Public Class CCG
            <XmlAttribute("A", DataType:="ID")> Public CodedCommentGroupId As String
            <XmlAttribute("B")> Public CodedCommentGroupDesignator As String
            ''' <summary>
            ''' Constant limit on the designator's length for callers to check against. It is
            ''' read-only and XmlIgnore, so it never appears in the XML, and nothing here stops a
            ''' longer designator from being assigned.
            ''' </summary>
            <XmlIgnore()> Public ReadOnly Property CodedCommentGroupDesignatorLength As Integer
                Get
                    Return 32
                End Get
            End Property
        End Class

#End Region 'CCG Group

#Region "CCT Group"

        <Serializable()> _
        <XmlRoot("CCT")> _
        Public Class CCT
            <XmlAttribute("A", DataType:="ID")> Public CodedCommentId As String
            <XmlAttribute("B")> Public CodedCommentDesignator As String
            ''' <summary>
            ''' Only CCTS members with an XmlEnum mapping can be written. A new CCT holds 0 here,
            ''' which has no mapping, so a scope must be assigned before serializing or the
            ''' serializer throws.
            ''' </summary>
            <XmlAttribute("C")> Public CodedCommentScope As CCTS 'TT|Point|Global|Continuous|
            ''' <summary>
            ''' Typed IDREF and expected to hold the A value of a CCG in the same document; nothing
            ''' in this class checks that.
            ''' </summary>
            <XmlAttribute("D", DataType:="IDREF")> Public CodedCommentGroupIdRef As String
            <XmlIgnore()> Public ReadOnly Property CodedCommentDesignatorLength As Integer
                Get
                    Return 32
                End Get
            End Property
        End Class

#End Region 'CCT Group

#Region "CTR Group"

        ''' <summary>
        ''' Customer record; its A value is what the CustomerIdRef attributes on FRM, PFD and TSK
        ''' match.
        ''' </summary>
        Public Class CTR
            <XmlAttribute("A", DataType:="ID")> Public CustomerId As String
            ' Customer number
            <XmlAttribute("B")> Public CustomerDesignator As String
            <XmlAttribute("C")> Public CustomerFirstName As String
            <XmlAttribute("D")> Public CustomerStreet As String
            <XmlAttribute("F")> Public CustomerPostalCode As String
            <XmlAttribute("G")> Public CustomerCity As String
            <XmlAttribute("J")> Public CustomerPhone As String
            <XmlAttribute("K")> Public CustomerMobile As String
            <XmlAttribute("L")> Public CustomerFax As String
            <XmlAttribute("M")> Public CustomerEmail As String
            ''' <summary>
            ''' The Length properties hold fixed maximum lengths per field: 32 for names, street and
            ''' city, 10 for postal code, 20 for phone, mobile and fax, and 64 for email. They are
            ''' not serialized, and the plain string fields above do not apply them.
            ''' </summary>
            <XmlIgnore()> Public ReadOnly Property CustomerDesignatorLength As Integer
                Get
                    Return 32
                End Get
            End Property
            <XmlIgnore()> Public ReadOnly Property CustomerFirstNameLength As Integer
                Get
                    Return 32
                End Get
            End Property
            <XmlIgnore()> Public ReadOnly Property CustomerStreetLength As Integer
                Get
                    Return 32
                End Get
            End Property
            <XmlIgnore()> Public ReadOnly Property CustomerPostalCodeLength As Integer
                Get
                    Return 10
                End Get
            End Property
            <XmlIgnore()> Public ReadOnly Property CustomerCityLength As Integer
                Get
                    Return 32
                End Get
            End Property
            <XmlIgnore()> Public ReadOnly Property CustomerPhoneLength As Integer
                Get
                    Return 20
                End Get
            End Property
            <XmlIgnore()> Public ReadOnly Property CustomerMobileLength As Integer
                Get
                    Return 20
                End Get
            End Property
            <XmlIgnore()> Public ReadOnly Property CustomerFaxLength As Integer
                Get
                    Return 20
                End Get
            End Property
            <XmlIgnore()> Public ReadOnly Property CustomerEmailLength As Integer
                Get
                    Return 64
                End Get
            End Property
        End Class

#End Region 'CTR Group

#Region "FRM Group"

        ' Partfields refer to these ID numbers.
        Public Class FRM
            ''' <summary>
            ''' ID value matched by FarmIdRef on PFD and TSK.
            ''' </summary>
            <XmlAttribute("A", DataType:="ID")> Public FarmId As String
            <XmlAttribute("B")> Public FarmDesignator As String
            <XmlAttribute("C")> Public FarmStreet As String
            <XmlAttribute("E")> Public FarmPostalCode As String
            <XmlAttribute("F")> Public FarmCity As String
            ''' <summary>
            ''' IDREF to the owning customer's CustomerId, written as attribute I.
            ''' </summary>
            <XmlAttribute("I", DataType:="IDREF")> Public CustomerIdRef As String
            <XmlIgnore()> Public ReadOnly Property FarmDesignatorLength As Integer
                Get
                    Return 32
                End Get
            End Property
            <XmlIgnore()> Public ReadOnly Property FarmStreetLength As Integer
                Get
                    Return 32
                End Get
            End Property
            <XmlIgnore()> Public ReadOnly Property FarmPostalCodeLength As Integer
                Get
                    Return 10
                End Get
            End Property
            <XmlIgnore()> Public ReadOnly Property FarmCityLength As Integer
                Get
                    Return 32
                End Get
            End Property
        End Class

#End Region 'FRM Group

#Region "CTP Group"

        ' Partfields refer to these ID numbers.
        Public Class CTP
            ''' <summary>
            ''' Crop type ID, matched by PFD.CropTypeIdRef.
            ''' </summary>
            <XmlAttribute("A", DataType:="ID")> Public CropTypeId As String
            <XmlAttribute("B")> Public CropTypeDesignator As String
            ''' <summary>
            ''' Optional ACF child element; while it is Nothing, no ACF element is written.
            ''' </summary>
            <XmlElement("ACF")> Public MivivelFlags As ACF
            <XmlIgnore()> Public ReadOnly Property CropTypeDesignatorLength As Integer
                Get
                    Return 32
                End Get
            End Property
        End Class

#End Region 'CTP Group

#Region "ACF Group"

        ''' <summary>
        ''' Holds up to four IDREFs in attributes A to D. Each one left as Nothing is omitted, so
        ''' any subset can be set.
        ''' </summary>
        Public Class ACF
            ' Farm Management information
            <XmlAttribute("A", DataType:="IDREF")> Public CodedCommentIdRef1 As String
            <XmlAttribute("B", DataType:="IDREF")> Public CodedCommentIdRef2 As String
            <XmlAttribute("C", DataType:="IDREF")> Public CodedCommentIdRef3 As String
            <XmlAttribute("D", DataType:="IDREF")> Public CodedCommentIdRef4 As String
        End Class

#End Region 'ACF Group

#Region "PFD Group"

        ' Partfields refer to these ID numbers.
        Public Class PFD
            ''' <summary>
            ''' ID value matched by PartfieldIdRef on TSK.
            ''' </summary>
            <XmlAttribute("A", DataType:="ID")> Public PartfieldID As String
            ' PartfieldID is Database reference ID number.
            <XmlAttribute("B")> Public PartfieldCode As String
            <XmlAttribute("C")> Public PartfieldDesignator As String
            ''' <summary>
            ''' Being UInt64, the area cannot be negative. As a value type with no Specified partner
            ''' it is always written, as D="0" when unset.
            ''' </summary>
            <XmlAttribute("D")> Public PartfieldArea As UInt64
            <XmlAttribute("E", DataType:="IDREF")> Public CustomerIdRef As String
            <XmlAttribute("F", DataType:="IDREF")> Public FarmIdRef As String
            <XmlAttribute("G", DataType:="IDREF")> Public CropTypeIdRef As String
            ''' <summary>
            ''' Polygons own their linestrings and linestrings own their points, while these arrays
            ''' also allow linestrings and points directly under the partfield.
            ''' </summary>
            <XmlElement("PLN")> Public Polygon As PLN()
            <XmlElement("LSG")> Public Linestring As LSG()
            <XmlElement("PNT")> Public Point As PNT()
            <XmlIgnore()> Public ReadOnly Property PartfieldCodeLength As Integer
                Get
                    Return 32
                End Get
            End Property
            <XmlIgnore()> Public ReadOnly Property PartfieldDesignatorLength As Integer
                Get
                    Return 32
                End Get
            End Property
        End Class

#End Region 'PFD Group

#Region "WKR Group"

        ''' <summary>
        ''' Worker record with the same field layout and length limits as CTR but no fax. Its A
        ''' value is what TSK.ResponsibleWorkerIdRef and WAN.WorkerIdRef match.
        ''' </summary>
        Public Class WKR
            <XmlAttribute("A", DataType:="ID")> Public WorkerId As String
            <XmlAttribute("B")> Public WorkerDesignator As String
            <XmlAttribute("C")> Public WorkerFirstName As String
            <XmlAttribute("D")> Public WorkerStreet As String
            <XmlAttribute("F")> Public WorkerPostalCode As String
            <XmlAttribute("G")> Public WorkerCity As String
            <XmlAttribute("J")> Public WorkerPhone As String
            <XmlAttribute("K")> Public WorkerMobile As String
            <XmlAttribute("M")> Public WorkerEmail As String
            <XmlIgnore()> Public ReadOnly Property WorkerDesignatorLength As Integer
                Get
                    Return 32
                End Get
            End Property
            <XmlIgnore()> Public ReadOnly Property WorkerFirstNameLength As Integer
                Get
                    Return 32
                End Get
            End Property
            <XmlIgnore()> Public ReadOnly Property WorkerStreetLength As Integer
                Get
                    Return 32
                End Get
            End Property
            <XmlIgnore()> Public ReadOnly Property WorkerPostalCodeLength As Integer
                Get
                    Return 10
                End Get
            End Property
            <XmlIgnore()> Public ReadOnly Property WorkerCityLength As Integer
                Get
                    Return 32
                End Get
            End Property
            <XmlIgnore()> Public ReadOnly Property WorkerPhoneLength As Integer
                Get
                    Return 20
                End Get
            End Property
            <XmlIgnore()> Public ReadOnly Property WorkerMobileLength As Integer
                Get
                    Return 20
                End Get
            End Property
            <XmlIgnore()> Public ReadOnly Property WorkerEmailLength As Integer
                Get
                    Return 64
                End Get
            End Property
        End Class

#End Region 'WKR Group

#Region "DVC Group"

        ''' <summary>
        ''' Device description used under both root documents. Its child arrays hold elements,
        ''' process data, properties and value presentations, which refer to one another by numeric
        ''' object ids rather than by nesting.
        ''' </summary>
        Public Class DVC
            <XmlAttribute("A", DataType:="ID")> Public DeviceID As String
            <XmlAttribute("B")> Public DeviceDesignator As String
            <XmlAttribute("C")> Public DeviceSoftwareVersion As String
            <XmlAttribute("D")> Public WorkingSetMasterName As String
            <XmlAttribute("E")> Public DeviceSerialNumber As String
            <XmlAttribute("F")> Public DeviceStructureLabel As String
            <XmlAttribute("G")> Public DeviceLocalizationLabel As String
            <XmlElement("DET")> Public DeviceElement As DET()
            <XmlElement("DPD")> Public DeviceProcessData As DPD()
            <XmlElement("DPT")> Public DeviceProperty As DPT()
            <XmlElement("DVP")> Public DeviceValuePresentation As DVP()
            <XmlIgnore()> Public ReadOnly Property DeviceDesignatorLength As Integer
                Get
                    Return 32
                End Get
            End Property
            <XmlIgnore()> Public ReadOnly Property DeviceSoftwareVersionLength As Integer
                Get
                    Return 32
                End Get
            End Property
            ''' <summary>
            ''' This has no XmlIgnore, but the serializer maps only public members it can both read
            ''' and write, so this read-only property stays out of the XML like the marked ones.
            ''' </summary>
            Public ReadOnly Property DeviceSerialNumberLength As Integer
                Get
                    Return 32
                End Get
            End Property

            ''' <summary>
            ''' Returns the constant 7 to callers; like the serial number limit, it is read-only and
            ''' never serialized.
            ''' </summary>
            Public ReadOnly Property DeviceStructureLength As Integer
                Get
                    Return 7
                End Get
            End Property
        End Class

#End Region 'DVC Group

#Region "DET Group"

        ''' <summary>
        ''' Device element; B is its numeric object id and F is the object id of its parent, so the
        ''' element tree is rebuilt by matching F to another element's B.
        ''' </summary>
        Public Class DET
            <XmlAttribute("A", DataType:="ID")> Public DeviceElementID As String
            ''' <summary>
            ''' UInt16 keeps object ids within 0 to 65535; a larger or negative value in the XML
            ''' fails deserialization.
            ''' </summary>
            <XmlAttribute("B")> Public DeviceElementObjectId As UInt16
            ''' <summary>
            ''' Must hold a DETC member before writing; the default 0 has no mapping.
            ''' </summary>
            <XmlAttribute("C")> Public DeviceElementType As DETC
            <XmlAttribute("D")> Public DeviceElementDesignator As String
            <XmlAttribute("E")> Public DeviceElementNumber As UInt64
            <XmlAttribute("F")> Public ParentObjectID As UInt16
            <XmlElement("DOR")> Public DeviceObjectReference As DOR()
            <XmlIgnore()> Public ReadOnly Property DeviceElementDesignatorLength As Integer
                Get
                    Return 32
                End Get
            End Property
        End Class

#End Region 'DET Group

#Region "DPD Group"

        ''' <summary>
        ''' Process data entry of a device, keyed by the numeric object id in A.
        ''' </summary>
        Public Class DPD
            <XmlAttribute("A")> Public DeviceProcessDataObjectId As UInt16
            ''' <summary>
            ''' Kept as raw text here, unlike DLV_TimeLog.DataLogDDI, which checks and pads its
            ''' value.
            ''' </summary>
            <XmlAttribute("B")> Public DeviceProcessDataDDI As String
            <XmlAttribute("C")> Public DeviceProcessDataProperty As Int32
            ''' <summary>
            ''' Plain Int32, so several trigger bits can be combined, e.g. 1 Or 8 = 9, which an enum
            ''' without a Flags attribute could not write.
            ''' </summary>
            <XmlAttribute("D")> Public DeviceProcessDataTriggerMethods As Int32
            <XmlAttribute("E")> Public DeviceProcessDataDesignator As String
            <XmlAttribute("F")> Public DeviceValuePresentationObjectId As String
            ''' <summary>
            ''' XmlIgnore overrides XmlAttribute, so H is neither written nor read.
            ''' </summary>
            <XmlIgnore()> <XmlAttribute("H")> Public DeviceTimeInterval As Int64
            ''' <summary>
            ''' Its name is the field name plus Specified, so the serializer asks it whether to
            ''' write F. An empty or Nothing id gives False and the attribute is left out. The
            ''' setter discards what the serializer assigns on reading, so the answer always follows
            ''' the string.
            ''' </summary>
            <XmlIgnore()> Public Property DeviceValuePresentationObjectIdSpecified() As Boolean
                Get
                    Return Not String.IsNullOrEmpty(DeviceValuePresentationObjectId)
                End Get
                Set(ByVal value As Boolean)

                End Set
            End Property
        End Class

#End Region 'DPD Group

#Region "Task Group"

        ' Task management information
        <Serializable()> _
        Public Class TSK
            ''' <summary>
            ''' Task; its IDREF attributes C to F tie it to a customer, farm, partfield and
            ''' responsible worker by their ID values.
            ''' </summary>
            <XmlAttribute("A", DataType:="ID")> Public TaskID As String
            <XmlAttribute("B")> Public TaskDesignator As String
            <XmlAttribute("C", DataType:="IDREF")> Public CustomerIdRef As String
            <XmlAttribute("D", DataType:="IDREF")> Public FarmIdRef As String
            <XmlAttribute("E", DataType:="IDREF")> Public PartfieldIdRef As String
            <XmlAttribute("F", DataType:="IDREF")> Public ResponsibleWorkerIdRef As String
            ''' <summary>
            ''' TSKG has no member for 0, so a new TSK must get a status before it is written.
            ''' </summary>
            <XmlAttribute("G")> Public TaskStatus As TSKG
            ''' <summary>
            ''' Each TIM child is a time span that carries its own positions and logged values.
            ''' </summary>
            <XmlElement("TIM")> Public Time As TIM()
            <XmlElement("WAN")> Public WorkerAllocation As WAN()
            <XmlElement("DAN")> Public DeviceAllocation As DAN()
            <XmlElement("CAN")> Public CommentAllocation As CAN()
            <XmlElement("OTP")> Public OperTechPractise As OTP()
            <XmlElement("DLT")> Public DataLogTrigger As DLT()
            ''' <summary>
            ''' TLG entries name the time-log files that belong to this task.
            ''' </summary>
            <XmlElement("TLG")> Public TimeLog As TLG()

            <XmlIgnore()> Public ReadOnly Property TaskDesignatorLength As Integer
                Get
                    Return 32
                End Get
            End Property
        End Class

        ' Section records in task level data files
        Public Class TIM
            ''' <summary>
            ''' Start and stop are plain strings, so no date format is enforced on either.
            ''' </summary>
            <XmlAttribute("A")> Public Start As String
            <XmlAttribute("B")> Public TimeStop As String
            ''' <summary>
            ''' Typed as xs:duration but held as a string, so the text is passed through as given.
            ''' </summary>
            <XmlAttribute("C", DataType:="duration")> Public Duration As String
            ''' <summary>
            ''' Int32 rather than the TIMD enum, so any number passes in and out unchecked.
            ''' </summary>
            <XmlAttribute("D")> Public Type As Int32 ' TIMD
            <XmlElement("PTN")> Public Position As PTN()
            <XmlElement("DLV")> Public DataLogValue As DLV()
        End Class

#Region "WorkerAllocation Group"

        ''' <summary>
        ''' Worker allocation: an IDREF to a WKR plus the stamps that record when it applied.
        ''' </summary>
        Public Class WAN
            <XmlAttribute("A", DataType:="IDREF")> Public WorkerIdRef As String
            <XmlElement("ASP")> Public AllocationStamp As ASP()
        End Class

        ''' <summary>
        ''' Allocation stamp with the same start, stop, duration and type layout as TIM, but it
        ''' holds positions only.
        ''' </summary>
        Public Class ASP
            <XmlAttribute("A")> Public Start As String
            <XmlAttribute("B")> Public TimeStop As String
            <XmlAttribute("C", DataType:="duration")> Public Duration As String
            ''' <summary>
            ''' Plain Int32; no DASP check is applied.
            ''' </summary>
            <XmlAttribute("D")> Public Type As Int32 ' DASP
            <XmlElement("PTN")> Public Position As PTN()
        End Class

#End Region 'WorkerAllocation Group

#Region "Position Group"

        ''' <summary>
        ''' Position record. Its nine attributes are value types with no Specified partners, so
        ''' every one is written, zeros included.
        ''' </summary>
        Public Class PTN
            ''' <summary>
            ''' Decimal keeps the coordinate text exact through reading and writing, without binary
            ''' rounding.
            ''' </summary>
            <XmlAttribute("A")> Public PositionNorth As Decimal
            <XmlAttribute("B")> Public PositionEast As Decimal
            <XmlAttribute("C")> Public PositionUP As Int64
            <XmlAttribute("D")> Public PositionStatus As PTND
            <XmlAttribute("E")> Public PDOP As Decimal
            <XmlAttribute("F")> Public HDOP As Decimal
            ''' <summary>
            ''' Byte limits the satellite count to 0 to 255.
            ''' </summary>
            <XmlAttribute("G")> Public NumberOfSatellites As Byte
            <XmlAttribute("H")> Public GpsUtcTime As UInt64
            <XmlAttribute("I")> Public GpsUtcDate As UInt64
        End Class

        <System.Runtime.InteropServices.ComVisible(False)> _
        Public Class PTN_TimeLog
            ''' <summary>
            ''' Header counterpart of PTN. Each attribute is a string that defaults to its own
            ''' attribute letter, so a new instance writes all nine, and setting one to Nothing
            ''' drops that attribute from the XML.
            ''' </summary>
            <XmlAttribute("A")> Public PositionNorth As String = "A"
            <XmlAttribute("B")> Public PositionEast As String = "B"
            <XmlAttribute("C")> Public PositionUP As String = "C"
            <XmlAttribute("D")> Public PositionStatus As String = "D"
            <XmlAttribute("E")> Public PDOP As String = "E"
            <XmlAttribute("F")> Public HDOP As String = "F"
            <XmlAttribute("G")> Public NumberOfSatellites As String = "G"
            <XmlAttribute("H")> Public GpsUtcTime As String = "H"
            <XmlAttribute("I")> Public GpsUtcDate As String = "I"
            ''' <summary>
            ''' Builds a PositionAttributes mask starting from 0, with one bit for each attribute
            ''' that is Nothing or empty. If PositionEast and HDOP are cleared and the rest keep
            ''' their defaults, the result is &amp;H4 Or &amp;H40 = &amp;H44; a fresh instance gives
            ''' 0.
            ''' </summary>
            Public Function EmptyPositionAttributes() As PositionAttributes
                Dim attributes As PositionAttributes

                If String.IsNullOrEmpty(PositionNorth) Then attributes = attributes Or PositionAttributes.paPositionNorthA
                If String.IsNullOrEmpty(PositionEast) Then attributes = attributes Or PositionAttributes.paPositionEastB
                If String.IsNullOrEmpty(PositionUP) Then attributes = attributes Or PositionAttributes.paPositionUpC
                If String.IsNullOrEmpty(PositionStatus) Then attributes = attributes Or PositionAttributes.paPositionStatusD
                If String.IsNullOrEmpty(PDOP) Then attributes = attributes Or PositionAttributes.paPdopE
                If String.IsNullOrEmpty(HDOP) Then attributes = attributes Or PositionAttributes.paHdopF
                If String.IsNullOrEmpty(NumberOfSatellites) Then attributes = attributes Or PositionAttributes.paNumberOfSatellitesG
                If String.IsNullOrEmpty(GpsUtcTime) Then attributes = attributes Or PositionAttributes.paGpsUtcTimeH
                If String.IsNullOrEmpty(GpsUtcDate) Then attributes = attributes Or PositionAttributes.paGpsUtcDateI

                Return attributes
            End Function

        End Class

#End Region 'PositionGroup

#Region "DataLogValue Group"

        Public Class DLV_TimeLog
            Private m_sDataLogDDI As String
            ''' <summary>
            ''' DDI text, stored normalized to four characters.
            ''' </summary>
            <XmlAttribute("A")> _
            Public Property DataLogDDI() As String
                Get
                    Return m_sDataLogDDI
                End Get
                Set(ByVal value As String)
                    ' Rejects Nothing and empty input outright, which also stops deserialization
                    ' when the attribute is empty.
                    If String.IsNullOrEmpty(value) Then Throw New ArgumentException("DataLogDDI must not be empty.")
                    Dim length = value.Length
                    ' More than four characters is rejected; the characters themselves are not
                    ' checked.
                    If length > 4 Then Throw New ArgumentException(String.Format("'{0}' is not a valid DataLogDDI.", value), "DataLogDDI")
                    ' Shorter input is padded with leading zeros, e.g. "74" becomes "0074" and "7"
                    ' becomes "0007", so every stored value has length 4.
                    If length < 4 Then value = value.PadLeft(4, "0"c)
                    m_sDataLogDDI = value
                End Set
            End Property

            ''' <summary>
            ''' IDREF to the DET whose A value this entry belongs to.
            ''' </summary>
            <XmlAttribute("C", DataType:="IDREF")> Public DeviceElementIdRef As String
            ''' <summary>
            ''' PGN and its start and stop bit, written only when set.
            ''' </summary>
            <XmlAttribute("D")> Public DataLogPGN As UInt32
            ''' <summary>
            ''' Public flags whose names end in Specified: D, E and F are written only when the
            ''' matching flag is True, and on reading the serializer sets the flag True for each of
            ''' these attributes it finds. The flags are independent, so a PGN can be written
            ''' without its start and stop bits.
            ''' </summary>
            <XmlIgnore()> Public DataLogPGNSpecified As Boolean
            <XmlAttribute("E")> Public DataLogPGNStartBit As Byte
            <XmlIgnore()> Public DataLogPGNStartBitSpecified As Boolean
            <XmlAttribute("F")> Public DataLogPGNStopBit As Byte
            <XmlIgnore()> Public DataLogPGNStopBitSpecified As Boolean
        End Class
        ''' <summary>
        ''' Adds the logged value B to the inherited attributes, which are written as well; time-log
        ''' headers use the base class without B.
        ''' </summary>
        Public Class DLV
            Inherits DLV_TimeLog
            ''' <summary>
            ''' Double with no Specified partner, so B is always written, even as 0.
            ''' </summary>
            <XmlAttribute("B")> Public DataLogValue As Double
        End Class




#End Region 'DataLogValue Group

#Region "DeviceAllocation Group"

        ''' <summary>
        ''' Device allocation: a name value and mask pair plus an IDREF to the DVC.
        ''' </summary>
        Public Class DAN
            <XmlAttribute("A")> Public WorkingSetMasterNameValue As String
            <XmlAttribute("B")> Public WorkingSetMasterNameMask As String
            <XmlAttribute("C", DataType:="IDREF")> Public DeviceIdRef As String
            ''' <summary>
            ''' A single ASP rather than the arrays WAN and CAN use, so at most one stamp is
            ''' written.
            ''' </summary>
            <XmlElement("ASP")> Public AllocationStamp As ASP
        End Class

#End Region 'DeviceAllocation Group

#Region "DataLogTrigger Group"

        ''' <summary>
        ''' Data log trigger: which DDI to log, by which method bits, at what interval, and for
        ''' which device element and value presentation.
        ''' </summary>
        Public Class DLT

            ''' <summary>
            ''' Plain string with no padding or length check, unlike DLV_TimeLog.DataLogDDI.
            ''' </summary>
            <XmlAttribute("A")> Public DataLogDDI As String
            ''' <summary>
            ''' Int32 holding DPDC bit values, so combinations such as 1 Or 2 = 3 can be stored.
            ''' </summary>
            <XmlAttribute("B")> Public DataLogMethod As Int32 'DPDC
            <XmlAttribute("D")> Public DataLogTimeInterval As Int64
            <XmlAttribute("H", DataType:="IDREF")> Public DeviceElementIdRef As String
            <XmlAttribute("I", DataType:="IDREF")> Public ValuePresentationIdRef As String
        End Class

#End Region 'DataLogTrigger Group

        ''' <summary>
        ''' Device value presentation, identified by a UInt16 object id that DPD and DPT hold as
        ''' text.
        ''' </summary>
        Public Class DVP
            <XmlAttribute("A")> Public DeviceValuePresentationObjectID As UInt16
            <XmlAttribute("B")> Public Offset As Int64
            ''' <summary>
            ''' Scale stays a string, so its number format passes through untouched.
            ''' </summary>
            <XmlAttribute("C")> Public Scale As String
            <XmlAttribute("D")> Public NumberOfDecimals As Byte
            <XmlAttribute("E")> Public UnitDesignator As String
        End Class

        ''' <summary>
        ''' Time-log file entry; A is typed xs:ID, so the file name itself is the value other IDREFs
        ''' would match.
        ''' </summary>
        Public Class TLG
            <XmlAttribute("A", DataType:="ID")> Public Filename As String
            ''' <summary>
            ''' Array attributes are written as one attribute holding the values separated by
            ''' spaces, e.g. {10, 20} becomes B="10 20"; Nothing omits the attribute. The TLT array
            ''' in C works the same way.
            ''' </summary>
            <XmlAttribute("B")> Public Filelength As UInt64()
            <XmlAttribute("C")> Public TimeLogType As TLT()
            <XmlElement("ACF")> Public MivivelFlags As ACF
        End Class

        ''' <summary>
        ''' Pairs an IDREF to a CPC with an IDREF to an operation technique.
        ''' </summary>
        Public Class OTP
            <XmlAttribute("A", DataType:="IDREF")> Public CulturePracticeIdRef As String
            <XmlAttribute("B", DataType:="IDREF")> Public OperationTechniqueIdRef As String
        End Class
#End Region 'Task Group

#Region "CPC Group"

        ''' <summary>
        ''' Culture practice; its ID is matched by OTP.CulturePracticeIdRef.
        ''' </summary>
        Public Class CPC
            <XmlAttribute("A", DataType:="ID")> Public CulturePracticeID As String
            <XmlAttribute("B")> Public CulturePracticeDesignator As String
            <XmlIgnore()> Public ReadOnly Property CulturePracticeDesignatorLength As Integer
                Get
                    Return 32
                End Get
            End Property
        End Class

#End Region 'CPC Group

#Region "VPN Group"

        ''' <summary>
        ''' Document-level value presentation addressed by its ID. It has the same fields as DVP
        ''' apart from the type of its id.
        ''' </summary>
        Public Class VPN
            <XmlAttribute("A", DataType:="ID")> Public ValuePresentationID As String
            ''' <summary>
            ''' Int64 offset with no Specified partner, so it is always written.
            ''' </summary>
            <XmlAttribute("B")> Public Offset As Int64
            <XmlAttribute("C")> Public Scale As String
            <XmlAttribute("D")> Public NumberOfDecimals As Byte
            <XmlAttribute("E")> Public UnitDesignator As String
        End Class

#End Region 'VPN Group

#Region "DOR Group"

        ''' <summary>
        ''' Device object reference inside a DET; A is typed xs:ID.
        ''' </summary>
        Public Class DOR
            <XmlAttribute("A", DataType:="ID")> Public DeviceObjectId As String
        End Class

#End Region 'DOR Group

#Region "Property Group"
        ''' <summary>
        ''' Device property: a fixed value C for a DDI, identified by the object id in A.
        ''' </summary>
        Public Class DPT
            <XmlAttribute("A")> Public DevicePropertyObjectId As String
            <XmlAttribute("B")> Public DevicePropertyDDI As String
            ''' <summary>
            ''' Int64 and always written, as 0 when unset.
            ''' </summary>
            <XmlAttribute("C")> Public DevicePropertyValue As Int64
            <XmlAttribute("D")> Public DevicePropertyDesignator As String
            <XmlAttribute("E")> Public DeviceValuePresentationObjectId As String

            <XmlIgnore()> Public ReadOnly Property PropertyDesignatorLength As Integer
                Get
                    Return 32
                End Get
            End Property
        End Class

#End Region 'Property Group

#End Region 'Child Elements

#Region "Sub Child Elements"

#Region "Polygon Group"

        ''' <summary>
        ''' Polygon whose outline and any holes come from its LSG children, which LSGA types mark as
        ''' exterior or interior rings.
        ''' </summary>
        Public Class PLN
            <XmlAttribute("A")> Public PolygonType As PLNA
            <XmlAttribute("B")> Public PolygonDesignator As String
            ''' <summary>
            ''' The area is kept as text here, while PFD.PartfieldArea is a UInt64.
            ''' </summary>
            <XmlAttribute("C")> Public PolygonArea As String
            <XmlAttribute("D")> Public PolygonColor As String
            <XmlElement("LSG")> Public Linestring As LSG()
            <XmlIgnore()> Public ReadOnly Property PolygonDesignatorLength As Integer
                Get
                    Return 32
                End Get
            End Property
        End Class

#End Region 'Polygon Group

#Region "Linestring Group"

        ''' <summary>
        ''' Linestring: an ordered PNT array plus width and length. The order of points in the array
        ''' is the order they are written.
        ''' </summary>
        Public Class LSG
            <XmlAttribute("A")> Public LinestringType As LSGA
            <XmlAttribute("B")> Public LinestringDesignator As String
            ''' <summary>
            ''' UInt64 width and length are always written, as 0 when unset.
            ''' </summary>
            <XmlAttribute("C")> Public LinestringWidth As UInt64
            <XmlAttribute("D")> Public LinestringLength As UInt64
            <XmlAttribute("E")> Public LinestringColor As String
            <XmlElement("PNT")> Public Point As PNT()
            <XmlIgnore()> Public ReadOnly Property LinestringDesignatorLength As Integer
                Get
                    Return 32
                End Get
            End Property
        End Class

#End Region 'Linestring Group

#Region "Point Group"

        ''' <summary>
        ''' Point with Decimal coordinates; its optional height uses the Specified pattern.
        ''' </summary>
        Public Class PNT
            <XmlAttribute("A")> Public PointType As PNTA
            <XmlAttribute("B")> Public PointDesignator As String
            <XmlAttribute("C")> Public PointNorth As Decimal
            <XmlAttribute("D")> Public PointEast As Decimal
            Private m_nPointUp As Int32
            ''' <summary>
            ''' Reports whether the designator has text. Because its name is the field name plus
            ''' Specified, it follows the serializer's convention for leaving an unset attribute
            ''' out.
            ''' </summary>
            <XmlIgnore()> Public ReadOnly Property PointDesignatorSpecified() As Boolean
                Get
                    Return Not String.IsNullOrEmpty(PointDesignator)
                End Get
            End Property
            <XmlIgnore()> Public ReadOnly Property PointDesignatorLength As Integer
                Get
                    Return 32
                End Get
            End Property
            ''' <summary>
            ''' Assigning PointUp, even 0, sets PointUpSpecified, so E is written only after a value
            ''' has been set or read; a new PNT omits E.
            ''' </summary>
            <XmlAttribute("E")> Public Property PointUp() As Int32
                Get
                    Return m_nPointUp
                End Get
                Set(value As Int32)
                    m_nPointUp = value
                    PointUpSpecified = True
                End Set
            End Property
            ''' <summary>
            ''' Flag the serializer checks before writing E; clearing it after an assignment drops E
            ''' again.
            ''' </summary>
            <XmlIgnore> Public PointUpSpecified As Boolean
            <XmlAttribute("F")> Public PointColor As String

        End Class
#End Region 'Point Group

#Region "CCT Group"

        ''' <summary>
        ''' Comment allocation: IDREFs to a coded comment and a list value, or free text, each
        ''' stamped by ASP entries.
        ''' </summary>
        Public Class CAN
            <XmlAttribute("A", DataType:="IDREF")> Public CodedCommandIdRef As String
            <XmlAttribute("B", DataType:="IDREF")> Public CodedCommentListValueIdRef As String
            <XmlAttribute("C")> Public FreeCommentText As String
            <XmlElement("ASP")> Public AllocationStamp As ASP()
            ''' <summary>
            ''' Free text limit of 32, for callers only; it is not serialized or enforced.
            ''' </summary>
            <XmlIgnore()> Public ReadOnly Property FreeCommentTextLength As Integer
                Get
                    Return 32
                End Get
            End Property
        End Class
        ''' <summary>
        ''' Coded comment list value, with a designator length limit of 32 for callers.
        ''' </summary>
        Public Class CCL
            <XmlAttribute("A")> Public CodedCommentListValueId As String
            <XmlAttribute("B")> Public CodedCommentListValueDesignator As String
            <XmlIgnore()> Public ReadOnly Property CodedCommentListValueDesignatorLength As Integer
                Get
                    Return 32
                End Get
            End Property
        End Class

#End Region 'CCT Group

#End Region 'Sub Child Elements

#End Region 'Basic Components
    End Class

End Namespace
