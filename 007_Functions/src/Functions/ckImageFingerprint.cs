using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Text;

namespace Functions
{
    /// <summary>
    /// Huella de una plantilla o página: mapa de tinta supermuestreado, bits
    /// de signo de la diferencia horizontal entre celdas (dHash), distribución
    /// de tinta y máscara de zonas del layout. Los arrays por celda tienen
    /// GridWidth x GridHeight elementos en fila-mayor.
    /// </summary>
    public sealed class ImageFingerprint
    {
        /// <summary>Anchura de la rejilla.</summary>
        public int GridWidth { get; set; }

        /// <summary>Altura de la rejilla.</summary>
        public int GridHeight { get; set; }

        /// <summary>
        /// Tinta por celda: media de luminancia invertida sobre el área que
        /// cubre la celda. 0 = blanco.
        /// </summary>
        public float[] Ink { get; set; }

        /// <summary>
        /// Máscara de zonas en bytes: 1 = zona del layout, 0 = ignorada.
        /// </summary>
        public byte[] ZoneMask { get; set; }

        /// <summary>Media y desviación de la tinta sobre la máscara.</summary>
        public float Mean { get; set; }
        public float Std { get; set; }

        /// <summary>Bits del dHash por filas del mapa de tinta, empaquetados en palabras de 64 bits.</summary>
        public ulong[] DHash { get; set; }

        /// <summary>Número de bits del dHash, para Hamming por palabras.</summary>
        public int DHashBits { get; set; }
        /// <summary>
        /// Distribución de tinta sobre la máscara de zonas en una rejilla
        /// ColorDistDim x ColorDistDim (por defecto 4x4); cada valor es
        /// la proporción de tinta sobre el total. El blanco del papel no aporta tinta.
        /// </summary>
        public int ColorDistDim { get; set; }
        public float[] ColorDistribution { get; set; }

        /// <summary>Número de celdas (= GridWidth * GridHeight).</summary>
        public int Count { get { return this.GridWidth * this.GridHeight; } }

        /// <summary>Tinta de la celda (x;y).</summary>
        public float GetInk(int x, int y)
        {
            return this.Ink[y * this.GridWidth + x];
        }

        /// <summary>Indica si la celda (x;y) está dentro de la zona del layout.</summary>
        public bool IsActive(int x, int y)
        {
            return this.ZoneMask == null || this.ZoneMask[y * this.GridWidth + x] != 0;
        }

        /// <summary>
        /// Serialización en texto portable: "ancho;alto;dim|ink,ink,...|mask|dhash,...;bits|cdist,cdist,...|mean;std".
        /// </summary>
        public string Serialize()
        {
            // The output layout has six '|' sections in a fixed order. Deserialize reads them back
            // by position, so both methods must change together.
            StringBuilder b = new StringBuilder(this.Ink.Length * 4);
            b.Append(this.GridWidth).Append(';').Append(this.GridHeight).Append(';').Append(this.ColorDistDim).Append('|');
            for (int i = 0; i < this.Ink.Length; i++)
            {
                if (i > 0) b.Append(',');
                // Ink is written with only one decimal place, so a loaded fingerprint can differ
                // from the extracted one by up to 0.05 per cell.
                b.Append(this.Ink[i].ToString("0.#", CultureInfo.InvariantCulture));
            }
            b.Append('|');
            for (int i = 0; i < this.ZoneMask.Length; i++)
            {
                // Each mask byte is written as its decimal digits with no separator, so one
                // character per cell holds only for values 0 and 1.
                b.Append(this.ZoneMask[i]);
            }
            b.Append('|');
            for (int i = 0; i < this.DHash.Length; i++)
            {
                if (i > 0) b.Append(',');
                b.Append(this.DHash[i].ToString(CultureInfo.InvariantCulture));
            }
            b.Append(';').Append(this.DHashBits);
            b.Append('|');
            for (int i = 0; i < this.ColorDistribution.Length; i++)
            {
                if (i > 0) b.Append(',');
                b.Append(this.ColorDistribution[i].ToString("0.#####", CultureInfo.InvariantCulture));
            }
            b.Append('|');
            b.Append(this.Mean.ToString("0.####", CultureInfo.InvariantCulture)).Append(';').Append(this.Std.ToString("0.####", CultureInfo.InvariantCulture));
            return b.ToString();
        }

