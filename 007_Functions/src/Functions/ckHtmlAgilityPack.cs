using System;
using System.Threading.Tasks;
using System.Net.Http;

using DraviVo.ThImgOps;
using HtmlAgilityPack;
using System.Net;

namespace Functions
{
    public static class ckHtmlAgilityPack
    {
        /// <summary>
        /// Returns null on any failure, including timeout or non-success status, after logging the
        /// error; timeOut is in seconds.
        /// </summary>
        public static async Task<string?> FetchHtmlContentAsync(string url, int timeOut)
        {
            // A new HttpClient per call is disposed at the end of the using block.
            using (var httpClient = new HttpClient())
            {
                httpClient.Timeout = TimeSpan.FromSeconds(timeOut);

                try
                {
                    // Send an HTTP GET request to the URL
                    var response = await httpClient.GetAsync(url);

                    // Check if the request was successful
                    response.EnsureSuccessStatusCode();

                    // Read the content as a string
                    return await response.Content.ReadAsStringAsync();
                }
                catch (Exception generalEx)
                {
                    ThGdip.DralanexTrackLog("DRALANEX", "ckHtmlAgilityPack", (int)enmLogType.Err, (int)enmLogItemType.Err, "URL: " + url + " Err: " + generalEx.Message);
                    Console.WriteLine("Error fetching page content: " + generalEx.Message);
                    return null;
                }
            }
        }

        /// <summary>
        /// Returns the text from the first "&lt;html" to the first "&lt;/html&gt;" after it,
        /// inclusive; an empty string when either is missing.
        /// </summary>
        public static string ExtractFirstHtmlElement(string inputText)
        {
            if (string.IsNullOrEmpty(inputText))
            {
                return "";
            }

            // Find the start of the <html> element (case-insensitive)
            var startTagPos = inputText.IndexOf("<html", StringComparison.OrdinalIgnoreCase);
            if (startTagPos == -1)
            {
                return "";
            }

            // Find the end of the <html> start tag ('>')
            var startTagEndPos = inputText.IndexOf('>', startTagPos);
            if (startTagEndPos == -1)
            {
                return "";
            }

            // Find the first occurrence of the </html> end tag after the start tag (case-insensitive)
            var endTagPos = inputText.IndexOf("</html>", startTagEndPos, StringComparison.OrdinalIgnoreCase);
            if (endTagPos == -1)
            {
                return "";
            }

            // Calculate the end position of the </html> tag
            endTagPos += "</html>".Length;

            // Extract and return the <html> element
            return inputText.Substring(startTagPos, endTagPos - startTagPos);
        }

        /// <summary>
        /// Writes h1 texts and link targets to the console only; nothing is returned.
        /// </summary>
        public static void ExtractInformationFromHtml(string htmlContent)
        {
            // Load HTML content
            var doc = new HtmlDocument();
            doc.LoadHtml(htmlContent);

            // Example: Extract the content of all <h1> tags
            var h1Tags = doc.DocumentNode.SelectNodes("//h1");
            // SelectNodes returns null, not an empty list, when nothing matches.
            if (h1Tags != null)
            {
                foreach (var tag in h1Tags)
                {
                    System.Console.WriteLine("H1 tag content: " + tag.InnerText);
                }
            }
            else
            {
                System.Console.WriteLine("No <h1> tags found.");
            }

            // Example: Extract the href attribute of all <a> tags
            var aTags = doc.DocumentNode.SelectNodes("//a[@href]");
            if (aTags != null)
            {
                foreach (var tag in aTags)
                {
                    string hrefValue = tag.GetAttributeValue("href", string.Empty);
                    System.Console.WriteLine("Anchor text: " + tag.InnerText + ", Href: " + hrefValue);
                }
            }
            else
            {
                System.Console.WriteLine("No <a> tags found.");
            }
        }

        // Function to convert HTML content to plain text
        public static string ConvertHtmlToPlainText(string htmlContent)
        {
            // Load HTML content
            var doc = new HtmlAgilityPack.HtmlDocument();
            // Entities are decoded after InnerText is taken, since InnerText leaves them encoded.
            doc.LoadHtml(htmlContent);

            // Return the text content of the parsed HTML
            return WebUtility.HtmlDecode(doc.DocumentNode.InnerText).Trim();
        }
    }
}
