/*
 * Converts S3 records into ISO partfield elements. CreatePartfield finds or creates the PFD for a
 * job's field and links it to the task. The boundary, AB-line and AB-contour writers then add
 * polygons and guidance linestrings to that PFD. GetISOFieldBoundary turns each start marker and
 * the vertices after it into a closed LSG ring, and WriteFieldBoundaryToISO groups those rings
 * into PLN polygons, so the ring list must be built first. Each of the five worker methods catches
 * exceptions and logs them. Four of them return what they had so far, and the contour writer
 * returns -10.
 */
using Mivivel.Iso;
using static Mivivel.Iso.Xml.BasicComponents;
using Mivivel.JalreMex;
using log4net;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace Mivivel.JalreMex
{
    
    internal class S3PartfieldService
    {
        static ILog log = Mivivel.General.AcLogManager.GetLogger(typeof(S3PartfieldService));

        /// <summary>
        /// Prefix of generated partfield IDs. CreatePartfield appends the caller's id, so id 3
        /// gives "PFD3". Nothing here checks that the resulting ID is not already in use.
        /// </summary>
        private const string PARTFIELDID = "PFD";
        #region Constructor 

        public S3PartfieldService()
        {
        }

        #endregion

        #region Methoden

        /// <summary>
        /// Returns the PFD in partfields that matches the job's field, creating and appending one
        /// when none matches. It then copies the task's FarmIdRef onto it and points the task's
        /// PartfieldIdRef at its ID. A null list is replaced by a new one, which the caller
        /// receives through ref. On an exception it logs and returns whatever pfd held at that
        /// point, which can be null.
        /// </summary>
        public PFD CreatePartfield(S3OutbackJobInfo jobInfo, ref TSK tmpTsk, int id, ref List<PFD> partfields)
        {
            PFD pfd = null;
            
            try
            {
                if (partfields == null)
                {
                    partfields = new List<PFD>();
                }

                string fieldCode = string.Empty;
                string fieldName = string.Empty;

                // A FieldID that starts with digits, a hyphen and a digit is split into a name and
                // a number and matched on the code. Any other non-blank FieldID is matched on the
                // designator.
                if (HasFieldNumber(jobInfo.FieldID))
                {
                    Mivivel.Iso.IsoLib.GetSplitFieldNameAndNumber(jobInfo.FieldID, ref fieldName, ref fieldCode);
                    // The input code is cut to the stored element's code length, the same length
                    // used when a new PFD's code is set, so an over-long code still finds its
                    // partfield.
                    pfd = partfields.Find(x => (x.PartfieldCode == Mivivel.Iso.IsoLib.TrimToIsoStringLength(fieldCode.Trim(), x.PartfieldCodeLength)));

                }
                else
                {
                    string s = jobInfo.FieldID.Trim();
                    // A blank FieldID skips the lookup, so each such call adds another PFD instead
                    // of reusing an earlier one.
                    if (s != string.Empty)
                    {
                        pfd = partfields.Find(x => (x.PartfieldDesignator == Mivivel.Iso.IsoLib.TrimToIsoStringLength(jobInfo.FieldID.Trim(), x.PartfieldCodeLength)));
                    }
                }

                if (pfd == null)
                {

                    pfd = new PFD();

                    pfd.PartfieldID = PARTFIELDID+id;

                    // This is the same test as above, so fieldName and fieldCode hold the split
                    // values here. A FieldID without a number leaves PartfieldCode unset.
                    if (HasFieldNumber(jobInfo.FieldID))
                    {
                        pfd.PartfieldDesignator = Mivivel.Iso.IsoLib.TrimToIsoStringLength(fieldName.Trim(), pfd.PartfieldDesignatorLength);
                        pfd.PartfieldCode = Mivivel.Iso.IsoLib.TrimToIsoStringLength(fieldCode.Trim(), pfd.PartfieldCodeLength);
                    }
                    else
                    {
                        pfd.PartfieldDesignator = Mivivel.Iso.IsoLib.TrimToIsoStringLength(jobInfo.FieldID.Trim(), pfd.PartfieldDesignatorLength);
                    }

                    partfields.Add(pfd);
                }

                // Runs for found and new partfields alike, so a reused PFD takes the FarmIdRef of
                // the latest task passed in.
                pfd.FarmIdRef = tmpTsk.FarmIdRef;

                tmpTsk.PartfieldIdRef = pfd.PartfieldID;

                return pfd;
            }
            catch (Exception ex)
            {
                log.Error("In: S3PartfieldService/CreatePartfield :" + ex.ToString());
                return pfd;
            }
        }

        /// <summary>
        /// Appends one LSG ring per start-marker polygon to fieldLineStrings, creating the list if
        /// null. It starts at startPolygonMarkerIndex and recurses to each following start marker.
        /// Index 0 means search for the first start marker. Any other index is taken directly as
        /// the start marker without checking its type. Recursion depth grows with the number of
        /// polygons.
        /// </summary>
        public void GetISOFieldBoundary(S3MarkerList fieldBoundaryRecords, int startPolygonMarkerIndex,
            ref List<LSG> fieldLineStrings)
        {
            try {
                if (fieldLineStrings == null)
                {
                    fieldLineStrings = new List<LSG>();
                }

                List<PNT> boundaryPnts = null;

                //alleknotenpankten, können auch die des nächsten polygons sein,
                //können nicht verwendet werden
                List<S3Marker> transformPoints = new List<S3Marker>();
                //nur dies knoten des aktuellen polygons, bestehend aus vorgänegr-nachfolger-konstruktion
                List<S3Marker> followedStraightLinePoints = new List<S3Marker>();

                //den startmarker aus der liste holen
                S3Marker startMarker = null;
                if (startPolygonMarkerIndex == 0)
                {
                    startMarker = fieldBoundaryRecords.FindNextStartPolygon(startPolygonMarkerIndex);
                }
                else
                {
                    startMarker = fieldBoundaryRecords[startPolygonMarkerIndex];
                }

                if (startMarker == null)
                {
                    return;
                }


                //sammle alle knoten des aktuellen polygons
                //zwei punkte hintereinander haben den gleichen index + (offset+1)

                //den index des nächsten durchaus notwndig für eventuelle rekursion
                startPolygonMarkerIndex = fieldBoundaryRecords.IndexOf(startMarker) + 1;

                // Vertices are read from the record after the start marker. When this returns null
                // no ring is built, but the search for the next polygon below still runs.
                List<S3Marker> tmpPoints = fieldBoundaryRecords.GetFollowedPolygonVertex(startPolygonMarkerIndex);
                
                //das erste Marker (startmarker) an den Anfang der liste hinzufügen
                //und die folgemarker an den anfang einsortieren
                if (tmpPoints != null)
                {
                    followedStraightLinePoints.Add(startMarker);
                    followedStraightLinePoints.AddRange(tmpPoints);

                    boundaryPnts = new List<PNT>();

                    foreach (S3Marker marker in followedStraightLinePoints)
                    {
                        PNT pnt = new PNT();
                        // Longitude maps to east and latitude to north. Altitude is scaled by 1000
                        // and rounded by Convert.ToInt32 to the nearest integer, ties to even, so
                        // 12.3456 gives 12346.
                        pnt.PointEast = Convert.ToDecimal(marker.Longitude);
                        pnt.PointNorth = Convert.ToDecimal(marker.Latitude);
                        pnt.PointUp = Convert.ToInt32(marker.Altitude * 1000);
                        pnt.PointType = PNTA.other;

                        boundaryPnts.Add(pnt);

                    }

                    // Fewer than three vertices cannot enclose an area, so such polygons are
                    // dropped without a log entry.
                    if (boundaryPnts != null && boundaryPnts.Count > 2)
                    {
                        LSG fieldLineString = new LSG();

                        // Marker type 130 starts an outer boundary (inclusion polygon) and only
                        // outer boundaries take over the marker label. Every other start type is
                        // treated as an inner ring (exclusion polygon).
                        if (startMarker.MarkerType == (byte)MarkerTypeEnum.StartClosedPolygonS3)
                        {
                            fieldLineString.LinestringDesignator = startMarker.LabelString;
                            fieldLineString.LinestringType = LSGA.PolygonExterior;
                        }
                        else
                        {
                            fieldLineString.LinestringType = LSGA.PolygonInterior;
                        }
                        // Closes the ring by repeating the first point, the same PNT object, when
                        // the last point differs in east or north. Altitude is not compared. A,B,C
                        // becomes A,B,C,A, while A,B,C,A stays as it is.
                        if (boundaryPnts[0].PointEast != boundaryPnts.Last().PointEast ||
                                boundaryPnts[0].PointNorth != boundaryPnts.Last().PointNorth)
                        {

                            boundaryPnts.Add(boundaryPnts[0]);
                        }

                        fieldLineString.Point = boundaryPnts.ToArray();
                        fieldLineStrings.Add(fieldLineString);
                    }
                }

                //suche die nächsten einträge des polygons => index des nächsten polygon-start-markers

                startMarker = fieldBoundaryRecords.FindNextStartPolygon(startPolygonMarkerIndex);

                if (startMarker != null)
                {
                    // Every recursive call appends to the same list through ref. A failure deep in
                    // the chain is logged by that call, and the rings added before it remain.
                    GetISOFieldBoundary(fieldBoundaryRecords, fieldBoundaryRecords.IndexOf(startMarker), ref fieldLineStrings);
                }

            }
            catch (Exception ex)
            {
                log.Error("In: S3PartfieldService/GetISOFieldBoundary :" + ex.ToString());
            }
        }

        /// <summary>
        /// Returns the number of polygons built. The polygons are attached to pfd only after the
        /// loop. A failure inside the loop, such as an unparsable date in Convert.ToDateTime,
        /// therefore returns the partial count while leaving pfd.Polygon unchanged.
        /// </summary>
        public int WriteFieldBoundaryToISO(PFD pfd, List<LSG> boundaryLinestrings, S3OutbackJobInfo jobInfo)
        {
            int foundPolyCount = 0;
            try
            {

                // Each outer boundary opens a new group and the inner rings after it join that
                // group. Linestrings in front of the first outer one go into a group that is never
                // added, so they are lost. For example E,I,I,E,I gives two polygons of 3 and 2
                // linestrings.
                List<List<LSG>> lsgGroups = new List<List<LSG>>();
                List<LSG> currentGroup = new List<LSG>();
                for (int linestringIndex = 0; linestringIndex < boundaryLinestrings.Count; linestringIndex++)
                {
                    if (boundaryLinestrings[linestringIndex].LinestringType == LSGA.PolygonExterior)
                    {
                        currentGroup = new List<LSG>();
                        lsgGroups.Add(currentGroup);
                        currentGroup.Add(boundaryLinestrings[linestringIndex]);
                    }
                    else
                    {
                        currentGroup.Add(boundaryLinestrings[linestringIndex]);
                    }
                }

                // Sized by the number of exterior rings, so foundPolyCount ends equal to
                // lsgGroups.Count when nothing throws.
                PLN[] foundPolygons = new PLN[lsgGroups.Count];
                foreach (List<LSG> lsgGroup in lsgGroups)
                {

                    foundPolygons[foundPolyCount] = new PLN();
                    foundPolygons[foundPolyCount].PolygonType = PLNA.Partfield;
                    foundPolygons[foundPolyCount].Linestring = new LSG[lsgGroup.Count];
                    int linestringIndex2 = 0;
                    foreach (LSG lsg in lsgGroup)
                    {
                        if (lsg.LinestringType == LSGA.PolygonExterior)
                        {
                            // The polygon name is the operation plus the outer boundary's label.
                            // Without a label it uses the short date of DateLastUpdated, or else
                            // DateStarted, both parsed with the invariant culture. With neither
                            // date the polygon keeps no designator.
                            if (lsg.LinestringDesignator == string.Empty)
                            {
                                // The job dates are the same for every unnamed outer ring, so
                                // several unnamed polygons in one call share one name.
                                if (jobInfo.DateLastUpdated != string.Empty)
                                {
                                        foundPolygons[foundPolyCount].PolygonDesignator = jobInfo.Operation + " " +
                                         string.Format("{0:d}", Convert.ToDateTime(jobInfo.DateLastUpdated,
                                         System.Globalization.CultureInfo.InvariantCulture));

                                }
                                else if (jobInfo.DateStarted != string.Empty)
                                {
                                        foundPolygons[foundPolyCount].PolygonDesignator = jobInfo.Operation + " " +
                                        string.Format("{0:d}", Convert.ToDateTime(jobInfo.DateStarted,
                                        System.Globalization.CultureInfo.InvariantCulture));
                                }
                            }
                            else
                            {

                                // A null designator also lands here. It concatenates as empty,
                                // giving the operation followed by a trailing space.
                                foundPolygons[foundPolyCount].PolygonDesignator = jobInfo.Operation + " " + lsg.LinestringDesignator;
                            }
                        }

                        foundPolygons[foundPolyCount].Linestring[linestringIndex2] = lsg;
                        linestringIndex2++;
                    }

                    foundPolyCount++;
                }

                //wurden knoten hinzugefügt
                if (pfd.Polygon == null)
                {
                    // With no earlier polygons the new array is stored as it is, even when empty,
                    // so pfd.Polygon becomes a zero-length array instead of staying null.
                    pfd.Polygon = foundPolygons;
                }
                else
                {
                    // Existing polygons keep their places and the new ones go to the end. With 2
                    // existing and 3 new, the array grows to 5 and the new polygons fill indices 2
                    // to 4.
                    Array.Resize<PLN>(ref pfd.Polygon, pfd.Polygon.Count() + foundPolygons.Count());

                    // copy into our array from the appropriate starting point
                    Array.Copy(foundPolygons, 0,
                        pfd.Polygon, pfd.Polygon.Count() - foundPolygons.Count(), foundPolygons.Count());
                }

                return foundPolyCount;
            }
            catch (Exception ex)
            {
                log.Error("In: S3PartfieldService/WriteFieldBoundaryToISO :" + ex.ToString());
                return foundPolyCount;
            }
        }

        /// <summary>
        /// Turns start and end point markers into two-point guidance LSGs, appends them to
        /// pfd.Linestring and returns how many were made. Empty marker labels are filled in place
        /// with the job date, so the caller's marker objects are changed.
        /// </summary>
        public int WriteABLinesToISO(PFD pfd, S3MarkerList referenceLineRecords, S3OutbackJobInfo jobInfo)
        {
            List<LSG> abLinestrings = new List<LSG>();
            try
            {
                Dictionary<byte, PNT> startEndDict = null;
                List<Dictionary<byte, PNT>> startEndDictList = new List<Dictionary<byte, PNT>>();

                //wir erstelle für jede starts-von-bis-geschichte eine einzelne linie
                foreach (S3Marker marker in referenceLineRecords)
                {
                    PNT point = new PNT();
                    point.PointEast = Convert.ToDecimal(marker.Longitude);
                    point.PointNorth = Convert.ToDecimal(marker.Latitude);
                    // An empty label takes the short date of DateLastUpdated, or else DateStarted.
                    // With neither date it stays empty.
                    if (marker.LabelString == string.Empty)
                    {
                        if (jobInfo.DateLastUpdated != string.Empty)
                        {
                            // As in the boundary code, these dates are parsed with the invariant
                            // culture.
                            marker.LabelString = string.Format("{0:d}", Convert.ToDateTime(jobInfo.DateLastUpdated, System.Globalization.CultureInfo.InvariantCulture));
                        }
                        else if (jobInfo.DateStarted != string.Empty)
                        {
                            marker.LabelString = string.Format("{0:d}", Convert.ToDateTime(jobInfo.DateStarted, System.Globalization.CultureInfo.InvariantCulture));
                        }
                    }
                    else
                    {
                        point.PointDesignator = marker.LabelString;
                    }

                    point.PointUp = Convert.ToInt32(marker.Altitude * 1000);

                    // This overwrites the designator set above. Every point therefore gets its
                    // label, possibly date-filled, cut to the ISO length.
                    point.PointDesignator = Mivivel.Iso.IsoLib.TrimToIsoStringLength(marker.LabelString,
                        point.PointDesignatorLength);
                    point.PointType = PNTA.other;

                    // A new start marker throws away a start that has no end yet. A further end
                    // after a pair overwrites the end of that pair, whose line is listed once.
                    // Ends with no start before them are ignored.
                    if (marker.MarkerType == (byte)MarkerTypeEnum.StartPointS3)
                    {
                        // For markers S1,E1,E2,S2,E3 this yields the lines S1-E2 and S2-E3. For
                        // S1,S2,E1 it yields only S2-E1.
                        startEndDict = new Dictionary<byte, PNT>();
                        startEndDict.Add((byte)MarkerTypeEnum.StartPointS3, point);
                    }
                    else if (marker.MarkerType == (byte)MarkerTypeEnum.EndPointS3)
                    {
                        if (startEndDict != null)
                        {
                            startEndDict.TryGetValue((byte)MarkerTypeEnum.EndPointS3, out PNT tmpEndPoint);
                            if (tmpEndPoint != null)
                            {
                                startEndDict.Remove((byte)MarkerTypeEnum.EndPointS3);
                            }
                            else
                            {
                                startEndDictList.Add(startEndDict);
                            }

                            startEndDict.Add((byte)MarkerTypeEnum.EndPointS3, point);
                        }
                    }
                    else
                    {
                        // Other marker types are skipped, but an empty label on them has already
                        // been filled with the date above.
                        log.Info(marker.MarkerType + " wird noch nicht berücksichtigt");
                    }
                }


                //erstelle an dieser stelle die Linestrings
                foreach (Dictionary<byte, PNT> dict in startEndDictList)
                {
                    LSG lsg = new LSG();
                    lsg.Point = new PNT[2];
                    lsg.Point[0] = dict[(byte)MarkerTypeEnum.StartPointS3];
                    lsg.Point[1] = dict[(byte)MarkerTypeEnum.EndPointS3];
                    lsg.LinestringType = LSGA.GuidancePath;

                    // A start label with at least two letters is used alone. Otherwise the
                    // operation is put in front, so "A1" becomes the operation plus " A1", while
                    // "AB" stays "AB".
                    if(IsGoodDesignator(lsg.Point[0].PointDesignator))
                    {
            lsg.LinestringDesignator = lsg.Point[0].PointDesignator;
                    }
                    else
                    {
                        lsg.LinestringDesignator = jobInfo.Operation + " " + lsg.Point[0].PointDesignator;
                    }

                    // Removes the trailing space left when the start designator is empty or null.
                    lsg.LinestringDesignator = lsg.LinestringDesignator.Trim();
                    abLinestrings.Add(lsg);
                }

                // Appends in the same way as the polygons in WriteFieldBoundaryToISO. With no
                // earlier linestrings, even an empty result becomes a zero-length array.
                if (pfd.Linestring == null)
                {
                    pfd.Linestring = abLinestrings.ToArray();
                }
                else
                {
                    Array.Resize<LSG>(ref pfd.Linestring, pfd.Linestring.Count() + abLinestrings.Count());

                    // copy into our array from the appropriate starting point
                    Array.Copy(abLinestrings.ToArray(), 0,
                        pfd.Linestring, pfd.Linestring.Count() - abLinestrings.Count(), abLinestrings.Count);
                }

                // Counts only the lines built in this call. An exception in the marker loop
                // returns 0, because abLinestrings is filled only after that loop.
                return abLinestrings.Count;
            }
            catch (Exception ex)
            {
                log.Error("In: S3PartfieldService/WriteABLinesToISO :" + ex.ToString());
                return abLinestrings.Count;
            }
        }

        /// <summary>
        /// Builds one guidance LSG per ContourID from the contour records and merges them into
        /// pfd.Linestring. Returns the number of distinct contours, or -10 after a logged
        /// exception, a value no real count can take.
        /// </summary>
        public int WriteABContoursToISO(PFD pfd, S3ContourRecordList abContourRecords, S3OutbackJobInfo jobInfo)
        {
            try
            {
                LsgExtender ext = null;
                Dictionary<int, LsgExtender> extenders = new Dictionary<int, LsgExtender>();

                // Passed by ref to every CopyPointsTo and AssignTo call, so whatever one call
                // leaves in it is seen by the next, including calls for another contour. Record
                // order therefore matters.
                PNT newEdgePoint = null;

                foreach (S3Record recm in abContourRecords)
                {
                    // A record that does not implement IS3ContourRecord throws
                    // InvalidCastException here, which ends the method with -10.
                    IS3ContourRecord rec = (IS3ContourRecord)recm;

                    // The first record of a ContourID creates the LSG and its extender. Later
                    // records with that ID only add or update points.
                    if (extenders.TryGetValue((int)rec.ContourID, out ext) == false)
                    {
                        LSG lsg = new LSG();
                        lsg.LinestringType = LSGA.GuidancePath;
                        if (recm is S3ABContourNode)
                        {
                            S3ABContourNode nd = (S3ABContourNode)recm;
                            lsg.LinestringDesignator = nd.NoteString.Trim();

                        }
                        // Without a note the name is the operation plus the short DateLastUpdated.
                        // Unlike the boundary and AB-line code, DateStarted is not used as a
                        // fallback.
                        if (lsg.LinestringDesignator.Length <= 0)
                        {
                            String tmpLnStr = jobInfo.Operation;

                            if (jobInfo.DateLastUpdated.Length > 0)
                            {
                                tmpLnStr = tmpLnStr + " " +
                                        string.Format("{0:d}", Convert.ToDateTime(jobInfo.DateLastUpdated, System.Globalization.CultureInfo.InvariantCulture));

                            }
                            lsg.LinestringDesignator = tmpLnStr.Trim();
                        }

                        //wenn die Länge des designators zu Lange ist wird einfach auf die maximale Länge gekürzt
                        if (lsg.LinestringDesignator.Length > lsg.LinestringDesignatorLength)
                        {
                            lsg.LinestringDesignator = lsg.LinestringDesignator.Substring(0, lsg.LinestringDesignatorLength);
                        }
                        ext = new LsgExtender(lsg);

                        //alle punkte zu den einzelnen punkten hinzufügen
                        rec.CopyPointsTo(ext.PointsDictionary, ref newEdgePoint);

                        extenders.Add((int)rec.ContourID, ext);
                    }
                    else
                    {    //bestehende pfad5e in bestehende pfade einfügen

                        switch (rec.NodeType)
                        {
                            case NodeTypeEnum.A_StartingPointS3:

                                // A second starting point for the same contour updates the stored
                                // start PNT in place instead of adding another.
                                if (ext.PointsDictionary.TryGetValue((int)NodeTypeEnum.A_StartingPointS3, out PNT abStart) == true)
                                {

                                    rec.AssignTo(abStart, ref newEdgePoint);


                                }
                                else
                                {
                                    rec.CopyPointsTo(ext.PointsDictionary, ref newEdgePoint);


                                }

                                break;
                            default:
                                rec.CopyPointsTo(ext.PointsDictionary, ref newEdgePoint);

                                break;
                        }
                    }
                }

                Dictionary<int, LSG> dict = null;

                if (pfd.Linestring != null)
                {
                    // Existing linestrings are keyed by LsgExtender.GetHashCode2. If two of them
                    // share a key, ToDictionary throws ArgumentException, which returns -10 with
                    // pfd.Linestring unchanged.
                    dict = pfd.Linestring.ToDictionary(LsgExtender.GetHashCode2);
                }
                else
                {
                    dict = new Dictionary<int, LSG>();
                }

                foreach (KeyValuePair<int, LsgExtender> kvp in extenders)
                {
                    LsgExtender lsgex = kvp.Value;
                    lsgex.CopyPoints2Original();

                    int hashCode2 = lsgex.GetHashCode2();
                    // A contour replaces whichever existing linestring has the same key, whether
                    // an AB line or an earlier contour.
                    if (dict.ContainsKey(hashCode2))
                    {
                        dict.Remove(hashCode2);
                    }
                    dict.Add(hashCode2, lsgex.OriginalLsg);
                }

                // pfd.Linestring is rebuilt as a new array in the dictionary's enumeration order.
                // When the dictionary is empty it is set back to null.
                if (dict.Count == 0)
                {
                    pfd.Linestring = null;
                }
                else
                {
                    pfd.Linestring = dict.Values.ToArray();
                }


                return extenders.Count;
            }
            catch (Exception ex)
            {
                log.Error("In: S3PartfieldService/WriteABContoursToISO :" + ex.ToString());
                return -10;
            }
        }

        /// <summary>
        /// True when the string begins with 1 to 7 digits, a hyphen and at least one digit. Nothing
        /// after that is checked. "1234-5 North" and "12-34" match, while "12345678-1" and "A12-3"
        /// do not.
        /// </summary>
        private bool HasFieldNumber(string inputString)
        {
            string regexFieldNumber2Digits = @"^([0-9]{1,7})-([0-9]{2})";
            string regexFieldNumber1Digit = @"^([0-9]{1,7})-([0-9]{1})";
            Regex regex2Digits = new Regex(regexFieldNumber2Digits);
            Regex regex1Digit = new Regex(regexFieldNumber1Digit);
            
            if (regex2Digits.IsMatch(inputString) || regex1Digit.IsMatch(inputString))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Returns true as soon as a second character passes char.IsLetter, in any position and any
        /// script, as in "R2D2". Returns false for null, empty, "A1" or a string of digits and
        /// punctuation.
        /// </summary>
        private bool IsGoodDesignator(string designator)
        {
            if (string.IsNullOrEmpty(designator))
            {
                return false;
            }
            else
            {
                int letterCount = 0;
                foreach (char c in designator.ToCharArray())
                {
                    if (char.IsLetter(c))
                    {
                        letterCount += 1;
                        if (letterCount >= 2)
                        {
                            return true;
                        }
                    }
                }
                return false;
            }
        }



        #endregion
    }
}