        /// <summary>Carga una huella serializada con Serialize.</summary>
        public static ImageFingerprint Deserialize(string s)
        {
            // A null or empty string gives null. Malformed text throws from Split indexing or
            // Parse.
            if (string.IsNullOrEmpty(s)) return null;
            string[] p = s.Split('|');
            string[] head = p[0].Split(';');
            ImageFingerprint r = new ImageFingerprint { GridWidth = int.Parse(head[0], CultureInfo.InvariantCulture), GridHeight = int.Parse(head[1], CultureInfo.InvariantCulture), ColorDistDim = int.Parse(head[2], CultureInfo.InvariantCulture) };
            string[] ink = p[1].Split(',');
            r.Ink = new float[ink.Length];
            for (int i = 0; i < ink.Length; i++) r.Ink[i] = float.Parse(ink[i], CultureInfo.InvariantCulture);
            string ms = p[2];
            r.ZoneMask = new byte[ms.Length];
            // Any character other than '1' loads as 0.
            for (int i = 0; i < ms.Length; i++) r.ZoneMask[i] = ms[i] == '1' ? (byte)1 : (byte)0;
            string[] dh = p[3].Split(';');
            string[] ph = dh[0].Split(',');
            r.DHash = new ulong[ph.Length];
            for (int i = 0; i < ph.Length; i++) r.DHash[i] = ulong.Parse(ph[i], CultureInfo.InvariantCulture);
            r.DHashBits = int.Parse(dh[1], CultureInfo.InvariantCulture);
            string[] vc = p[4].Split(',');
            r.ColorDistribution = new float[vc.Length];
            for (int i = 0; i < vc.Length; i++) r.ColorDistribution[i] = float.Parse(vc[i], CultureInfo.InvariantCulture);
            string[] ms2 = p[5].Split(';');
            r.Mean = float.Parse(ms2[0], CultureInfo.InvariantCulture);
            r.Std = float.Parse(ms2[1], CultureInfo.InvariantCulture);
            return r;
        }
    }

    /// <summary>Opciones de extracción de la huella.</summary>
    public sealed class FingerprintOptions
    {
        /// <summary>Anchura de la rejilla (default 32).</summary>
        public int GridWidth { get; set; } = 32;

        /// <summary>Altura de la rejilla (default 32).</summary>
        public int GridHeight { get; set; } = 32;

        /// <summary>Dimensión de la cuadrícula de distribución de tinta (celdas por lado; default 4).</summary>
        public int ColorDistDim { get; set; } = 4;

        /// <summary>
        /// Factor de supermuestreo interno: la imagen se reescala a la
        /// resolución del mapa multiplicada por este factor y cada celda
        /// promedia su bloque de píxeles. Default 6.
        /// </summary>
        public int Supersample { get; set; } = 6;

        /// <summary>
        /// Máscara de zonas (GridWidth * GridHeight bytes, fila-mayor):
        /// 1 = zona del layout, 0 = ignorada. Si falta o tiene otra longitud
        /// se usan todas las celdas.
        /// </summary>
        public byte[] ZoneMask { get; set; }
    }

    /// <summary>
    /// Extrae la huella de una plantilla o página escaneada: mapa de tinta,
    /// dHash y distribución de tinta. La imagen se compone sobre fondo blanco,
    /// de modo que las zonas transparentes cuentan como papel.
    /// </summary>
    public static class FingerprintExtractor
    {
        /// <summary>Pesos RGB (BT.601) de la luminancia.</summary>
        private const float WR = 0.299f;
        private const float WG = 0.587f;
        private const float WB = 0.114f;

