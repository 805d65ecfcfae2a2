Namespace Global.Mivivel.Iso2
    ''' <summary>
    ''' Helpers for task data files that the converters write.
    ''' </summary>
    Public Class IsoLib2
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Fills the root attributes of a task data file: ISO 11783-10 version 4.0, this library as
        ''' the writing software and the management software as the origin of the transfer.
        ''' </summary>
        Public Shared Sub WriteIsoHeader(ByRef xtd As Mivivel.Iso.Xml.BasicComponents.IsoBusXml)
            Dim sVersion As String = GetType(IsoLib2).Assembly.GetName().Version.ToString()
            xtd.VersionMajor = "4"
            xtd.VersionMinor = "0"
            xtd.ManagementSoftwareManufacturer = "Mivivel"
            xtd.ManagementSoftwareVersion = sVersion
            xtd.TaskControllerManufacturer = ""
            xtd.TaskControllerVersion = ""
            xtd.DataTransferOrigin = "1"
        End Sub
    End Class
End Namespace
