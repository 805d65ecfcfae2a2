/*
 * Declares the contract for S3 contour records, which expose a node type and contour ID and copy
 * their points into a target point or a point dictionary, plus the node-type codes.
 */
using static Mivivel.Iso.Xml.BasicComponents;
using System.Collections.Generic;

namespace Mivivel.JalreMex
{
	interface IS3ContourRecord
	{
        NodeTypeEnum NodeType
        {
            get;
        }
		byte ContourID
		{
			get;
		}

		bool AssignTo(PNT targetPoint, ref PNT pnt_LAST);

		int CopyPointsTo(Dictionary<int, PNT> dictionary, ref PNT pnt_LAST);
	}

    public enum NodeTypeEnum
    {
        X_A_StartingPoint = 0
        ,X_B_EndingPoint = 1
        ,X_ContinousPoint = 2

        ,A_StartingPointS3 = 150
        ,ContinousPointS3 =151
        ,B_EndingPointS3 = 152
    }

}