        /// <summary>Extrae la huella completa.</summary>
        public static ImageFingerprint Extract(Bitmap source, FingerprintOptions opt)
        {
            // A null bitmap throws instead of returning null, so callers can tell a missing input
            // apart from an extraction that failed inside the try below.
            if (source == null) throw new ArgumentNullException("source");
            // A null options object means defaults: a 32x32 grid, supersample 6 and a 4x4
            // distribution.
            if (opt == null) opt = new FingerprintOptions();
            try {
                int gw = opt.GridWidth;
                int gh = opt.GridHeight;
                // Values below 1 are raised to 1, so each cell still covers at least one pixel.
                int ss = Math.Max(1, opt.Supersample);
                // The image is scaled to an exact multiple of the grid, so every cell gets a whole
                // block. With 32x32 and factor 6 that is 192x192 pixels and 36 pixels per cell.
                int hiW = gw * ss, hiH = gh * ss;
                // Componemos la página sobre blanco, la reescalamos a 32-bit
                // ARGB a la resolución supermuestreada y promediamos por celda.
                float[] hi = DownscaleToInk(source, hiW, hiH, gw, gh);
                byte[] mask = opt.ZoneMask;
                // A mask of the wrong length is replaced by all ones. The stored fingerprint
                // therefore always holds a mask of GridWidth * GridHeight bytes, which Serialize
                // and IsActive rely on.
                if (mask == null || mask.Length != gw * gh)
                {
                    mask = new byte[gw * gh];
                    for (int i = 0; i < mask.Length; i++) mask[i] = 1;
                }
                // Mean/Std sobre la máscara.
                double sum = 0, sumSq = 0;
                int cnt = 0;
                for (int i = 0; i < hi.Length; i++)
                {
                    if (mask[i] == 0) continue;
                    float v = hi[i];
                    sum += v; sumSq += (double)v * v; cnt++;
                }
                float mean = cnt > 0 ? (float)(sum / cnt) : 0f;
                // The variance is taken as E[x²] - mean². Rounding can make it slightly negative
                // when the ink is flat, so the next line only takes the square root of a positive
                // value.
                float var = cnt > 0 ? (float)(sumSq / cnt - (double)mean * (double)mean) : 0f;
                float std = var > 0 ? (float)Math.Sqrt(var) : 0f;
                // Each row gives gw - 1 bits, one for each pair of neighbouring cells. With 32x32
                // that is 32 * 31 = 992 bits, packed into (992 + 63) / 64 = 16 words.
                int dhBits = gh * (gw - 1);
                int nWords = (dhBits + 63) / 64;
                // At least one word is kept even when gw is 1 and there are no bits, so DHash is
                // never an empty array.
                ulong[] dh = new ulong[Math.Max(1, nWords)];
                int bit = 0;
                for (int j = 0; j < gh; j++)
                {
                    int row = j * gw;
                    for (int i = 0; i < gw - 1; i++)
                    {
                        // The bit is set only when the right-hand cell has strictly more ink.
                        // Equal cells give 0. The zone mask is not applied here, so cells outside
                        // the layout still affect the hash.
                        bool b = hi[row + i] < hi[row + i + 1];
                        // Bit k goes into word k / 64 at position k % 64, starting from the least
                        // significant bit. Hamming depends on this packing being the same on both
                        // sides.
                        if (b) dh[bit >> 6] |= (ulong)1L << (bit & 63);
                        bit++;
                    }
                }
                int cd = Math.Max(1, opt.ColorDistDim);
                float[] cdist = new float[cd * cd];
                double cSum = 0;
                for (int j = 0; j < gh; j++)
                {
                    // Grid rows are split evenly into distribution rows. With gh 32 and cd 4, rows
                    // 0..7 map to row 0. Math.Min keeps the index in range when cd does not divide
                    // the grid.
                    int r = Math.Min(cd - 1, j * cd / gh);  // Fila de la cuadrícula de distribución
                    for (int i = 0; i < gw; i++)
                    {
                        int idx = j * gw + i;
                        if (mask[idx] == 0) continue;  // Solo celdas dentro de la zona
                        int c = Math.Min(cd - 1, i * cd / gw);
                        cdist[r * cd + c] += hi[idx];
                        cSum += hi[idx];
                    }
                }
                // If there is no ink inside the mask, the distribution stays all zeros rather than
                // being divided by zero. Otherwise its values add up to 1.
                if (cSum > 0)
                {
                    // Normalización: proporción de la tinta total por celda de la cuadrícula.
                    for (int i = 0; i < cdist.Length; i++) cdist[i] = (float)(cdist[i] / cSum);
                }
                return new ImageFingerprint
                {
                    GridWidth = gw, GridHeight = gh, Ink = hi, ZoneMask = mask,
                    Mean = mean, Std = std, DHash = dh, DHashBits = dhBits,
                    ColorDistDim = cd, ColorDistribution = cdist
                };
            }
            catch (Exception ex)
            {
                ckConfig.TrackEx(ex, 3, "ThImageFingerprint.Extract abortada; huella no generada", "Extract", "C:\\LocalSourceCodes\\DralanexNet10\\MelnoRo\\Functions\\ckImageFingerprint.cs");
                // Any failure is logged and turned into a null fingerprint, so callers must check
                // for null before Compare.
                return null;
            }
        }

