/*
 * Reads RclData.bin from the base directory and, when its first byte is 0x01, returns the bytes
 * from offset keyLen onward; otherwise returns null.
 */
using System;
using System.IO;
using System.Security.Cryptography;

namespace WelroVo.Resolvers
{
	internal class ReaderResolver
	{
		public static byte[] Resolve()
		{
			var bytes = File.ReadAllBytes(AppDomain.CurrentDomain.BaseDirectory + "\\RclData.bin");

			if (bytes[0] == 0x01)
			{
				var keyLen = BitConverter.ToInt32(bytes, 1);

				var dec = new byte[bytes.Length - keyLen];

				Array.Copy(bytes, keyLen, dec, 0, bytes.Length -keyLen);

				return dec;
			}

			return null;
		}
	}
}
