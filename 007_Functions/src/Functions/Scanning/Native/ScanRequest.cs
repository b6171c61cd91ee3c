/*
 * Settings for one scan, defaulting to feeder on, 300 dpi, RGB color, PageCount -1 and a
 * two-minute timeout. Validate throws ArgumentOutOfRangeException for any value it rejects.
 */
using System;

namespace Functions.Scanning.Native
{
	public sealed class ScanRequest
	{
		public string SourceName { get; set; } = string.Empty;
		public bool ShowUi { get; set; }
		public bool Duplex { get; set; }
		public bool UseFeeder { get; set; } = true;
		public int PageCount { get; set; } = -1;
		public int ResolutionDpi { get; set; } = 300;
		public PixelMode PixelMode { get; set; } = PixelMode.RgbColor;
		public bool NegotiateCapabilities { get; set; }
		public bool ShowSourceSelector { get; set; }
		public TimeSpan Timeout { get; set; } = TimeSpan.FromMinutes(2);

		public void Validate()
		{
			if (ResolutionDpi <= 0)
			{
				throw new ArgumentOutOfRangeException(nameof(ResolutionDpi));
			}

			// PageCount may be -1 or any positive number; 0 and anything below -1 are rejected.
			if (PageCount == 0 || PageCount < -1)
			{
				throw new ArgumentOutOfRangeException(nameof(PageCount));
			}

			if (Timeout <= TimeSpan.Zero)
			{
				throw new ArgumentOutOfRangeException(nameof(Timeout));
			}
		}
	}
}
