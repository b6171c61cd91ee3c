/*
 * A minimal outcome: a string code plus message text.
 */
namespace prireVia.Scan
{
    public class HttpResult
    {
        public string Code { get; set; }
        public string Message { get; set; }
    }
}
