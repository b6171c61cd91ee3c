// Stand-in for AWSSDK.SageMakerRuntime (InvokeEndpoint) and the one type 007 Functions takes from AWSSDK.SageMaker
// (AmazonSageMakerException); neither is served here. InvokeEndpoint posts the body as is to
// <AWS_ENDPOINT_URL_SAGEMAKER_RUNTIME or AWS_ENDPOINT_URL>/endpoints/<name>/invocations and returns the reply body.
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using Amazon.Runtime;
using Amazon.StandIn;
using Amazon.SageMakerRuntime.Model;

namespace Amazon.SageMaker
{
    /// <summary>
    /// Supplies the SageMaker exception base and an InvokeEndpoint client that posts raw bytes and
    /// wraps the reply.
    /// </summary>
    public class AmazonSageMakerException : AmazonServiceException
    {
        public AmazonSageMakerException(string message) : base(message) { }
        public AmazonSageMakerException(string message, HttpStatusCode status) : base(message, null, ErrorType.Unknown, null, null, status) { }
    }
}

namespace Amazon.SageMakerRuntime
{
    /// <summary>
    /// This derives from AmazonSageMakerException, unlike the SDK's, which derives from
    /// AmazonServiceException, so catching the former here also catches runtime errors.
    /// </summary>
    public class AmazonSageMakerRuntimeException : Amazon.SageMaker.AmazonSageMakerException
    {
        public AmazonSageMakerRuntimeException(string message, HttpStatusCode status) : base(message, status) { }
    }

    public class AmazonSageMakerRuntimeClient : IDisposable
    {
        public AmazonSageMakerRuntimeClient(AWSCredentials credentials, RegionEndpoint region) { }
        public async Task<InvokeEndpointResponse> InvokeEndpointAsync(InvokeEndpointRequest request, CancellationToken cancellationToken = default)
        {
            var content = new ByteArrayContent(request.Body?.ToArray() ?? new byte[0]);
            if (!string.IsNullOrEmpty(request.ContentType)) content.Headers.ContentType = MediaTypeHeaderValue.Parse(request.ContentType);
            using var resp = await AwsJsonTransport.SendRawAsync("SageMaker_Runtime", HttpMethod.Post, "/endpoints/" + Uri.EscapeDataString(request.EndpointName ?? "") + "/invocations",
                content, (m, c) => new AmazonSageMakerRuntimeException(m, c), TimeSpan.FromSeconds(100), cancellationToken).ConfigureAwait(false);
            var bytes = await resp.Content.ReadAsByteArrayAsync().ConfigureAwait(false);
            return new InvokeEndpointResponse { Body = new MemoryStream(bytes), ContentType = resp.Content.Headers.ContentType?.ToString(), HttpStatusCode = resp.StatusCode };
        }
        public void Dispose() { }
    }
}

namespace Amazon.SageMakerRuntime.Model
{
    public class InvokeEndpointRequest : AmazonWebServiceRequest { public string EndpointName { get; set; } public string ContentType { get; set; } public MemoryStream Body { get; set; } }
    public class InvokeEndpointResponse : AmazonWebServiceResponse { public MemoryStream Body { get; set; } public string ContentType { get; set; } }
}
