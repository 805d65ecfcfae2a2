' Declares the enums that the element classes use for coded attribute values. XmlEnum maps each
' member to the number text that appears in the XML, and PositionAttributes is a bit mask of
' time-log header attributes that are absent.
Option Strict On
Option Explicit On

Imports System
Imports System.Xml.Serialization


Namespace Xml
Partial Public Class BasicComponents
    ''' <summary>
    ''' One bit per header attribute, doubling from &amp;H1 for the TIM start to &amp;H200 for the
    ''' GPS date, in the order the attributes are declared. ISO_XmlTimeLog and PTN_TimeLog OR these
    ''' together, so the values must stay distinct powers of two.
    ''' </summary>
    Public Enum PositionAttributes
        '       Sequence of PositionAttributes Attributes matters.
        '       PositionAttributes must grow up.
        paTimeStartA = &H1
        paPositionNorthA = &H2
        paPositionEastB = &H4
        paPositionUpC = &H8
        paPositionStatusD = &H10
        paPdopE = &H20
        paHdopF = &H40
        paNumberOfSatellitesG = &H80
        paGpsUtcTimeH = &H100
        paGpsUtcDateI = &H200
        ''' <summary>
        ''' Equals the OR of the ten bits above, &amp;H1 through &amp;H200, which is 1023; a new bit
        ''' would fall outside it.
        ''' </summary>
        paFull31 = &H3FF
    End Enum

#Region "Enums"

    ''' <summary>
    ''' Only 1, 2 and 3 map to XML text, so 0 can be neither read nor written as a CCTS.
    ''' </summary>
    Public Enum CCTS
        <XmlEnum("1")> point = 1   ' Checked in applicationn is optional behaviour 0 - mandatory
        <XmlEnum("2")> [global] = 2
        <XmlEnum("3")> continuous = 3
    End Enum

    Public Enum CPDB
        <XmlEnum("1")> Belongs_to_default_set = 1
        <XmlEnum("2")> Setable = 2
    End Enum

    Public Enum DASP
        <XmlEnum("1")> Planed = 1
        <XmlEnum("4")> Effective = 4
    End Enum

    Public Enum DETC      ' Device Element Type
        <XmlEnum("1")> Device = 1
        <XmlEnum("2")> Funktion = 2
        <XmlEnum("3")> Bin = 3
        <XmlEnum("4")> Section = 4
        <XmlEnum("5")> Unit = 5
        <XmlEnum("6")> Connector = 6
        <XmlEnum("7")> Navigation = 7
    End Enum

    ''' <summary>
    ''' Unlike most enums here, this one has a member for 0, so its default value can be written.
    ''' </summary>
    Public Enum DLTB
        <XmlEnum("0")> Nothings = 0
        <XmlEnum("1")> TimeInterval = 1
        <XmlEnum("2")> DistanceInterval = 2
        <XmlEnum("4")> WithinTresholdLimits = 4
        <XmlEnum("8")> OutsideTresholdLimits = 8
        <XmlEnum("16")> OnChange = 16
    End Enum

    ''' <summary>
    ''' Values are single bits, but without a Flags attribute only one member at a time maps to XML
    ''' text; combinations are kept in Int32 fields such as DLT.DataLogMethod.
    ''' </summary>
    Public Enum DPDC      ' Device Process Data Property / Device Property
        <XmlEnum("1")> Time_interval = 1 ' bit 0 = 0: only default time interval
        <XmlEnum("2")> Distance_interval = 2 ' bit 1 = 1: temporary distance interval 
        <XmlEnum("4")> Threshod_limits = 4 ' bit 2 = 2: temporary threshold limits 
        <XmlEnum("8")> On_change = 8
        <XmlEnum("16")> Counter = 16
    End Enum

    Public Enum LSGA
        <XmlEnum("1")> PolygonExterior = 1
        <XmlEnum("2")> PolygonInterior = 2
        <XmlEnum("3")> TramLine = 3
        <XmlEnum("4")> SamplingRoute = 4
        <XmlEnum("5")> GuidancePath = 5
        <XmlEnum("6")> Drainage = 6
        <XmlEnum("7")> Fence = 7
        <XmlEnum("8")> Flag = 8
    End Enum

    Public Enum PLNA
        <XmlEnum("1")> Partfield = 1
        <XmlEnum("2")> TreatmentZone = 2
        <XmlEnum("3")> WaterSurface = 3
        <XmlEnum("4")> Building = 4
        <XmlEnum("5")> Road = 5
        <XmlEnum("6")> Obstacle = 6
        <XmlEnum("7")> Flag = 7
        <XmlEnum("8")> Other = 8
    End Enum

    Public Enum PNTA
        <XmlEnum("1")> Flag = 1
        <XmlEnum("2")> other = 2
    End Enum


    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Enum PTND
        ''' <summary>
        ''' Codes 0 to 15 all map, reserved ones included, so any of these sixteen status values
        ''' read from XML deserializes.
        ''' </summary>
        <XmlEnum("0")> no_GPS = 0
        <XmlEnum("1")> GNSS = 1
        <XmlEnum("2")> DGNSS = 2
        <XmlEnum("3")> Precise_GNSS = 3
        <XmlEnum("4")> RTK_Fixed_Integer = 4
        <XmlEnum("5")> RTK_Float = 5
        <XmlEnum("6")> Est_DRmode = 6
        <XmlEnum("7")> Manual_Input = 7
        <XmlEnum("8")> Semulate_Mode = 8
        <XmlEnum("9")> Reserved1 = 9
        <XmlEnum("10")> Reserved2 = 10
        <XmlEnum("11")> Reserved3 = 11
        <XmlEnum("12")> Reserved4 = 12
        <XmlEnum("13")> Reserved5 = 13
        <XmlEnum("14")> _Error = 14
        <XmlEnum("15")> PositionStatusNotAvailable = 15
    End Enum

    Public Enum TIMD
        <XmlEnum("1")> Planned = 1
        <XmlEnum("2")> Preliminary = 2
        <XmlEnum("3")> Preparation = 3
        <XmlEnum("4")> Effective = 4
        <XmlEnum("5")> Ineffictive = 5
        <XmlEnum("6")> Repair = 6
        <XmlEnum("7")> Clearing = 7
    End Enum

    ''' <summary>
    ''' Has a single member, so each TLG type entry must be 1 to be read or written.
    ''' </summary>
    Public Enum TLT
        <XmlEnum("1")> BinaryType = 1
    End Enum

    Public Enum TSKG
        <XmlEnum("1")> Initial = 1
        <XmlEnum("2")> Running = 2
        <XmlEnum("3")> Suspended = 3
        <XmlEnum("4")> Finished = 4
    End Enum


#End Region 'Enums
End Class
End Namespace
