namespace Mivivel.JalreMex
{
    /// <summary>
    /// Marker types of S3 marker records that guidance lines and field boundaries are built from.
    /// </summary>
    enum MarkerTypeEnum : byte
    {
        StartPointS3 = 5,               // Swath 'A'
        EndPointS3 = 6,                 // Swath 'B'
        ContinousTag1PointS3 = 7,       // Swath 'C'
        ModelPolygonPoint = 128,        // Polygon continuation vertex
        StartOpenPolygonS3 = 131,       // Start exclusion polygon
        StartClosedPolygonS3 = 130,     // Start inclusion polygon
    }

    /// <summary>
    /// Record types of the job description records.
    /// </summary>
    enum RecordTypeEnum : byte
    {
        S3FileStatistics = S3Record.RECORD_TYPE_FILE_STATS,
        S3JobInfo = S3Record.RECORD_TYPE_OUTBACK_JOB_INFO,
        S3JobInfoUnicodeExtension1 = S3Record.RECORD_TYPE_JOB_INFO_UNICODE_EXTENSION,
        S3JobInfoUnicodeExtension2 = S3Record.RECORD_TYPE_JOB_INFO_UNICODE_EXTENSION_2,
    }

    /// <summary>
    /// Spray status held in bits 0 to 2 of a position flag.
    /// </summary>
    enum eOutbackSprayStatus : byte
    {
        WasOn = 1,
        BreakFlagSet = 2,
    }
}
