using System;
using System.Collections.Generic;
using Mivivel.General;
using log4net;
using System.Reflection;

namespace Mivivel.JalreMex
{
    /// <summary>
    /// spezial liste für S3Marker Objekte.
    /// </summary>
    class S3MarkerList : List<S3Marker>
    {
        /// <summary>
        /// Searches and returns the first marker which type is "StartPointS3" ('A')
        /// </summary>
        /// <returns>first 'A'-Marker or null, if none was found.</returns>
        public S3Marker SearchAPoint()
        {
            // Find returns null when no marker matches. The same holds for the B and C searches
            // below.
            S3Marker A_MarkerFound = this.Find(delegate(S3Marker m)
            {
                return m.MarkerType == (System.Byte)MarkerTypeEnum.StartPointS3;
            });
            return A_MarkerFound;
        }

        /// <summary>
        /// Searches and returns the first marker which type is "EndPointS3" ('B')
        /// </summary>
        /// <returns>first 'B'-Marker or null, if none was found.</returns>
        public S3Marker SearchBPoint()
        {
            S3Marker B_MarkerFound = this.Find(delegate(S3Marker m)
            {
                return m.MarkerType == (System.Byte)MarkerTypeEnum.EndPointS3;
            });
            return B_MarkerFound;
        }

        /// <summary>
        /// Searches and returns the first marker which type is "ContinousTag1PointS3" ('C')
        /// </summary>
        /// <returns>first 'C'-Marker or null, if none was found.</returns>
        public S3Marker SearchCPoint()
        {
            S3Marker C_MarkerFound = this.Find(delegate(S3Marker m)
            {
                return
                    (m.MarkerType == (System.Byte)MarkerTypeEnum.ContinousTag1PointS3);
            });
            return C_MarkerFound;
        }

        /// <summary>
        /// returns the first marker which type is "EndPointS3" ('B')
        /// </summary>
        /// <param name="index">The marker to start with</param>
        /// <returns>
        /// type 'B' - Marker or null, if none was found (in the rest of the marker list)
        /// </returns>
        public S3Marker FindNextB(int index)
        {
            // The search includes index itself. If index is at or beyond Count, the result is
            // null.
            for (int i = index; i < this.Count; i++)
            {
                if (this[i].MarkerType == ((System.Byte)MarkerTypeEnum.EndPointS3))
                {
                    return this[i];
                }
            }
            return null;
        }

        /// <summary>
        /// returns the first "StartPolygonS3"- or "EndPolygonS3"-marker
        /// (because it is planned, that every polygon will be in one maschine file, only this end marker is of interest)
        /// </summary>
        /// <param name="index">index of marker to start to search with</param>
        /// <returns>marker record or null if none is found</returns>
        public S3Marker FindNextStartPolygon(int index)
        {
            for (int i = index; i < this.Count; i++)
            {
                if (this[i].MarkerType == ((System.Byte)MarkerTypeEnum.StartClosedPolygonS3) ||
                    this[i].MarkerType == ((System.Byte)MarkerTypeEnum.StartOpenPolygonS3))
                {
                    return this[i];
                }
            }
            return null;
        }

        private static ILog log = AcLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// Collects consecutive 'V' (ModelPolygonPoint) markers from startIndex until a start open
        /// or start closed polygon marker appears. Markers of other types are skipped.
        /// </summary>
        public List<S3Marker> GetFollowedPolygonVertex(int startIndex)
        {
            //IMPORTANT!!!! With every following pointRecord with marker 'V' must be a polygonRecord with marker
            // (5:StartOpen | 6:StartClosed) following ...
            
            if (Count < startIndex)
            {
                //this should be treaded as error ... 
                return null;
            }
            try
            {
                List<S3Marker> PointVertices = new List<S3Marker>();

                for(int i = startIndex; i<this.Count;i++)
                {
                    if (this[i].MarkerType == (System.Byte)MarkerTypeEnum.ModelPolygonPoint)
                    {
                        //it is a polygonvertex marker
                        PointVertices.Add(this[i]);
                        continue;
                    }
                    else
                    {
                        if (this[i].MarkerType == (System.Byte)MarkerTypeEnum.StartOpenPolygonS3 ||
                        this[i].MarkerType == (System.Byte)MarkerTypeEnum.StartClosedPolygonS3)
                        {
                            //this should be a "polygon" finish marker
                            return PointVertices;
                        }
                    }
                }
                //return null at invalid count of 'V'-markers
                return PointVertices.Count>0 ? PointVertices : null;
            }
            catch (Exception e)
            {
                log.Error("In: S3MarkerList/GetFollowedPolygonVertex :" + e.ToString());
                return null;
            }
        }

    }
}
