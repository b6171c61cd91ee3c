// Stand-in for AWSSDK.Bedrock (Amazon Bedrock control-plane client), not served here: ListFoundationModels and
// ListCustomModels as 007 Functions calls them. Calls go as REST-JSON (GET /foundation-models, GET /custom-models)
// to AWS_ENDPOINT_URL_BEDROCK or AWS_ENDPOINT_URL (see AWSSDK.StandInTransport.cs).
using System.Net;
using System.Net.Http;
using Amazon.Runtime;
using Amazon.StandIn;
using Amazon.Bedrock.Model;

namespace Amazon.Bedrock
{
    public class AmazonBedrockException : AmazonServiceException
    {
        public AmazonBedrockException(string message) : base(message) { }
        public AmazonBedrockException(string message, HttpStatusCode status) : base(message, null, ErrorType.Unknown, null, null, status) { }
    }

    public class AmazonBedrockClient : IDisposable
    {
        /// <summary>
        /// In this stub the credentials and region are ignored, while the AWS SDK client uses them
        /// to sign requests and pick the endpoint.
        /// </summary>
        public AmazonBedrockClient(AWSCredentials credentials, RegionEndpoint region) { }
        static Exception Err(string m, HttpStatusCode c) => new AmazonBedrockException(m, c);
        /// <summary>
        /// This stub ignores the request, whereas the SDK client sends the request's filters.
        /// </summary>
        public Task<ListFoundationModelsResponse> ListFoundationModelsAsync(ListFoundationModelsRequest request, CancellationToken cancellationToken = default)
            => AwsJsonTransport.InvokeRestAsync<ListFoundationModelsResponse>("Bedrock", HttpMethod.Get, "/foundation-models", null, Err, TimeSpan.FromSeconds(100), cancellationToken);
        public Task<ListCustomModelsResponse> ListCustomModelsAsync(ListCustomModelsRequest request, CancellationToken cancellationToken = default)
            => AwsJsonTransport.InvokeRestAsync<ListCustomModelsResponse>("Bedrock", HttpMethod.Get, "/custom-models", null, Err, TimeSpan.FromSeconds(100), cancellationToken);
        /// <summary>
        /// Dispose does nothing in this stub.
        /// </summary>
        public void Dispose() { }
    }
}

namespace Amazon.Bedrock.Model
{
    public class ListFoundationModelsRequest : AmazonWebServiceRequest { }
    public class ListCustomModelsRequest : AmazonWebServiceRequest { }
    public class FoundationModelSummary
    {
        public string ModelArn { get; set; }
        public string ModelId { get; set; }
        public string ModelName { get; set; }
        public string ProviderName { get; set; }
        public List<string> CustomizationsSupported { get; set; } = new List<string>();
        public List<string> InputModalities { get; set; } = new List<string>();
        public List<string> OutputModalities { get; set; } = new List<string>();
        public bool? ResponseStreamingSupported { get; set; }
    }
    public class CustomModelSummary { public string ModelArn { get; set; } public string ModelName { get; set; } public string BaseModelArn { get; set; } public string BaseModelName { get; set; } }
    public class ListFoundationModelsResponse : AmazonWebServiceResponse { public List<FoundationModelSummary> ModelSummaries { get; set; } = new List<FoundationModelSummary>(); }
    public class ListCustomModelsResponse : AmazonWebServiceResponse { public List<CustomModelSummary> ModelSummaries { get; set; } = new List<CustomModelSummary>(); }
}