        // Compone la página sobre fondo blanco y la reescala directamente a la
        // resolución del mapa supermuestreado en una sola pasada de GDI+; luego
        // promedia la tinta de cada bloque de píxeles por celda.
        private static float[] DownscaleToInk(Bitmap b, int w, int h, int gw, int gh)
        {
            Bitmap scaled = null;
            BitmapData dt = null;
            try
            {
                scaled = new Bitmap(w, h, PixelFormat.Format32bppArgb);
                using (Graphics g = Graphics.FromImage(scaled))
                {
                    g.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceOver;
                    g.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality;
                    g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
                    g.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality;
                    g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
                    g.Clear(Color.White);
                    g.DrawImage(b, new Rectangle(0, 0, w, h));
                }
                Rectangle rect = new Rectangle(0, 0, w, h);
                dt = scaled.LockBits(rect, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb);
                int stride = dt.Stride;
                // These are always equal to the supersample factor, because Extract passes w = gw
                // * ss and h = gh * ss.
                int bw = w / gw, bh = h / gh;
                // Stride can be larger than w * 4 because of row padding, so the copy covers
                // stride * h bytes and rows are addressed through stride.
                byte[] data = new byte[stride * h];
                Marshal.Copy(dt.Scan0, data, 0, data.Length);
                ReadOnlySpan<byte> src = data;
                float[] ink = new float[gw * gh];
                for (int gy = 0; gy < gh; gy++)
                {
                    int y0 = gy * bh, y1 = y0 + bh;
                    for (int gx = 0; gx < gw; gx++)
                    {
                        double sumInk = 0; int cnt = 0;
                        int x0 = gx * bw, x1 = x0 + bw;
                        for (int y = y0; y < y1; y++)
                        {
                            int rowOff = y * stride + x0 * 4;
                            for (int x = x0; x < x1; x++)
                            {
                                int px = rowOff + (x - x0) * 4;
                                // In Format32bppArgb the bytes of each pixel are stored in memory
                                // as blue, green, red, alpha. Alpha is not read here.
                                byte bBlue = src[px], bGreen = src[px + 1], bRed = src[px + 2];
                                // Invertimos la luminancia: el blanco (255) mapea a tinta 0
                                float lum = WR * bRed + WG * bGreen + WB * bBlue; // 0 (negro) .. 255 (blanco)
                                // Ink ranges from 0 for white to 255 for black. For example, mid
                                // grey (128,128,128) gives about 127 ink.
                                float t = (255f - lum);
                                sumInk += t; cnt++;
                            }
                        }
                        // Every cell has bw * bh pixels, so cnt is 0 only if the scaled image is
                        // smaller than the grid.
                        ink[gy * gw + gx] = cnt > 0 ? (float)(sumInk / cnt) : 0f;
                    }
                }
                return ink;
            }
            catch (Exception ex)
            {
                ckConfig.TrackEx(ex, 1, "ThImageFingerprint.DownscaleToInk (iw=" + w + ", ih=" + h + ", gw=" + gw + ", gh=" + gh + ")", "DownscaleToInk", "C:\\LocalSourceCodes\\DralanexNet10\\MelnoRo\\Functions\\ckImageFingerprint.cs");
                throw;
            }
            finally
            {
                // The bits are unlocked before the bitmap is disposed. Both steps run in finally,
                // so the temporary bitmap is released even when the rethrow above happens.
                if (dt != null && scaled != null) scaled.UnlockBits(dt);
                if (scaled != null) scaled.Dispose();
            }
        }
    }

    // Umbrales para decidir con la huella.
    public sealed class MatchThresholds
    {
        /// <summary>Máxima diferencia por celda aceptable entre las distribuciones de tinta de plantilla y página; &lt;= 0 lo desactiva.</summary>
        public double MaxColorDistDelta { get; set; }

