using System;

using DinkToPdf;
using DinkToPdf.Contracts;

namespace Functions
{
    /// <summary>
    /// Wraps a DinkToPdf converter that writes HTML as A4 portrait colour PDFs.
    /// </summary>
    public class DinkPdfService
    {
        private readonly IConverter _converter;

        public DinkPdfService()
        {
            // SynchronizedConverter serialises calls into the native library, which cannot run
            // several conversions at once.
            _converter = new SynchronizedConverter(new PdfTools());
        }

        /// <summary>
        /// Converts an HTML string to a PDF file.
        /// </summary>
        /// <param name="htmlContent">The HTML string to convert.</param>
        /// <param name="outputFilePath">The path where the PDF will be saved. It must include the filename with .pdf extension.</param>
        /// <returns>True if the conversion succeeded.</returns>
        public bool ConvertHtmlToPdf(string htmlContent, string outputFilePath, ref string errMsg)
        {
            try
            {
                var doc = new HtmlToPdfDocument()
                {
                    GlobalSettings =
                {
                    ColorMode = ColorMode.Color,
                    Orientation = Orientation.Portrait,
                    PaperSize = PaperKind.A4,
                    Out = outputFilePath, // Set the output file path here
                },
                    Objects =
                {
                    new ObjectSettings()
                    {
                        HtmlContent = htmlContent, // The HTML content you want to convert
                        WebSettings = { DefaultEncoding = "utf-8" },
                    }
                }
                };//Objects: siempre debe ser una lista, acepta 2 o mas paginas )

                // With Out set, the converter writes the PDF straight to outputFilePath instead of
                // returning the bytes.
                _converter.Convert(doc);
                return true;
            }
            catch (Exception generalEx)
            {
                // Any converter failure is logged and reported as false plus errMsg; nothing is
                // thrown to the caller.
                ckConfig.TrackEx(generalEx, (int)enmLogItemType.Err );
                errMsg = generalEx.Message;
                return false;
            }
        }
    }
}
