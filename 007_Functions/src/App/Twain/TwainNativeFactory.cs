/*
 * Builds the application's TWAIN identity, declaring protocol 2.3 and the image and control
 * groups, and converts strings to and from fixed-length, zero-terminated ASCII fields such as its
 * 34-byte names.
 */
using System;
using App.ConcurrencyDemo;

namespace App.Twain
{
	internal static class TwainIdentity
	{
		public static IdentityStruct Create()
		{
			return new IdentityStruct
			{
				Id = 0,
				Version = new TwainVersion
				{
					MajorNum = 1,
					MinorNum = 0,
					Language = TwainLanguage.TWLG_ENGLISH_USA,
					Country = TwainCountry.TWCY_USA,
					Info = AsciiCodec.ToFixedBytes("Dralanex Native Twain", 34)
				},
				ProtocolMajor = 2,
				ProtocolMinor = 3,
				SupportedGroups = (uint)(TwainDg.DG_IMAGE | TwainDg.DG_CONTROL),
				Manufacturer = AsciiCodec.ToFixedBytes("Dralanex", 34),
				ProductFamily = AsciiCodec.ToFixedBytes("Scanning", 34),
				ProductName = AsciiCodec.ToFixedBytes("Dralanex Native Twain", 34)
			};
		}
	}

	internal static class AsciiCodec
	{
		public static byte[] ToFixedBytes(string value, int length)
		{
			byte[] buffer = new byte[length];
			byte[] source = System.Text.Encoding.ASCII.GetBytes(value ?? string.Empty);
			// One byte is kept for the terminator, so a 40-character name in a 34-byte field keeps
			// its first 33 characters, followed by a zero at index 33.
			int count = Math.Min(length - 1, source.Length);
			Array.Copy(source, buffer, count);
			buffer[count] = 0;
			return buffer;
		}

		public static string FromFixedBytes(byte[] bytes)
		{
			if (bytes == null || bytes.Length == 0)
			{
				return string.Empty;
			}

			// Text ends at the first zero byte, or at the array's end when there is none, and
			// surrounding whitespace is trimmed.
			int end = Array.IndexOf(bytes, (byte)0);
			if (end < 0)
			{
				end = bytes.Length;
			}

			return System.Text.Encoding.ASCII.GetString(bytes, 0, end).Trim();
		}
	}
}
