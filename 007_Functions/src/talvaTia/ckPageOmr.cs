using System;
using System.Drawing;
using System.Globalization;
using DraviVo;

namespace talvaTia
{
    /// <summary>
    /// OMR (mark) reading of a page, for the clean-up rule OmrRead. ckPage lives in DraviVo (VB), so this member is
    /// given to it here.
    /// </summary>
    public static class ckPageOmr
    {
        /// <summary>
        /// Reads one mark zone of the page image. The parameter is the zone as the program writes zones,
        /// "Per,left,top,width,height" in 0..10000 parts of the page (or "Pix,..." in pixels), optionally followed by the
        /// ink percentage that makes the zone count as marked (default 20). textStream becomes "1" when marked, else "0".
        /// </summary>
        public static bool ExtractDataFromOmrTemplate(this ThDocumentPage page, string omrDetectionParameter, ref string textStream, ref string errMsg)
        {
            try
            {
                string[] p = (omrDetectionParameter ?? "").Split(',');
                if (p.Length < 5 || !(p[0].Trim().Equals("Per", StringComparison.OrdinalIgnoreCase) || p[0].Trim().Equals("Pix", StringComparison.OrdinalIgnoreCase)))
                {
                    errMsg = "OmrRead: zone expected as \"Per,left,top,width,height[,percent]\": " + omrDetectionParameter;
                    return false;
                }
                double[] v = new double[4];
                for (int i = 0; i < 4; i++) v[i] = double.Parse(p[i + 1].Trim(), CultureInfo.InvariantCulture);
                double minInk = p.Length > 5 ? double.Parse(p[5].Trim(), CultureInfo.InvariantCulture) : 20;
                using (var bmp = new Bitmap(page.PagePath))
                {
                    Rectangle zone = p[0].Trim().Equals("Per", StringComparison.OrdinalIgnoreCase)
                        ? new Rectangle((int)(v[0] * bmp.Width / 10000), (int)(v[1] * bmp.Height / 10000), (int)(v[2] * bmp.Width / 10000), (int)(v[3] * bmp.Height / 10000))
                        : new Rectangle((int)v[0], (int)v[1], (int)v[2], (int)v[3]);
                    zone.Intersect(new Rectangle(0, 0, bmp.Width, bmp.Height));
                    if (zone.Width <= 0 || zone.Height <= 0)
                    {
                        errMsg = "OmrRead: the zone is outside the page: " + omrDetectionParameter;
                        return false;
                    }
                    long ink = 0;
                    for (int y = zone.Top; y < zone.Bottom; y++)
                        for (int x = zone.Left; x < zone.Right; x++)
                        {
                            Color c = bmp.GetPixel(x, y);
                            if (c.R * 0.299 + c.G * 0.587 + c.B * 0.114 < 128) ink++;
                        }
                    double percent = 100.0 * ink / ((long)zone.Width * zone.Height);
                    textStream = percent >= minInk ? "1" : "0";
                }
                return true;
            }
            catch (Exception ex)
            {
                errMsg = "OmrRead: " + ex.Message;
                return false;
            }
        }
    }
}
