/*
 * Checks the reverse conversion, from binary guidance-system recordings to task data XML and
 * binary time logs. WritePosition and WriteS3File write a recording through BinaryWriter: a
 * header, file statistics, job info, four position records and a run of markers. Convert hands
 * source paths, target folder and read flags to S3toISOConverter.DoConvert. The tests read
 * TASKDATA.XML back with XMLBasics and the time log with TLGBinReader. Two tests build records by
 * hand so they can patch fields, and compute the checksum themselves.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Mivivel.General.VB6Interface;
using Mivivel.Iso.BinFile;
using Mivivel.Iso.Xml;
using Xunit;
using static Mivivel.Iso.Xml.BasicComponents;

namespace Mivivel.JalreMex.Tests
{
    public class S3ToIsoTests
    {
        /// <summary>
        /// A fixed start makes every logged time of day known in advance.
        /// </summary>
        private static readonly DateTime Start = new DateTime(2024, 5, 6, 8, 0, 0);

        /// <summary>
        /// A position record (type 1, 43 bytes) as the guidance system logs it.
        /// </summary>
        private static void WritePosition(BinaryWriter bw, DateTime time, double latitude, double longitude, byte flag)
        {
            // The payload is built first so that the header can be put in front of it and the
            // checksum taken over the whole record.
            var data = new List<byte>();
            data.AddRange(S3Service.CreateS3TimeStamp(time));
            data.AddRange(BitConverter.GetBytes(latitude));
            data.AddRange(BitConverter.GetBytes(longitude));
            data.AddRange(BitConverter.GetBytes(85.5f));   // altitude
            data.AddRange(BitConverter.GetBytes(7.2f));    // speed
            data.AddRange(BitConverter.GetBytes(90f));     // track
            data.AddRange(BitConverter.GetBytes(0f));      // cross track deviation
            data.Add(0);                                   // differential age
            data.Add(flag);
            // Byte 1 holds the record length 43 and byte 2 the type 1. Byte 3 is a zero
            // placeholder for the checksum.
            byte[] record = new byte[] { 165, 43, 1, 0 }.Concat(data).ToArray();
            // The checksum is the XOR of every byte except index 3 and is stored at index 3. The
            // hand-built job info and segment records below use the same rule.
            record[3] = (byte)record.Where((b, i) => i != 3).Aggregate(0, (x, b) => x ^ b);
            bw.Write(record);
        }

        public static string WriteS3File(string dir)
        {
            string file = Path.Combine(dir, "job1.s3");
            using (var bw = new BinaryWriter(File.Create(file)))
            {
                // 'A' and 'S' are single-byte characters. With "3.61" and a zero byte, this writes
                // the same seven header bytes as "AS3.61\0" in the later tests.
                bw.Write(new[] { 'A', 'S' });
                bw.Write(System.Text.Encoding.ASCII.GetBytes("3.61"));
                bw.Write((byte)0);
                new S3OutbackFileStatistics("3.61").Write(bw);
                new S3OutbackJobInfo(false, "Hof Ost", "Acker Nord", "Fritz", "Spritze", "Pflanzenschutz", "Weizen").Write(bw);
                // Four positions are written, 0.0001 degrees apart to the north and one second
                // apart, all with flag 1.
                for (int i = 0; i < 4; i++)
                    WritePosition(bw, Start.AddSeconds(i), 52.0 + i * 0.0001, 10.0, 1);
                // The markers follow in this order: a three-point ring labelled "Feldgrenze", a
                // three-point ring started by type 131 and labelled "Teich", a lone type 130
                // marker "Ende", an A-B pair of types 5 and 6, and a type 2 marker "Stein". The
                // first test expects exactly two rings, so the lone "Ende" marker becomes no ring.
                new S3UnicodeMarker(130, 52.0, 10.0, 0f, "Feldgrenze").Write(bw, true);
                new S3UnicodeMarker(128, 52.0, 10.001, 0f, "").Write(bw, true);
                new S3UnicodeMarker(128, 52.001, 10.001, 0f, "").Write(bw, true);
                new S3UnicodeMarker(131, 52.0002, 10.0002, 0f, "Teich").Write(bw, true);
                new S3UnicodeMarker(128, 52.0002, 10.0004, 0f, "").Write(bw, true);
                new S3UnicodeMarker(128, 52.0004, 10.0004, 0f, "").Write(bw, true);
                new S3UnicodeMarker(130, 52.5, 10.5, 0f, "Ende").Write(bw, true);
                new S3UnicodeMarker(5, 52.0, 10.0, 0f, "AB1").Write(bw, true);
                new S3UnicodeMarker(6, 52.001, 10.0, 0f, "AB1").Write(bw, true);
                new S3UnicodeMarker(2, 52.0005, 10.0005, 0f, "Stein").Write(bw, true);
            }
            return file;
        }

        /// <summary>
        /// The fields that the program's ConvertAirStar2ISOXML hands over.
        /// </summary>
        internal static string[] Convert(string sourceFiles, string destDir, int readFlags)
        {
            // SrcFile may hold several paths joined by "|", as the error-list test does. ReadFlags
            // is passed as a decimal string.
            var parameters = new Parameters();
            parameters.SetValue("LogFile", Path.Combine(destDir, "log4net.log"));
            parameters.SetValue("SrcFile", sourceFiles);
            parameters.SetValue("DestDir", destDir);
            parameters.SetValue("ReadFlags", readFlags.ToString());
            // The packing is the same as in IsoToS3Tests.Convert: four settings into ten slots,
            // with results in fifteen slots.
            string[] fieldsIn = new string[10];
            parameters.CopyToArray(ref fieldsIn, ":");
            string[] fieldsOut = new string[15];
            new S3toISOConverter().DoConvert(fieldsIn, fieldsOut);
            return fieldsOut;
        }

        [Fact]
        public void RecordingBecomesTaskDataWithBoundaryGuidanceLineCommentAndTimeLog()
        {
            string dir = IsoToS3Tests.NewFolder();
            string outDir = Directory.CreateDirectory(Path.Combine(dir, "out")).FullName;
            // Read flags 0 keep every part of the recording.
            Convert(WriteS3File(dir), outDir, 0);

            var xtd = (IsoBusXml)XMLBasics.fromXMLFile(Path.Combine(outDir, "TASKDATA.XML"), typeof(IsoBusXml));
            Assert.Equal("Hof Ost", xtd.Farm.Single().FarmDesignator);
            var pfd = xtd.Partfield.Single();
            Assert.Equal("Acker Nord", pfd.PartfieldDesignator);
            var rings = pfd.Polygon.Single().Linestring;
            Assert.Equal(2, rings.Length);
            Assert.Equal(LSGA.PolygonExterior, rings[0].LinestringType);
            Assert.Equal(LSGA.PolygonInterior, rings[1].LinestringType);
            // Three ring markers give four points, because the first point is repeated to close
            // the ring.
            Assert.Equal(new[] { 52.0m, 52.0m, 52.001m, 52.0m }, rings[0].Point.Select(p => p.PointNorth));
            // The interior ring closes the same way: east 10.0002, 10.0004, 10.0004, then 10.0002
            // again.
            Assert.Equal(new[] { 10.0002m, 10.0004m, 10.0004m, 10.0002m }, rings[1].Point.Select(p => p.PointEast));
            Assert.Equal(LSGA.GuidancePath, pfd.Linestring.Single().LinestringType);
            Assert.Equal(52.001m, pfd.Linestring.Single().Point[1].PointNorth);
            var task = xtd.Task.Single();
            // The task is finished, has the "Stein" marker as its only comment and one time log
            // named TLG00001.
            Assert.Equal(TSKG.Finished, task.TaskStatus);
            Assert.Equal("Stein", task.CommentAllocation.Single().FreeCommentText);
            Assert.Equal("TLG00001", task.TimeLog.Single().Filename);

            // Records are read until Read2 returns false, and Done is called once reading ends.
            var reader = new TLGBinReader(Path.Combine(outDir, "TLG00001.bin"), TLGBinReader.TlgReaderFlags.trfRsFixedLength, PositionAttributes.paFull31);
            var positions = new List<TLGBinReader.TLG_Struct>();
            TLGBinReader.TLG_Struct tlg = default(TLGBinReader.TLG_Struct);
            while (reader.Read2(ref tlg))
                positions.Add(tlg);
            reader.Done();
            Assert.Equal(4, positions.Count);
            // Positions are stored as integers in units of 1e-7 degree. The fourth record, at 52.0
            // + 3 * 0.0001 = 52.0003, becomes 520003000, and 10.0 becomes 100000000.
            Assert.Equal(520003000, positions[3].nPositionNorth);
            Assert.Equal(100000000, positions[3].nPositionEast);
            // Time of day is in milliseconds. The fourth record is Start plus 3 s, which is
            // 08:00:03 or 28803000 ms.
            Assert.Equal(8u * 3600 * 1000 + 3000, positions[3].nTimeOfDay);
            // An XML file describing the time log is written next to the binary.
            Assert.True(File.Exists(Path.Combine(outDir, "TLG00001.xml")));
        }

        /// <summary>
        /// Each flag value leaves out one part: 4 the guidance line, 8 the boundary polygon, 16 the
        /// task together with its time log binary.
        /// </summary>
        [Theory]
        [InlineData(4)]
        [InlineData(8)]
        [InlineData(16)]
        public void ReadFlagsLeaveTheirPartOut(int readFlags)
        {
            string dir = IsoToS3Tests.NewFolder();
            string outDir = Directory.CreateDirectory(Path.Combine(dir, "out")).FullName;
            Convert(WriteS3File(dir), outDir, readFlags);

            var xtd = (IsoBusXml)XMLBasics.fromXMLFile(Path.Combine(outDir, "TASKDATA.XML"), typeof(IsoBusXml));
            var pfd = xtd.Partfield.Single();
            // Each assertion must hold both ways, so a flag has to drop its own part and nothing
            // else.
            Assert.Equal(readFlags == 4, pfd.Linestring == null);
            Assert.Equal(readFlags == 8, pfd.Polygon == null);
            Assert.Equal(readFlags == 16, xtd.Task == null);
            Assert.Equal(readFlags == 16, !File.Exists(Path.Combine(outDir, "TLG00001.bin")));
        }

        [Fact]
        public void MissingOrEmptySourceFileGoesToTheErrorListAndOneStillRecordingConverts()
        {
            string dir = IsoToS3Tests.NewFolder();
            string missing = Path.Combine(dir, "missing.s3");
            string empty = Path.Combine(dir, "empty.s3");
            File.WriteAllBytes(empty, new byte[0]);
            string source = WriteS3File(dir);
            string[] fieldsOut;
            // The guidance system may still hold the file open for writing.
            using (new FileStream(source, FileMode.Open, FileAccess.ReadWrite, FileShare.Read))
                fieldsOut = Convert(missing + "|" + empty + "|" + source, dir, 0);

            // The missing file and the empty file are listed in input order, joined by "|", in one
            // output field that starts with "ErrorFiles:". The third file is still converted into
            // the single task.
            Assert.Contains("ErrorFiles:" + missing + "|" + empty, fieldsOut);
            var xtd = (IsoBusXml)XMLBasics.fromXMLFile(Path.Combine(dir, "TASKDATA.XML"), typeof(IsoBusXml));
            Assert.Single(xtd.Task);
            Assert.Equal("Acker Nord", xtd.Partfield.Single().PartfieldDesignator);
        }

        /// <summary>
        /// A file with no positions: unnamed A-B markers take the job's date, a contour is made of
        /// a node, a compressed node, a segment record and an end node, and the boundary ring ends
        /// the file.
        /// </summary>
        [Fact]
        public void ContoursDatesAndARingAtTheEndOfTheFileBecomeGuidanceLinesAndBoundary()
        {
            string dir = IsoToS3Tests.NewFolder();
            string file = Path.Combine(dir, "job2.s3");
            using (var bw = new BinaryWriter(File.Create(file)))
            {
                // The header is written as one string here, giving the same bytes as WriteS3File.
                bw.Write(System.Text.Encoding.ASCII.GetBytes("AS3.61\0"));
                new S3OutbackFileStatistics("3.61").Write(bw);
                // The job info goes to a memory stream first so that its bytes can be patched
                // before they are written to the file.
                var jobInfo = new MemoryStream();
                new S3OutbackJobInfo(false, "Hof Ost", "Acker Nord", "Fritz", "Spritze", "Pflanzenschutz", "Weizen").Write(new BinaryWriter(jobInfo));
                byte[] record = jobInfo.ToArray();
                // The date is written as month/day/year at offset 24, so the checksum below has to
                // be recomputed after the patch.
                System.Text.Encoding.ASCII.GetBytes("05/13/2024").CopyTo(record, 24);   // DateLastUpdated
                record[3] = (byte)record.Where((b, i) => i != 3).Aggregate(0, (x, b) => x ^ b);
                bw.Write(record);
                // The A-B pair has empty labels. The test expects its designator to be built from
                // the job info's "Pflanzenschutz" and the patched date.
                new S3UnicodeMarker(5, 52.0, 10.0, 0f, "").Write(bw, true);
                new S3UnicodeMarker(6, 52.001, 10.0, 0f, "").Write(bw, true);
                // The contour consists of node 150 at (52.0, 10.0), compressed record 151 with
                // offsets 0.0001 north and 0.0002 east, a hand-built segment, and end node 152 at
                // (52.001, 10.001).
                new S3ABContourNode(1, 150, 52.0, 10.0, 0f, "Kontur").Write(bw, true, false);
                new S3ABContourCompressed(1, 151, 0.0001f, 0.0002f, 0).Write(bw);
                // Six header bytes plus two doubles, three floats and a ushort (30 bytes) make 36,
                // the value in byte 1. Byte 3 is the checksum placeholder.
                var segment = new List<byte> { 165, 36, 64, 0, 2, 1 };
                // The segment starts at (52.0003, 10.0003). The test expects it to give that point
                // and one 0.0001 degrees further north.
                segment.AddRange(BitConverter.GetBytes(52.0003));
                segment.AddRange(BitConverter.GetBytes(10.0003));
                segment.AddRange(BitConverter.GetBytes(0f));
                segment.AddRange(BitConverter.GetBytes(0.0001f));
                segment.AddRange(BitConverter.GetBytes(0f));
                segment.AddRange(BitConverter.GetBytes((ushort)20000));
                segment[3] = (byte)segment.Where((b, i) => i != 3).Aggregate(0, (x, b) => x ^ b);
                bw.Write(segment.ToArray());
                new S3ABContourNode(1, 152, 52.001, 10.001, 0f, "").Write(bw, true, false);
                // This four-marker ring is the last thing in the file, with no later record to end
                // it.
                new S3UnicodeMarker(130, 52.0, 10.0, 0f, "Feld").Write(bw, true);
                new S3UnicodeMarker(128, 52.0, 10.001, 0f, "").Write(bw, true);
                new S3UnicodeMarker(128, 52.001, 10.001, 0f, "").Write(bw, true);
                new S3UnicodeMarker(128, 52.001, 10.0, 0f, "").Write(bw, true);
            }
            var culture = System.Globalization.CultureInfo.CurrentCulture;
            // German culture makes the date come out as "13.05.2024". The finally block puts the
            // old culture back even if the conversion throws.
            System.Globalization.CultureInfo.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
            try
            {
                // Read flags 16 leave the task out; the file has no positions anyway.
                Convert(file, dir, 16);
            }
            finally
            {
                System.Globalization.CultureInfo.CurrentCulture = culture;
            }

            var pfd = ((IsoBusXml)XMLBasics.fromXMLFile(Path.Combine(dir, "TASKDATA.XML"), typeof(IsoBusXml))).Partfield.Single();
            Assert.Equal(2, pfd.Linestring.Length);
            Assert.Equal("Pflanzenschutz 13.05.2024", pfd.Linestring[0].LinestringDesignator);
            var contour = pfd.Linestring[1].Point;
            // The expected contour points are the node, then node plus offsets (52.0001, 10.0002),
            // then the segment's two points, then the end node. Values are rounded to six decimals
            // because the offsets are floats.
            Assert.Equal(new[] { 52.0, 52.0001, 52.0003, 52.0004, 52.001 }, contour.Select(p => Math.Round((double)p.PointNorth, 6)));
            Assert.Equal(new[] { 10.0, 10.0002, 10.0003, 10.0003, 10.001 }, contour.Select(p => Math.Round((double)p.PointEast, 6)));
            // Four ring markers give five points, with the first repeated to close the ring.
            Assert.Equal(new[] { 10.0m, 10.001m, 10.001m, 10.0m, 10.0m }, pfd.Polygon.Single().Linestring.Single().Point.Select(p => p.PointEast));
        }

        [Fact]
        public void JobInfoWritesAFieldIdSetAfterItWasBuilt()
        {
            string file = Path.Combine(IsoToS3Tests.NewFolder(), "job.s3");
            using (var bw = new BinaryWriter(File.Create(file)))
            {
                // Only the header and the job info are written, with no file statistics record.
                bw.Write(System.Text.Encoding.ASCII.GetBytes("AS3.61\0"));
                var jobInfo = new S3OutbackJobInfo(false, "Hof Ost", "Acker Nord", "Fritz", "Spritze", "Pflanzenschutz", "Weizen");
                // FieldID is changed after construction, and Write must still put the new value
                // into the bytes.
                jobInfo.FieldID = "Acker West";
                jobInfo.Write(bw);
            }
            Assert.Equal("Acker West", IsoToS3Tests.Read(file).Records.GetJobInfo().FieldID);
        }
    }
}
