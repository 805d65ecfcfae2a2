/*
 * Checks the conversion from ISOBUS task data (TASKDATA.XML) to a guidance-system template file.
 * WriteTaskData builds a small task set and serializes it into a folder made by NewFolder. Convert
 * packs the run settings into the string array that ISOtoS3Converter.DoConvert takes, and returns
 * the converter's output fields. Read loads the resulting template so the tests can check its job
 * info and markers. The other test classes reuse NewFolder, Point, WriteTaskData and Read.
 */
using System;
using System.IO;
using System.Linq;
using Mivivel.General.VB6Interface;
using Mivivel.Iso.Xml;
using Xunit;
using static Mivivel.Iso.Xml.BasicComponents;

namespace Mivivel.JalreMex.Tests
{
    public class IsoToS3Tests
    {
        /// <summary>
        /// Each call gives a new empty folder under the temp path, named by a GUID in "N" format,
        /// so one test's output never meets another's.
        /// </summary>
        public static string NewFolder()
        {
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        /// <summary>
        /// Coordinates come in as doubles and are stored as decimals in the point.
        /// </summary>
        public static PNT Point(double north, double east)
        {
            return new PNT { PointType = PNTA.other, PointNorth = (decimal)north, PointEast = (decimal)east };
        }

        /// <summary>
        /// A task on a field with one boundary ring and one A-B guidance line.
        /// </summary>
        public static string WriteTaskData(string dir, params PNT[] boundary)
        {
            var xtd = new IsoBusXml();
            // The header is filled in on the object before any content is added to it.
            Mivivel.Iso2.IsoLib2.WriteIsoHeader(ref xtd);
            xtd.Farm = new[] { new FRM { FarmId = "FRM1", FarmDesignator = "Hof Ost" } };
            xtd.CulturePractice = new[] { new CPC { CulturePracticeID = "CPC1", CulturePracticeDesignator = "Spritzen" } };
            // The boundary points are used exactly as passed. Leaving the params empty gives a
            // ring with no points, which is how the failure test makes a conversion break halfway.
            var ring = new LSG { LinestringType = LSGA.PolygonExterior, Point = boundary };
            // The A-B line runs north from (52.0, 10.0) to (52.001, 10.0). The first test expects
            // it back as two reference line markers of types 5 and 6.
            var abLine = new LSG { LinestringType = LSGA.GuidancePath, LinestringDesignator = "AB1", Point = new[] { Point(52.0, 10.0), Point(52.001, 10.0) } };
            // IDs tie the parts together. The partfield refers to farm FRM1, and the task refers
            // to FRM1, PFD1 and, through its OTP, practice CPC1. The first test expects these
            // designators back as the job info's farm, field and operation.
            xtd.Partfield = new[] { new PFD { PartfieldID = "PFD1", PartfieldDesignator = "Acker Süd", FarmIdRef = "FRM1",
                Polygon = new[] { new PLN { PolygonType = PLNA.Partfield, PolygonDesignator = "Grenze", Linestring = new[] { ring } } },
                Linestring = new[] { abLine } } };
            xtd.Task = new[] { new TSK { TaskID = "TSK1", TaskDesignator = "Auftrag", FarmIdRef = "FRM1", PartfieldIdRef = "PFD1", TaskStatus = TSKG.Initial,
                OperTechPractise = new[] { new OTP { CulturePracticeIdRef = "CPC1" } } } };
            string file = Path.Combine(dir, "TASKDATA.XML");
            // The set is written as TASKDATA.XML in the given folder, and that path is what
            // Convert takes.
            XMLBasics.toXMLFile(file, typeof(IsoBusXml), xtd);
            return file;
        }

        /// <summary>
        /// The fields that the program's ConvertISOXML2AirStar hands over.
        /// </summary>
        internal static string[] Convert(string taskData, string destDir, string namingAlgo = "2", float boundaryDistMax = 0f)
        {
            // Every setting is stored as a string. The two distances are formatted with two
            // decimals in the current culture, and a boundary distance of 0 leaves the ring as
            // given, as the last test shows.
            var parameters = new Parameters();
            parameters.SetValue("Taskdata", taskData);
            parameters.SetValue("DestDir", destDir);
            parameters.SetValue("CCWriteFieldNumber", "0");
            parameters.SetValue("DatasetName", "FIELDSOFT GPS-PILOT Konverter");
            parameters.SetValue("WriteFlags", "18");
            parameters.SetValue("ABContourDistMax_M", 0f.ToString("F2"));
            parameters.SetValue("BoundaryDistMax_M", boundaryDistMax.ToString("F2"));
            parameters.SetValue("NamingAlgo", namingAlgo);
            parameters.SetValue("AirStarVersion", "3.61");
            // Nine settings go into ten input slots with ":" between name and value. The converter
            // writes its results into fifteen slots, and the first test finds fieldsOut[0]
            // starting with "FileProtokoll:".
            string[] fieldsIn = new string[10];
            parameters.CopyToArray(ref fieldsIn, ":");
            string[] fieldsOut = new string[15];
            new ISOtoS3Converter().DoConvert(fieldsIn, fieldsOut);
            return fieldsOut;
        }

        /// <summary>
        /// Loads a template into an S3FileHandler; the S3ToIsoTests class uses this reader too.
        /// </summary>
        internal static S3FileHandler Read(string temFile)
        {
            var handler = new S3FileHandler();
            handler.ReadFromS3File(temFile, null, false);
            return handler;
        }

        [Fact]
        public void TaskBecomesTemplateWithJobInfoBoundaryAndGuidanceLine()
        {
            string dir = NewFolder();
            string outDir = Directory.CreateDirectory(Path.Combine(dir, "out")).FullName;
            string taskData = WriteTaskData(dir, Point(52.0, 10.0), Point(52.0, 10.001), Point(52.001, 10.001), Point(52.0, 10.0));

            string[] fieldsOut = Convert(taskData, outDir);

            // The expected name joins "Spritze" and the field designator "Acker Süd" with
            // underscores, with ü written as u.
            string tem = Path.Combine(outDir, "Spritze_Acker_Sud.tem");
            // If the template is missing, the failure message lists the files that were written.
            Assert.True(File.Exists(tem), string.Join(",", Directory.GetFiles(outDir)));
            Assert.StartsWith("FileProtokoll:", fieldsOut[0]);
            var s3 = Read(tem);
            Assert.Equal("3.61", s3.Version);
            var jobInfo = s3.Records.GetJobInfo();
            Assert.Equal("Hof Ost", jobInfo.FarmID);
            Assert.Equal("Acker Süd", jobInfo.FieldID);
            Assert.Equal("Spritzen", jobInfo.Operation);
            // There is one marker per ring point: the first has type 130 and the rest 128. The
            // first marker carries the polygon designator as its label.
            Assert.Equal(new byte[] { 130, 128, 128, 128 }, s3.FieldBoundaryMarker.Select(m => m.MarkerType).ToArray());
            Assert.Equal("Grenze", s3.FieldBoundaryMarker[0].LabelString);
            Assert.Equal(new byte[] { 5, 6 }, s3.ReferenceLineMarker.Select(m => m.MarkerType).ToArray());
            // The latitude is compared to six decimal places.
            Assert.Equal(52.001, s3.ReferenceLineMarker[1].Latitude, 6);
        }

        [Fact]
        public void BoundaryAfterAnotherPolygonAndCodedCommentsAreWritten()
        {
            string dir = NewFolder();
            string taskData = WriteTaskData(dir, Point(52.0, 10.0), Point(52.0, 10.001), Point(52.001, 10.001), Point(52.0, 10.0));
            var xtd = (IsoBusXml)XMLBasics.fromXMLFile(taskData, typeof(IsoBusXml));
            var pond = new LSG { LinestringType = LSGA.PolygonExterior, Point = new[] { Point(52.0002, 10.0002), Point(52.0002, 10.0004), Point(52.0004, 10.0004) } };
            // The water surface polygon comes first. The boundary markers still match the first
            // test's, so only the partfield polygon becomes the boundary.
            xtd.Partfield[0].Polygon = new[] { new PLN { PolygonType = PLNA.WaterSurface, Linestring = new[] { pond } }, xtd.Partfield[0].Polygon[0] };
            var stamp = new[] { new ASP { Start = "2024-05-06T08:00:00", Type = 4, Position = new[] { new PTN { PositionNorth = 52.0005m, PositionEast = 10.0005m } } } };
            // Two comments share one stamp. Only the one with a coded command reference is
            // expected back, as the single other marker, labelled "Stein".
            xtd.Task[0].CommentAllocation = new[] { new CAN { FreeCommentText = "Notiz", AllocationStamp = stamp }, new CAN { CodedCommandIdRef = "CCT2", FreeCommentText = "Stein", AllocationStamp = stamp } };
            XMLBasics.toXMLFile(taskData, typeof(IsoBusXml), xtd);
            string outDir = Directory.CreateDirectory(Path.Combine(dir, "out")).FullName;

            Convert(taskData, outDir);

            var s3 = Read(Path.Combine(outDir, "Spritze_Acker_Sud.tem"));
            Assert.Equal(new byte[] { 130, 128, 128, 128 }, s3.FieldBoundaryMarker.Select(m => m.MarkerType).ToArray());
            Assert.Equal("Stein", s3.OtherMarker.Single().LabelString);
        }

        [Fact]
        public void TemplateThatFailsHalfwayIsRemovedAndNotReported()
        {
            string dir = NewFolder();
            string taskData = WriteTaskData(dir);   // a boundary ring without points

            // Output goes to the folder that holds TASKDATA.XML, so any .tem file found there
            // would come from this run.
            string[] fieldsOut = Convert(taskData, dir);

            Assert.Empty(Directory.GetFiles(dir, "*.tem"));
            // Nothing follows the protocol field's name, so the removed template is not reported.
            Assert.Equal("FileProtokoll:", fieldsOut[0]);
        }

        [Fact]
        public void ExistingTemplateNameGetsANumberAndDateNamingIsTheFallback()
        {
            string dir = NewFolder();
            string taskData = WriteTaskData(dir, Point(52.0, 10.0), Point(52.0, 10.001), Point(52.001, 10.001));
            // An empty file takes the name the template would get.
            File.WriteAllText(Path.Combine(dir, "Spritze_Acker_Sud.tem"), "");

            Convert(taskData, dir);
            // The converter adds "_2" to the name instead of overwriting the existing file.
            Assert.True(File.Exists(Path.Combine(dir, "Spritze_Acker_Sud_2.tem")));

            string dateDir = NewFolder();
            // A fresh folder guarantees that the single .tem file found comes from this run. With
            // naming algorithm "1", its name is not built from the field designator.
            Convert(taskData, dateDir, namingAlgo: "1");
            string name = Path.GetFileName(Directory.GetFiles(dateDir, "*.tem").Single());
            Assert.DoesNotContain("Acker", name);
        }

        [Fact]
        public void BoundaryIsDensifiedToTheMaximumDistance()
        {
            // Neighbours 0.0005 degrees apart along a meridian: about 55.6 m.
            var ring = new[] { Point(52.0, 10.0), Point(52.0005, 10.0), Point(52.001, 10.0), Point(52.0, 10.0) };
            string dir = NewFolder();
            string taskData = WriteTaskData(dir, ring);

            string denseDir = NewFolder();
            Convert(taskData, denseDir, boundaryDistMax: 20f);
            var dense = Read(Directory.GetFiles(denseDir, "*.tem").Single()).FieldBoundaryMarker;
            // 55.6 m / 20 m gives 2 new points per gap, 111 m / 20 m gives 5 on the way back.
            Assert.Equal(4 + 2 + 2 + 5, dense.Count);
            // All points lie on one meridian, so each step is the latitude difference times about
            // 111250 m per degree. 55.6 m split into 3 steps and 111.2 m split into 6 both give
            // about 18.5 m, inside the asserted 18 to 19 m.
            double[] steps = dense.Zip(dense.Skip(1), (a, b) => Math.Abs(b.Latitude - a.Latitude) * 111250).ToArray();
            Assert.All(steps, step => Assert.InRange(step, 18.0, 19.0));

            string plainDir = NewFolder();
            Convert(taskData, plainDir, boundaryDistMax: 0f);
            // With a maximum of 0, the four ring points are written unchanged.
            Assert.Equal(4, Read(Directory.GetFiles(plainDir, "*.tem").Single()).FieldBoundaryMarker.Count);
        }
    }
}
