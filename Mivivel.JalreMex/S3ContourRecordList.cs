using System.Collections.Generic;

namespace Mivivel.JalreMex
{
    /// <summary>
    /// special list of S3Records
    /// </summary>
    class S3ContourRecordList : List<S3Record>
    {
    }
}
