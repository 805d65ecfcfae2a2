/*
 * Lists the records of one S3 file and looks them up by record type. The byte indexer scans in
 * list order and returns the first record whose RecordType equals the argument, or null, and
 * Contains is built on it. The job-info and statistics getters each take the first record of their
 * type and cast it with as. They return null both when no record of that type exists and when the
 * record found is of another class.
 */
using Mivivel.JalreMex;

using System.Collections.Generic;

namespace Mivivel.JalreMex
{
    internal unsafe class S3RecordList : List<S3Record>
    {
        /// <summary>
        /// When several records share a type, only the first is reachable through this indexer.
        /// </summary>
        public S3Record this[byte type]
        {
            get
            {
                foreach (S3Record record in this)
                {
                    if (type == record.RecordType)
                    {
                        return record;
                    }
                }
                return null;
            }
        }
        public S3OutbackJobInfo GetJobInfo()
        {
            S3Record ret = Find(m => m.RecordType == (byte)RecordTypeEnum.S3JobInfo);
            S3OutbackJobInfo jobInfo = ret as S3OutbackJobInfo;

            return jobInfo;
        }
        public S3OutbackJobInfoUnicodeExtension1 GetJobInfoUnicodeExtension1()
        {
            S3Record ret = Find(m => m.RecordType == (byte)RecordTypeEnum.S3JobInfoUnicodeExtension1);
            S3OutbackJobInfoUnicodeExtension1 ext1 = ret as S3OutbackJobInfoUnicodeExtension1;

            return ext1;
        }
        public S3OutbackJobInfoUnicodeExtension2 GetJobInfoUnicodeExtension2()
        {
            S3Record ret = Find(m => m.RecordType == (byte)RecordTypeEnum.S3JobInfoUnicodeExtension2);
            S3OutbackJobInfoUnicodeExtension2 ext2 = ret as S3OutbackJobInfoUnicodeExtension2;

            return ext2;
        }
        public S3OutbackFileStatistics GetFileStatistics()
        {
            S3Record ret = Find(m => m.RecordType == (byte)RecordTypeEnum.S3FileStatistics);
            S3OutbackFileStatistics fileStatistics = ret as S3OutbackFileStatistics;

            return fileStatistics;
        }
        public bool Contains(byte type)
        {
            return (this[type] != null);
        }
    }
}
