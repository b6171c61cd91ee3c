// Stand-in for AWSSDK.Comprehend (Amazon Comprehend client), not served here: DetectSentiment, DetectEntities,
// DetectKeyPhrases and ClassifyDocument as 007 Functions calls them. Calls go as AWS JSON 1.1 to
// AWS_ENDPOINT_URL_COMPREHEND or AWS_ENDPOINT_URL (see AWSSDK.StandInTransport.cs).
using System.Net;
using Amazon.Runtime;
using Amazon.StandIn;
using Amazon.Comprehend.Model;

namespace Amazon.Comprehend
{
    /// <summary>
    /// Imitates the Comprehend client for four operations, each sent through Call as an AWS JSON
    /// 1.1 request with target prefix Comprehend_20171127; service errors arrive as
    /// AmazonComprehendException with the HTTP status.
    /// </summary>
    public class AmazonComprehendException : AmazonServiceException
    {
        public AmazonComprehendException(string message) : base(message) { }
        public AmazonComprehendException(string message, HttpStatusCode status) : base(message, null, ErrorType.Unknown, null, null, status) { }
    }

    public class SentimentType : ConstantClass
    {
        public static readonly SentimentType POSITIVE = new SentimentType("POSITIVE"), NEGATIVE = new SentimentType("NEGATIVE"),
            NEUTRAL = new SentimentType("NEUTRAL"), MIXED = new SentimentType("MIXED");
        public SentimentType(string value) : base(value) { }
    }

    public class AmazonComprehendClient : IDisposable
    {
        /// <summary>
        /// Credentials and region are ignored, and unlike the SDK client no call is retried; each
        /// call has a fixed 100-second timeout.
        /// </summary>
        public AmazonComprehendClient(AWSCredentials credentials, RegionEndpoint region) { }
        static Exception Err(string m, HttpStatusCode c) => new AmazonComprehendException(m, c);
        Task<T> Call<T>(string op, object req, CancellationToken ct) where T : AmazonWebServiceResponse, new()
            => AwsJsonTransport.InvokeJson11Async<T>("Comprehend", "Comprehend_20171127", op, req, Err, ct);
        public Task<DetectSentimentResponse> DetectSentimentAsync(DetectSentimentRequest request, CancellationToken cancellationToken = default) => Call<DetectSentimentResponse>("DetectSentiment", request, cancellationToken);
        public Task<DetectEntitiesResponse> DetectEntitiesAsync(DetectEntitiesRequest request, CancellationToken cancellationToken = default) => Call<DetectEntitiesResponse>("DetectEntities", request, cancellationToken);
        public Task<DetectKeyPhrasesResponse> DetectKeyPhrasesAsync(DetectKeyPhrasesRequest request, CancellationToken cancellationToken = default) => Call<DetectKeyPhrasesResponse>("DetectKeyPhrases", request, cancellationToken);
        public Task<ClassifyDocumentResponse> ClassifyDocumentAsync(ClassifyDocumentRequest request, CancellationToken cancellationToken = default) => Call<ClassifyDocumentResponse>("ClassifyDocument", request, cancellationToken);
        public void Dispose() { }
    }
}

namespace Amazon.Comprehend.Model
{
    public class DetectSentimentRequest : AmazonWebServiceRequest { public string Text { get; set; } public string LanguageCode { get; set; } }
    public class SentimentScore { public float? Positive { get; set; } public float? Negative { get; set; } public float? Neutral { get; set; } public float? Mixed { get; set; } }
    public class DetectSentimentResponse : AmazonWebServiceResponse { public SentimentType Sentiment { get; set; } public SentimentScore SentimentScore { get; set; } }
    public class DetectEntitiesRequest : AmazonWebServiceRequest { public string Text { get; set; } public string LanguageCode { get; set; } public string EndpointArn { get; set; } }
    public class Entity { public string Text { get; set; } public string Type { get; set; } public float? Score { get; set; } public int? BeginOffset { get; set; } public int? EndOffset { get; set; } }
    public class DetectEntitiesResponse : AmazonWebServiceResponse { public List<Entity> Entities { get; set; } = new List<Entity>(); }
    public class DetectKeyPhrasesRequest : AmazonWebServiceRequest { public string Text { get; set; } public string LanguageCode { get; set; } }
    public class KeyPhrase { public string Text { get; set; } public float? Score { get; set; } public int? BeginOffset { get; set; } public int? EndOffset { get; set; } }
    public class DetectKeyPhrasesResponse : AmazonWebServiceResponse { public List<KeyPhrase> KeyPhrases { get; set; } = new List<KeyPhrase>(); }
    public class ClassifyDocumentRequest : AmazonWebServiceRequest { public string Text { get; set; } public string EndpointArn { get; set; } }
    public class DocumentClass { public string Name { get; set; } public float? Score { get; set; } }
    public class ClassifyDocumentResponse : AmazonWebServiceResponse { public List<DocumentClass> Classes { get; set; } = new List<DocumentClass>(); }
}
