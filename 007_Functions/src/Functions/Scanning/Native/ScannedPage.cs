/*
 * Holds a page number, its bitmap and a back-side flag; the bitmap reference is stored as given.
 */
using System.Drawing;

namespace Functions.Scanning.Native
{
	public sealed class ScannedPage
	{
		public ScannedPage(int pageNumber, Bitmap image, bool isBackSide)
		{
			PageNumber = pageNumber;
			Image = image;
			IsBackSide = isBackSide;
		}

		public int PageNumber { get; }
		public Bitmap Image { get; }
		public bool IsBackSide { get; }
	}
}
