/*
 * Parses a rates record: a channel count byte, then for each channel one units byte and a
 * four-byte float rate, widened to double. IsValid expects 4 header bytes + 1 + 5 per channel, for
 * example 15 for two channels.
 */
using System.Collections.Generic;
using System.IO;
using log4net;
using Mivivel.General;

namespace Mivivel.JalreMex
{
	class S3TargetApplicationRates : S3Record
	{
        static readonly ILog log = AcLogManager.GetLogger(typeof(S3TargetApplicationRates));

		protected struct ChannelRate
		{
			public byte bUnits;
			public double dblRate;

			public override string ToString()
			{
				return string.Format("Units: {0}; Rate: {1}", bUnits, dblRate);
			}
		}

		protected int m_nNumberOfChannels;
		protected List<ChannelRate> m_ChannelRates;

		public S3TargetApplicationRates()
		{
			m_bFixedLength = 0; // This is a variable length record
		}

		public override bool IsValid()
		{
			return (m_bLength == 5 + (5 * m_nNumberOfChannels));
		}

		public override void InitWithData(byte bType, BinaryReader br, int nTimeZoneOffset)
		{
			m_bType = bType;

			m_nNumberOfChannels = br.ReadByte();

			m_ChannelRates = new List<ChannelRate>();
			for (int i = 1; i <= m_nNumberOfChannels; i++)
			{
                // When fewer than 5 bytes remain, parsing stops with a partial list.
                // m_nNumberOfChannels keeps the declared count, so IsValid still compares against
                // that count.
                var bytesToRead = br.BaseStream.Length - (br.BaseStream.Position);
                if (bytesToRead < 5)
                {
                    log.Error("Insufficient remaining length for further channel. File is corrupt!");
                    return;
                }
				ChannelRate cr;
				cr.bUnits = br.ReadByte();
				cr.dblRate = br.ReadSingle();

				m_ChannelRates.Add(cr);
			}
		}

		public override string ToString()
		{
			string s = "";
			// Each channel appears in parentheses after the count.
			m_ChannelRates.ForEach(cr => s += "(" + cr.ToString() + ")");
			return string.Format("{0} (NumChannels: {1}; {2})",
									base.ToString(), m_nNumberOfChannels, s);
		}
	}
}
