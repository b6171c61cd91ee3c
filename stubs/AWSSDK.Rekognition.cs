// Stand-in for AWSSDK.Rekognition (Amazon Rekognition client), not served here: DetectLabels and DetectFaces as
// 007 Functions calls them. Calls go as AWS JSON 1.1 to AWS_ENDPOINT_URL_REKOGNITION or AWS_ENDPOINT_URL
// (see AWSSDK.StandInTransport.cs).
using System.Net;
using Amazon.Runtime;
using Amazon.StandIn;
using Amazon.Rekognition.Model;

namespace Amazon.Rekognition
{
    /// <summary>
    /// Imitates the Rekognition client for DetectLabels and DetectFaces, sent as AWS JSON 1.1
    /// requests with target prefix RekognitionService; Image.Bytes travels base64-encoded.
    /// </summary>
    public class AmazonRekognitionException : AmazonServiceException
    {
        public AmazonRekognitionException(string message) : base(message) { }
        public AmazonRekognitionException(string message, HttpStatusCode status) : base(message, null, ErrorType.Unknown, null, null, status) { }
    }

    public class GenderType : ConstantClass
    {
        public static readonly GenderType Male = new GenderType("Male"), Female = new GenderType("Female");
        public GenderType(string value) : base(value) { }
    }

    public class AmazonRekognitionClient : IDisposable
    {
        /// <summary>
        /// Credentials and region are ignored, and unlike the SDK client no call is retried.
        /// </summary>
        public AmazonRekognitionClient(AWSCredentials credentials, RegionEndpoint region) { }
        static Exception Err(string m, HttpStatusCode c) => new AmazonRekognitionException(m, c);
        public Task<DetectLabelsResponse> DetectLabelsAsync(DetectLabelsRequest request, CancellationToken cancellationToken = default)
            => AwsJsonTransport.InvokeJson11Async<DetectLabelsResponse>("Rekognition", "RekognitionService", "DetectLabels", request, Err, cancellationToken);
        public Task<DetectFacesResponse> DetectFacesAsync(DetectFacesRequest request, CancellationToken cancellationToken = default)
            => AwsJsonTransport.InvokeJson11Async<DetectFacesResponse>("Rekognition", "RekognitionService", "DetectFaces", request, Err, cancellationToken);
        public void Dispose() { }
    }
}

namespace Amazon.Rekognition.Model
{
    public class Image { public MemoryStream Bytes { get; set; } }
    public class BoundingBox { public float? Height { get; set; } public float? Left { get; set; } public float? Top { get; set; } public float? Width { get; set; } }
    public class DetectLabelsRequest : AmazonWebServiceRequest { public Image Image { get; set; } public long? MaxLabels { get; set; } public float? MinConfidence { get; set; } }
    public class DetectLabelsResponse : AmazonWebServiceResponse { public List<Label> Labels { get; set; } = new List<Label>(); }
    public class Label { public string Name { get; set; } public float? Confidence { get; set; } public List<Instance> Instances { get; set; } = new List<Instance>(); }
    public class Instance { public BoundingBox BoundingBox { get; set; } public float? Confidence { get; set; } }
    public class DetectFacesRequest : AmazonWebServiceRequest { public Image Image { get; set; } public List<string> Attributes { get; set; } }
    public class DetectFacesResponse : AmazonWebServiceResponse { public List<FaceDetail> FaceDetails { get; set; } = new List<FaceDetail>(); }
    public class AgeRange { public int? High { get; set; } public int? Low { get; set; } }
    public class Gender { public GenderType Value { get; set; } public float? Confidence { get; set; } }
    public class Sunglasses { public bool? Value { get; set; } public float? Confidence { get; set; } }
    public class Eyeglasses { public bool? Value { get; set; } public float? Confidence { get; set; } }
    public class MouthOpen { public bool? Value { get; set; } public float? Confidence { get; set; } }
    public class Smile { public bool? Value { get; set; } public float? Confidence { get; set; } }
    public class Beard { public bool? Value { get; set; } public float? Confidence { get; set; } }
    public class Emotion { public string Type { get; set; } public float? Confidence { get; set; } }
    public class FaceDetail
    {
        public BoundingBox BoundingBox { get; set; }
        public float? Confidence { get; set; }
        public AgeRange AgeRange { get; set; }
        public Gender Gender { get; set; }
        public Sunglasses Sunglasses { get; set; }
        public Eyeglasses Eyeglasses { get; set; }
        public MouthOpen MouthOpen { get; set; }
        public Smile Smile { get; set; }
        public Beard Beard { get; set; }
        public List<Emotion> Emotions { get; set; } = new List<Emotion>();
    }
}
