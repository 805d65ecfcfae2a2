/*
 * Applied rates record with the same layout and parsing as target application rates: a channel
 * count, then five bytes per channel.
 */
using System.IO;

namespace Mivivel.JalreMex
{
    class S3AppliedRates : S3TargetApplicationRates
    {
		public S3AppliedRates()
		{
			m_bFixedLength = 0; // This is a variable length record
		}

		public override bool IsValid()
		{
			return (m_bLength == 5 + (5 * m_nNumberOfChannels));
		}

		public override void InitWithData(byte bType, BinaryReader br, int nTimeZoneOffset)
		{
			base.InitWithData(bType, br, nTimeZoneOffset);
		}
    }
}
