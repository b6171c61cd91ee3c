// Stand-in for AWSSDK.Textract (Amazon Textract client), not served here: the members that 007 Functions calls
// (DetectDocumentText, AnalyzeDocument). Calls go as AWS JSON 1.1 to the endpoint set by AWS_ENDPOINT_URL_TEXTRACT
// or AWS_ENDPOINT_URL (see AWSSDK.StandInTransport.cs).
using System.Net;
using Amazon.Runtime;
using Amazon.StandIn;
using Amazon.Textract.Model;

namespace Amazon.Textract
{
    /// <summary>
    /// Imitates the Textract client for DetectDocumentText and AnalyzeDocument, sent as AWS JSON
    /// 1.1 requests with target prefix Textract; Document.Bytes travels base64-encoded.
    /// </summary>
    public class AmazonTextractException : AmazonServiceException
    {
        public AmazonTextractException(string message) : base(message) { }
        public AmazonTextractException(string message, HttpStatusCode status) : base(message, null, ErrorType.Unknown, null, null, status) { }
    }

    public class BlockType : ConstantClass
    {
        public static readonly BlockType LINE = new BlockType("LINE"), WORD = new BlockType("WORD"), PAGE = new BlockType("PAGE"),
            KEY_VALUE_SET = new BlockType("KEY_VALUE_SET"), TABLE = new BlockType("TABLE"), CELL = new BlockType("CELL"),
            SELECTION_ELEMENT = new BlockType("SELECTION_ELEMENT"), SIGNATURE = new BlockType("SIGNATURE"), MERGED_CELL = new BlockType("MERGED_CELL");
        public BlockType(string value) : base(value) { }
        public static implicit operator BlockType(string value) => value == null ? null : new BlockType(value);
    }

    public class AmazonTextractClient : IDisposable
    {
        readonly AWSCredentials _credentials; readonly RegionEndpoint _region;
        /// <summary>
        /// Credentials and region are stored, but no call reads them, and unlike the SDK client no
        /// call is retried.
        /// </summary>
        public AmazonTextractClient(AWSCredentials credentials, RegionEndpoint region) { _credentials = credentials; _region = region; }
        static Exception Err(string m, HttpStatusCode c) => new AmazonTextractException(m, c);
        public Task<DetectDocumentTextResponse> DetectDocumentTextAsync(DetectDocumentTextRequest request, CancellationToken cancellationToken = default)
            => AwsJsonTransport.InvokeJson11Async<DetectDocumentTextResponse>("Textract", "Textract", "DetectDocumentText", request, Err, cancellationToken);
        public Task<AnalyzeDocumentResponse> AnalyzeDocumentAsync(AnalyzeDocumentRequest request, CancellationToken cancellationToken = default)
            => AwsJsonTransport.InvokeJson11Async<AnalyzeDocumentResponse>("Textract", "Textract", "AnalyzeDocument", request, Err, cancellationToken);
        public void Dispose() { }
    }
}

namespace Amazon.Textract.Model
{
    public class Document { public MemoryStream Bytes { get; set; } }
    public class DetectDocumentTextRequest : AmazonWebServiceRequest { public Document Document { get; set; } }
    public class AnalyzeDocumentRequest : AmazonWebServiceRequest { public Document Document { get; set; } public List<string> FeatureTypes { get; set; } = new List<string>(); }
    public class DetectDocumentTextResponse : AmazonWebServiceResponse { public List<Block> Blocks { get; set; } = new List<Block>(); }
    public class AnalyzeDocumentResponse : AmazonWebServiceResponse { public List<Block> Blocks { get; set; } = new List<Block>(); }
    public class BoundingBox { public float? Height { get; set; } public float? Left { get; set; } public float? Top { get; set; } public float? Width { get; set; } }
    public class Geometry { public BoundingBox BoundingBox { get; set; } }
    public class Relationship { public string Type { get; set; } public List<string> Ids { get; set; } = new List<string>(); }
    public class Block
    {
        public BlockType BlockType { get; set; }
        public string Id { get; set; }
        public string Text { get; set; }
        public float? Confidence { get; set; }
        public Geometry Geometry { get; set; }
        public List<Relationship> Relationships { get; set; } = new List<Relationship>();
        public List<string> EntityTypes { get; set; } = new List<string>();
        public int? RowIndex { get; set; }
        public int? ColumnIndex { get; set; }
        public int? Page { get; set; }
    }
}