        /// <summary>Similitud mínima = (NCC + 1) / 2 sobre el mapa de tinta; &lt;= 0 desactiva. Default 0.85.</summary>
        public double MinSimilarity { get; set; } = 0.85;

        /// <summary>Ratio máximo de bits dHash distintos antes de calcular NCC; &gt;= 1 desactiva el filtro. Default 0.35.</summary>
        public double MaxHammingRatio { get; set; } = 0.35;
    }

    /// <summary>Outcome of <see cref="FingerprintComparer.Compare"/>: the decision and the measures behind it.</summary>
    public sealed class FingerprintMatch
    {
        public bool IsMatch { get; set; }
        public int HammingDistance { get; set; }
        public double HammingRatio { get; set; }
        public double ColorDistMaxDelta { get; set; }
        public double ColorDistL1 { get; set; }
        public double Ncc { get; set; }
        public double Similarity { get; set; }
        public string Detail { get; set; } = "";
    }

    /// <summary>
    /// Compara una página con una huella de plantilla.
    /// </summary>
    public static class FingerprintComparer
    {
        /// <summary>
        /// Compara plantilla M (<paramref name="template"/>) y página P (<paramref name="page"/>)
        /// y, según <paramref name="th"/>, emite la decisión del pipeline.
        /// </summary>
        public static FingerprintMatch Compare(ImageFingerprint template, ImageFingerprint page, MatchThresholds th)
        {
            if (template == null || page == null) throw new ArgumentNullException(template == null ? "template" : "page");
            // Ink maps of different sizes cannot be compared cell by cell, so this fails loudly
            // instead of giving a misleading score.
            if (template.GridWidth != page.GridWidth || template.GridHeight != page.GridHeight)
                throw new InvalidOperationException("Las huellas tienen rejillas distintas; deben extraerse con el mismo GridWidth/GridHeight.");
            if (th == null) th = new MatchThresholds();
            // The result starts as a match and each check can only switch it off. A check that is
            // disabled or skipped leaves the decision unchanged.
            FingerprintMatch res = new FingerprintMatch { IsMatch = true };
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            // Only the template's mask decides which cells count. The page's own mask is ignored.
            byte[] mask = template.ZoneMask;
            // Pre-filtro por distancia de Hamming entre los dHash, como
            // fracción del número de bits.
            if (th.MaxHammingRatio < 1 && template.DHash != null && page.DHash != null
                && template.DHashBits == page.DHashBits && template.DHashBits > 0)
            {
                // This cheap bit comparison runs first, so clearly different pages return early
                // without the distribution or NCC checks. Those results then keep their default
                // values.
                int hd = Hamming(template.DHash, page.DHash);
                res.HammingDistance = hd;
                res.HammingRatio = (double)hd / template.DHashBits;
                sb.Append("dHash Hamming: ").Append(hd).Append('/').Append(template.DHashBits)
                  .Append(" (").Append(res.HammingRatio.ToString("0.###", CultureInfo.InvariantCulture)).Append(')');
                if (res.HammingRatio > th.MaxHammingRatio)
                {
                    res.IsMatch = false;
                    sb.Append(" FAILED (pre-filtro)").Append('\n');
                    res.Detail = sb.ToString();
                    return res;
                }
                sb.Append(" Ok").Append('\n');
            }
            // Distribución de tinta: R = max_i |p_M,i - p_P,i| sobre la
            // cuadrícula de distribución; MaxColorDistDelta <= 0 lo desactiva.
            if (th.MaxColorDistDelta > 0 && template.ColorDistribution != null && page.ColorDistribution != null
                && template.ColorDistribution.Length == page.ColorDistribution.Length)
            {
                double maxR = 0, dL1 = 0; int maxCell = -1;
                for (int i = 0; i < template.ColorDistribution.Length; i++)
                {
                    // For example, template 0.30 and page 0.22 in the same cell give a delta of
                    // 0.08. That fails when MaxColorDistDelta is 0.05.
                    double d = Math.Abs(template.ColorDistribution[i] - page.ColorDistribution[i]);
                    dL1 += d;
                    if (d > maxR) { maxR = d; maxCell = i; }
                }
                res.ColorDistMaxDelta = maxR;
                res.ColorDistL1 = dL1;
                sb.Append("Color Distribution maxDelta: ").Append(maxR.ToString("0.####", CultureInfo.InvariantCulture));
                if (maxR > th.MaxColorDistDelta)
                {
                    res.IsMatch = false;
                    sb.Append(" (celda ").Append(maxCell).Append(") FAILED").Append('\n');
                    res.Detail = sb.ToString();
                    return res;
                }
                sb.Append(" Ok").Append('\n');
            }
            // NCC sobre el mapa de tinta sobre la máscara de zonas del layout.
            double ncc = NormalizedCrossCorrelation(template.Ink, page.Ink, mask);
            res.Ncc = ncc;
            // This maps NCC from [-1, 1] to [0, 1]. The default MinSimilarity of 0.85 corresponds
            // to NCC 0.7.
            res.Similarity = (ncc + 1d) * 0.5;
            sb.Append("NCC: ").Append(ncc.ToString("0.####", CultureInfo.InvariantCulture))
              .Append("  Similarity: ").Append(res.Similarity.ToString("0.####", CultureInfo.InvariantCulture));
            if (th.MinSimilarity > 0 && res.Similarity < th.MinSimilarity)
            {
                res.IsMatch = false;
                sb.Append(" FAILED").Append('\n');
            }
            else sb.Append(" Ok").Append('\n');
            res.Detail = sb.ToString();
            return res;
        }

