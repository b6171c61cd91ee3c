// Stand-in for AWSSDK.BedrockRuntime (Amazon Bedrock Runtime client), not served here: Converse as 007 Functions
// calls it. The call goes as REST-JSON (POST /model/<modelId>/converse) to AWS_ENDPOINT_URL_BEDROCK_RUNTIME or
// AWS_ENDPOINT_URL (see AWSSDK.StandInTransport.cs), with the config's timeout and retry count.
using System.Net;
using System.Net.Http;
using Amazon.Runtime;
using Amazon.StandIn;
using Amazon.BedrockRuntime.Model;

namespace Amazon.BedrockRuntime
{
    /// <summary>
    /// Imitates the Bedrock Runtime client for Converse only: ConverseAsync sends messages, system
    /// blocks and inference settings as camelCase JSON through AwsJsonTransport and repeats failed
    /// calls itself.
    /// </summary>
    public class AmazonBedrockRuntimeException : AmazonServiceException
    {
        public AmazonBedrockRuntimeException(string message) : base(message) { }
        public AmazonBedrockRuntimeException(string message, HttpStatusCode status) : base(message, null, ErrorType.Unknown, null, null, status) { }
    }

    public class ConversationRole : ConstantClass
    {
        public static readonly ConversationRole User = new ConversationRole("user"), Assistant = new ConversationRole("assistant");
        public ConversationRole(string value) : base(value) { }
    }

    public class ImageFormat : ConstantClass
    {
        public static readonly ImageFormat Png = new ImageFormat("png"), Jpeg = new ImageFormat("jpeg"), Gif = new ImageFormat("gif"), Webp = new ImageFormat("webp");
        public ImageFormat(string value) : base(value) { }
    }

    public class DocumentFormat : ConstantClass
    {
        public static readonly DocumentFormat Pdf = new DocumentFormat("pdf"), Txt = new DocumentFormat("txt"), Csv = new DocumentFormat("csv"),
            Doc = new DocumentFormat("doc"), Docx = new DocumentFormat("docx"), Xls = new DocumentFormat("xls"), Xlsx = new DocumentFormat("xlsx"),
            Html = new DocumentFormat("html"), Md = new DocumentFormat("md");
        public DocumentFormat(string value) : base(value) { }
        public static implicit operator DocumentFormat(string value) => value == null ? null : new DocumentFormat(value);
    }

    public class AmazonBedrockRuntimeConfig
    {
        public RegionEndpoint RegionEndpoint { get; set; }
        public TimeSpan? Timeout { get; set; }
        public int MaxErrorRetry { get; set; } = 4;
        public RequestRetryMode RetryMode { get; set; }
    }

    public class AmazonBedrockRuntimeClient : IDisposable
    {
        readonly AmazonBedrockRuntimeConfig _config;
        /// <summary>
        /// Credentials and RegionEndpoint are never read, whereas the SDK would sign with the
        /// credentials and, with no endpoint setting, use the region's endpoint.
        /// </summary>
        public AmazonBedrockRuntimeClient(AWSCredentials credentials, AmazonBedrockRuntimeConfig config) { _config = config ?? new AmazonBedrockRuntimeConfig(); }

        public async Task<ConverseResponse> ConverseAsync(ConverseRequest request, CancellationToken cancellationToken = default)
        {
            var body = new { messages = request.Messages, system = request.System, inferenceConfig = request.InferenceConfig };
            // Retries only status 429 and 5xx, waiting 200 ms times the attempt number and
            // ignoring RetryMode; MaxErrorRetry 4 gives up to five attempts with 2000 ms of
            // waiting.
            for (int attempt = 0; ; attempt++)
            {
                try
                {
                    return await AwsJsonTransport.InvokeRestAsync<ConverseResponse>("Bedrock_Runtime", HttpMethod.Post, "/model/" + Uri.EscapeDataString(request.ModelId ?? "") + "/converse",
                        body, (m, c) => new AmazonBedrockRuntimeException(m, c), _config.Timeout ?? TimeSpan.FromSeconds(100), cancellationToken).ConfigureAwait(false);
                }
                catch (AmazonBedrockRuntimeException ex) when (attempt < _config.MaxErrorRetry && ((int)ex.StatusCode == 429 || (int)ex.StatusCode >= 500))
                {
                    await Task.Delay(200 * (attempt + 1), cancellationToken).ConfigureAwait(false);
                }
            }
        }
        public void Dispose() { }
    }
}

namespace Amazon.BedrockRuntime.Model
{
    public class ImageSource { public MemoryStream Bytes { get; set; } }
    public class ImageBlock { public ImageFormat Format { get; set; } public ImageSource Source { get; set; } }
    public class DocumentSource { public MemoryStream Bytes { get; set; } }
    public class DocumentBlock { public string Name { get; set; } public DocumentFormat Format { get; set; } public DocumentSource Source { get; set; } }
    public class ContentBlock { public string Text { get; set; } public ImageBlock Image { get; set; } public DocumentBlock Document { get; set; } }
    public class SystemContentBlock { public string Text { get; set; } }
    public class Message { public ConversationRole Role { get; set; } public List<ContentBlock> Content { get; set; } = new List<ContentBlock>(); }
    public class InferenceConfiguration { public int? MaxTokens { get; set; } public float? Temperature { get; set; } public float? TopP { get; set; } }
    public class ConverseRequest : AmazonWebServiceRequest
    {
        public string ModelId { get; set; }
        public List<Message> Messages { get; set; } = new List<Message>();
        public List<SystemContentBlock> System { get; set; }
        public InferenceConfiguration InferenceConfig { get; set; }
    }
    public class ConverseOutput { public Message Message { get; set; } }
    public class TokenUsage { public int? InputTokens { get; set; } public int? OutputTokens { get; set; } public int? TotalTokens { get; set; } }
    public class ConverseResponse : AmazonWebServiceResponse { public ConverseOutput Output { get; set; } public string StopReason { get; set; } public TokenUsage Usage { get; set; } }
}
