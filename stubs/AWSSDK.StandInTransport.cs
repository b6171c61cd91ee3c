// Stand-in: shared transport of the AWS service stand-ins in this folder (AWSSDK.Textract, .Rekognition,
// .Comprehend, .SageMakerRuntime, .Bedrock, .BedrockRuntime are not served by the package registry here).
// A call goes as JSON over HTTP to the endpoint the setting names, as the real SDK reads it:
// environment variable AWS_ENDPOINT_URL_<SERVICE> or AWS_ENDPOINT_URL (point it at a stand-in server on this machine).
// Requests are not signed. Without a setting the call fails with the service's exception.
using System.Net;
using System.Net.Http;
using System.Reflection;
using System.Text;
using Amazon.Runtime;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Serialization;

namespace Amazon.StandIn
{
    public static class AwsJsonTransport
    {
        public static string EndpointFor(string service)
        {
            var url = Environment.GetEnvironmentVariable("AWS_ENDPOINT_URL_" + service.ToUpperInvariant().Replace(' ', '_'));
            if (string.IsNullOrEmpty(url)) url = Environment.GetEnvironmentVariable("AWS_ENDPOINT_URL");
            return string.IsNullOrEmpty(url) ? null : url.TrimEnd('/');
        }

        public static JsonSerializerSettings Settings(bool camelCase) => new JsonSerializerSettings
        {
            NullValueHandling = NullValueHandling.Ignore,
            ContractResolver = camelCase ? new CamelCasePropertyNamesContractResolver() : new DefaultContractResolver(),
            Converters = { new StreamBase64Converter(), new ConstantClassConverter() }
        };

        /// <summary>AWS JSON 1.1 call: POST / with X-Amz-Target "prefix.Operation".</summary>
        public static async Task<TResponse> InvokeJson11Async<TResponse>(string service, string targetPrefix, string operation, object request,
            Func<string, HttpStatusCode, Exception> error, CancellationToken ct = default) where TResponse : AmazonWebServiceResponse, new()
        {
            var content = new StringContent(JsonConvert.SerializeObject(request, Settings(false)), Encoding.UTF8, "application/x-amz-json-1.1");
            content.Headers.Add("X-Amz-Target", targetPrefix + "." + operation);
            return await SendAsync<TResponse>(service, HttpMethod.Post, "/", content, false, error, TimeSpan.FromSeconds(100), ct).ConfigureAwait(false);
        }

        /// <summary>REST-JSON call (Bedrock): path and verb given, camelCase members.</summary>
        public static async Task<TResponse> InvokeRestAsync<TResponse>(string service, HttpMethod method, string path, object body,
            Func<string, HttpStatusCode, Exception> error, TimeSpan timeout, CancellationToken ct = default) where TResponse : AmazonWebServiceResponse, new()
        {
            HttpContent content = body == null ? null : new StringContent(JsonConvert.SerializeObject(body, Settings(true)), Encoding.UTF8, "application/json");
            return await SendAsync<TResponse>(service, method, path, content, true, error, timeout, ct).ConfigureAwait(false);
        }

        public static async Task<HttpResponseMessage> SendRawAsync(string service, HttpMethod method, string path, HttpContent content,
            Func<string, HttpStatusCode, Exception> error, TimeSpan timeout, CancellationToken ct)
        {
            var endpoint = EndpointFor(service) ?? throw error("No endpoint is set for " + service + " (AWS_ENDPOINT_URL_" + service.ToUpperInvariant() + " or AWS_ENDPOINT_URL).", HttpStatusCode.ServiceUnavailable);
            using var http = new HttpClient { Timeout = timeout };
            var msg = new HttpRequestMessage(method, endpoint + path) { Content = content };
            HttpResponseMessage resp;
            // A failed send or an error status ends the call at once in this stub; the AWS SDK
            // retries network failures, throttling and server errors a few times by default before
            // it throws.
            try { resp = await http.SendAsync(msg, ct).ConfigureAwait(false); }
            catch (HttpRequestException ex) { throw error(service + ": " + ex.Message, HttpStatusCode.ServiceUnavailable); }
            if (!resp.IsSuccessStatusCode)
            {
                var text = resp.Content == null ? "" : await resp.Content.ReadAsStringAsync().ConfigureAwait(false);
                string message = text;
                // Only the message is read from an error body. The AWS SDK also reads the error
                // code (the "__type" member or the x-amzn-ErrorType header) and throws the
                // matching exception subclass. Here every failure becomes the exception that the
                // caller's error function builds.
                try { var jo = JObject.Parse(text); message = (string)(jo["message"] ?? jo["Message"]) ?? text; } catch { }
                throw error(message, resp.StatusCode);
            }
            return resp;
        }

        static async Task<TResponse> SendAsync<TResponse>(string service, HttpMethod method, string path, HttpContent content, bool camelCase,
            Func<string, HttpStatusCode, Exception> error, TimeSpan timeout, CancellationToken ct) where TResponse : AmazonWebServiceResponse, new()
        {
            using var resp = await SendRawAsync(service, method, path, content, error, timeout, ct).ConfigureAwait(false);
            var text = await resp.Content.ReadAsStringAsync().ConfigureAwait(false);
            var result = string.IsNullOrWhiteSpace(text) ? new TResponse() : JsonConvert.DeserializeObject<TResponse>(text, Settings(camelCase)) ?? new TResponse();
            // Only HttpStatusCode is set. The SDK also fills ResponseMetadata (request id) and
            // ContentLength, which stay unset here.
            result.HttpStatusCode = resp.StatusCode;
            return result;
        }
    }

    /// <summary>Blob members (MemoryStream) travel as base64, as in the AWS protocols.</summary>
    public sealed class StreamBase64Converter : JsonConverter
    {
        public override bool CanConvert(Type t) => typeof(Stream).IsAssignableFrom(t);
        public override object ReadJson(JsonReader reader, Type t, object existing, JsonSerializer s)
            => reader.TokenType == JsonToken.Null ? null : new MemoryStream(Convert.FromBase64String((string)reader.Value));
        public override void WriteJson(JsonWriter writer, object value, JsonSerializer s)
        {
            var st = (Stream)value;
            if (st is MemoryStream ms) { writer.WriteValue(Convert.ToBase64String(ms.ToArray())); return; }
            using var copy = new MemoryStream(); st.CopyTo(copy); writer.WriteValue(Convert.ToBase64String(copy.ToArray()));
        }
    }

    /// <summary>SDK string enums (ConstantClass) travel as their plain string value.</summary>
    public sealed class ConstantClassConverter : JsonConverter
    {
        public override bool CanConvert(Type t) => typeof(ConstantClass).IsAssignableFrom(t);
        public override object ReadJson(JsonReader reader, Type t, object existing, JsonSerializer s)
            => reader.TokenType == JsonToken.Null ? null : Activator.CreateInstance(t, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null, new object[] { reader.Value?.ToString() }, null);
        public override void WriteJson(JsonWriter writer, object value, JsonSerializer s) => writer.WriteValue(((ConstantClass)value).Value);
    }
}