        // NCC = cov(a,b) / (std(a) * std(b)) sobre las celdas activas, con
        // sumas acumuladas en una sola pasada. Si ambos mapas son planos
        // devuelve 1; si solo uno lo es, 0.
        /// <summary>NCC sobre las celdas activas de la máscara.</summary>
        public static double NormalizedCrossCorrelation(float[] a, float[] b, byte[] mask)
        {
            double sA = 0, sB = 0, sAA = 0, sBB = 0, sAB = 0;
            int cnt = 0;
            // The loop runs over a.Length and uses the same index into b and mask, so both must be
            // at least as long as a.
            for (int i = 0; i < a.Length; i++)
            {
                if (mask != null && mask[i] == 0) continue;
                double va = a[i], vb = b[i];
                sA += va; sB += vb;
                sAA += va * va; sBB += vb * vb; sAB += va * vb;
                cnt++;
            }
            if (cnt == 0) return 0;
            // These are sums of squared deviations, not divided by cnt. The missing factor cancels
            // in cov / sqrt(varA * varB).
            double cov = sAB - sA * sB / cnt;
            double varA = sAA - sA * sA / cnt;
            double varB = sBB - sB * sB / cnt;
            double den = Math.Sqrt(varA * varB);
            if (den < 1e-9) {
                // Sin varianza: dos mapas planos se consideran iguales.
                bool planeA = varA < 1e-9;
                bool planeB = varB < 1e-9;
                if (planeA && planeB) return 1d;
                return 0d;
            }
            double r = cov / den;
            // Rounding can push r slightly outside [-1, 1], so it is clamped. This keeps
            // Similarity within [0, 1].
            if (r > 1d) r = 1d; else if (r < -1d) r = -1d;
            return r;
        }

        /// <summary>Hamming entre dos hileras de palabras de 64 bits.</summary>
        public static int Hamming(ulong[] a, ulong[] b)
        {
            // Only the words the two arrays share are compared. Compare calls this only when
            // DHashBits are equal, and then the word counts are equal too.
            int n = Math.Min(a.Length, b.Length);
            int sum = 0;
            for (int i = 0; i < n; i++) sum += PopCount(a[i] ^ b[i]);
            return sum;
        }

        private static int PopCount(ulong x)
        {
            // This counts set bits in parallel: first per 2-bit field, then per 4 bits, then per
            // byte. The multiply adds all byte counts into the top byte, giving 0..64.
            x = x - ((x >> 1) & 0x5555555555555555UL);
            x = (x & 0x3333333333333333UL) + ((x >> 2) & 0x3333333333333333UL);
            x = (x + (x >> 4)) & 0x0F0F0F0F0F0F0F0FUL;
            return (int)((x * 0x0101010101010101UL) >> 56);
        }
    }
}
