/*
 * Error payload whose Code uses 1, 2, 98 and 99 for job states and generic failures, and HTTP
 * status values 400 to 409 for request problems.
 */
namespace prireVia.Worksets
{
    public class ckWorksetError
    {
        public const int CodeProcessing = 1;
        public const int CodeQueued = 2;
        public const int CodeJobError = 98;
        public const int CodeGeneric = 99;

        public const int CodeBadRequest = 400;
        public const int CodeUnauthorized = 401;
        public const int CodeForbidden = 403;
        public const int CodeNotFound = 404;
        public const int CodeConflict = 409;

        public int Code { get; set; }
        public string Message { get; set; }
    }
}
