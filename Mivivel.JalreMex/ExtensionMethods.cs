/*
 * Extension methods on Stream that read or peek one byte without throwing. End of stream and any
 * read exception are both reported as false or -1.
 */
using System.IO;

namespace Mivivel.JalreMex
{
	//It would be nice to be able to use this EXTENSION method like...
	//	int LastByte = SomeSTreamVariable.PeekByte();
	public static class ExtensionMethods
	{
		/// <summary>
		/// Returns false with byteRead left at 0 when ReadByte returns -1 or throws any exception.
		/// Otherwise it returns true with the byte.
		/// </summary>
		public static bool TryReadByte(this Stream stream, out byte byteRead)
		{
			byteRead = 0;
			bool hadReadException = false;
			int intRead = -1;

			try
			{
				
				intRead = stream.ReadByte();
			}
			catch (System.Exception )
			{
				hadReadException = true;
			}
			if (!hadReadException)
			{
				if (intRead >= 0)
				{
					byteRead = (byte)intRead;
					return true;
				}
			}

			return false;
		}

		//----------------------
		public static bool TryReadByte(this Stream stream, out int byteRead)
		{
			byteRead = 0;
			bool hadReadException = false;
			int intRead = -1;

			try
			{

				intRead = stream.ReadByte();
			}
			catch (System.Exception )
			{
				hadReadException = true;
			}
			if (!hadReadException)
			{
				if (intRead >= 0)
				{
					byteRead = intRead;
					return true;
				}
			}

			return false;
		}

		//-----------------------------------
		public static int PeekByte(this Stream stream)
		{
			// Position and Seek sit outside the catch, so the stream must be seekable. The
			// position is restored even when ReadByte throws, and -1 means either end of stream or
			// a failed read.
			int PeekedByteTemp = -1;
			long streamPosTemp = stream.Position;
			try
			{
				PeekedByteTemp = stream.ReadByte();
			}
			catch (System.Exception )
			{}
			finally
			{
				stream.Seek(streamPosTemp, System.IO.SeekOrigin.Begin);
			}

			return PeekedByteTemp;
		}
	}
}
