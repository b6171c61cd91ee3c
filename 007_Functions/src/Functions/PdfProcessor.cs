/*
 * Extracts a PDF's text in an estimated reading order and merges two PDF files into a new one,
 * using PdfPig. For each page, getTextLayer takes words from GetTextBlocks, which groups words
 * into layout blocks, orders the blocks column-wise and yields the non-blank words inside each
 * block. The word texts are joined into the ref argument.
 */
using System.Collections.Generic;
using System.Linq;

using UglyToad.PdfPig;
using UglyToad.PdfPig.Content;
using UglyToad.PdfPig.Geometry;
 
 
 
namespace Functions
{
    public class PdfProcessor
    { 
        public bool getTextLayer(string filePath, ref string textFound)
        {
            string wordText = "";
            string letterText = "";
            string blockText = "";

            // The using block disposes the document only after every page has been read, so page
            // data must not be kept past it.
            using (PdfDocument document = PdfDocument.Open(filePath))
            {
                foreach (var page in document.GetPages())
                {
                    var pageText = page.Text;

                    // Getting words
                    foreach (var word in page.GetWords())
                    {
                        wordText = wordText + word.Text;
                    }

                    // Getting letters
                    foreach (var letter in page.Letters)
                    {
                        letterText = letterText + letter.Value;
                    }

                    // Getting text blocks
                    pageText = page.Text;

                    // Getting blocks of words in order
                    foreach (var block in GetTextBlocks(page))
                    {
                        // Words are appended with no separator, so "Hello" and "world" become
                        // "Helloworld".
                        blockText += block.Text;
                    }
                }
            }

            textFound = blockText;

            return true;
        }

        // Function to extract words from page in Block style
        IEnumerable<Word> GetTextBlocks(Page page)
        {
            // The nearest-neighbour extractor builds words from letter positions; ToList keeps one
            // list that is scanned again for each block.
            var words = page.GetWords(UglyToad.PdfPig.DocumentLayoutAnalysis.WordExtractor.NearestNeighbourWordExtractor.Instance).ToList();
            var blocks = UglyToad.PdfPig.DocumentLayoutAnalysis.PageSegmenter.DocstrumBoundingBoxes.Instance.GetBlocks(words);
            var readingOrder = new UglyToad.PdfPig.DocumentLayoutAnalysis.ReadingOrderDetector.UnsupervisedReadingOrderDetector(10,
                UglyToad.PdfPig.DocumentLayoutAnalysis.ReadingOrderDetector.UnsupervisedReadingOrderDetector.SpatialReasoningRules.ColumnWise,
                true);
            // Blocks come back ordered column by column.
            var onThePageInReadingOrder = readingOrder.Get(blocks);
            foreach (var block in onThePageInReadingOrder)
            {
                // Get all the words in the blocks
                var wordz = words.Where(b => b.BoundingBox.IntersectsWith(block.BoundingBox)).ToList();
                // A word belongs to a block when the two bounding boxes overlap; whitespace-only
                // words are skipped.
                foreach (var word in wordz.Where(b => !string.IsNullOrWhiteSpace(b.Text)))
                {
                    yield return word;
                }
            }
        }

        public bool mergePDF(string filePath1, string filePath2, string outputFilePath)
        {
            var mergedFileBytes = UglyToad.PdfPig.Writer.PdfMerger.Merge(filePath1, filePath2);

            // WriteAllBytes replaces any file already at the output path.
            System.IO.File.WriteAllBytes(outputFilePath, mergedFileBytes);

            return true;
        }
        
    }
}
