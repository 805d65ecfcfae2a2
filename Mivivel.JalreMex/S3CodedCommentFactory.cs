/*
 * Maps a marker type byte to a point-scoped ISO coded comment and returns null for three marker
 * types. Every other type gets the id 'CCT' plus its number, for example 'CCT7', and a name
 * trimmed to the designator length.
 */
using Mivivel.Iso;
using static Mivivel.Iso.Xml.BasicComponents;

namespace Mivivel.JalreMex
{
	class S3CodedCommentFactory
	{
		public S3CodedCommentFactory()
		{
		}

		public CCT CreateCodedComment(byte type)
		{
			CCT cc = new CCT();
			cc.CodedCommentScope = CCTS.point;

			switch (type)
			{
				case S3Marker.FLAG_MARKER_TYPE_CALCULATE_ME_LINE_FOLLOW_MARKER:
				case S3Marker.FLAG_MARKER_TYPE_SET_ME_TO_MANUAL:
				case S3Marker.FLAG_MARKER_TYPE_REQUEST_AUTO_MODE:
					return null;
				default:
					cc.CodedCommentId = "CCT" + type;
					cc.CodedCommentDesignator = IsoLib.TrimToIsoStringLength(S3Service.MarkerTypeName(type), cc.CodedCommentDesignatorLength);
					return cc;
			}
		}
	}
}
