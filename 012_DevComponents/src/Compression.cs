using System.IO.Compression;
using System.IO;
using utils;

/// <summary>
/// helper class to compress and decompress a byte array
/// </summary>
/// 

[System.Serializable]
public class Compression
{

	/// <summary>
	/// holder for a compressed byte array
	/// </summary>
	/// 

	class CompressedObject
	{
		public byte[] compressedObject;
		public CompressedObject(byte[] CompressedObject)
		{
			this.compressedObject = CompressedObject;
		}
	}

	public static byte[] DecompressByte(byte[] gzip)
	{
		try
		{
			// Create a GZIP stream with decompression mode.
			// ... Then create a buffer and write into while reading from the GZIP stream.
			using (var objCompressionStream = new GZipStream(new MemoryStream(gzip), CompressionMode.Decompress))
			{
				byte[] buff = new byte[4096];
				using (MemoryStream outputStream = new MemoryStream())
				{
					int cbRead = 0;
					do
					{
						cbRead = objCompressionStream.Read(buff, 0, 4096);
						if (cbRead > 0)
						{
							outputStream.Write(buff, 0, cbRead);
						}
					} while (cbRead > 0);
					var t = outputStream.ToArray();
					return t;
				}
			}
		}
		catch (System.Exception e)
		{
			Log.LogMessage("exam.XMLserialize", LogLevel.Error, "Exception decompressing stream error={0}", e.ToString());
			return null;
		}

	}
}
