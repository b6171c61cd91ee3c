/*
 * Wraps Amazon Bedrock access in static helpers that return a success flag or a response object
 * instead of throwing. The create-client methods load credentials and a region through
 * ckAWS.GetCredentials and build either the management client, used to list models, or the runtime
 * client, used by Converse. Converse validates its arguments, checks a result cache and a cost
 * guardian, packs the prompt and any image or document files into one user message, and makes a
 * blocking call to the model. It then records token usage, stores text-only results in the cache
 * and can log an audit line.
 */
using Amazon;
using Amazon.Bedrock;
using Amazon.Bedrock.Model;
using Amazon.Runtime;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Threading.Tasks;

using Amazon.BedrockRuntime;
using Amazon.BedrockRuntime.Model;

namespace Functions
{
    public static class ckAwsBedrock
    {
        /// <summary>
        /// Returns false with errMsg set when credential lookup fails or anything throws; on
        /// success bedRockClient holds a new client that the caller must dispose.
        /// </summary>
        public static bool CreateClient(string secFile, ref AmazonBedrockClient bedRockClient, ref string errMsg)
        {
            try
            {
                var secDB = new Security.SecFileAmazon();
                secDB.getObject(secFile, true);

                // The region and credentials are handed by ref to ckAWS.GetCredentials, and the
                // client is built from whatever values they hold once it returns true.
                var rgEstFixed = RegionEndpoint.GetBySystemName("us-east-2");
                var credentials = new BasicAWSCredentials("", "");

                if (!ckAWS.GetCredentials(secFile, ref rgEstFixed, ref credentials, ref errMsg))
                    return false;

                bedRockClient = new AmazonBedrockClient(credentials, rgEstFixed);

                return true;
            }
            catch (Exception ex)
            {
                // Any exception, including one from credential loading, is turned into a false
                // return so that callers only need to check the flag.
                errMsg = "AwsBedrock.CreateClient " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Works like CreateClient but builds the runtime client that Converse uses, applying the
        /// caller's per-request timeout and retry count with the SDK's Standard retry mode.
        /// </summary>
        public static bool CreateClientRuntime(
            string secFile,
            ref AmazonBedrockRuntimeClient bedRockClient,
            int timeoutSec,
            int maxRetries,
            ref string errMsg)
        {
            try
            {
                var secDB = new Security.SecFileAmazon();
                secDB.getObject(secFile, true);

                var rgEstFixed = RegionEndpoint.GetBySystemName("us-east-2");
                var credentials = new BasicAWSCredentials("", "");

                if (!ckAWS.GetCredentials(secFile, ref rgEstFixed, ref credentials, ref errMsg))
                    return false;

                // Timeout is in seconds, so timeoutSec = 120 gives a two-minute limit per attempt,
                // and MaxErrorRetry = 3 allows up to three retries after the first failure.
                var config = new AmazonBedrockRuntimeConfig
                {
                    RegionEndpoint = rgEstFixed,
                    Timeout = TimeSpan.FromSeconds(timeoutSec),
                    MaxErrorRetry = maxRetries,
                    RetryMode = Amazon.Runtime.RequestRetryMode.Standard
                };

                bedRockClient = new AmazonBedrockRuntimeClient(credentials, config);

                return true;
            }
            catch (Exception ex)
            {
                // Uses the same error prefix as CreateClient, so the message text alone does not
                // show which kind of client failed.
                errMsg = "AwsBedrock.CreateClient " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Get service model listing.
        /// </summary>
        public static bool ListFoundationModelsSync(string secFile, ref string errMsg)
        {
            // Blocks the calling thread until the async listing finishes; the summaries are not
            // returned here, only printed by the async method.
            var rc = ListFoundationModelsAsync(secFile).GetAwaiter().GetResult();
            if (rc.Success) return true;

            errMsg = rc.Error;
            return false;
        }

        /// <summary>
        /// The result's Object holds the list of foundation model summaries when the service
        /// answers with HTTP 200. Only AmazonBedrockException is caught, so other exceptions from
        /// the call reach the caller.
        /// </summary>
        public static async Task<ckAWSResponse> ListFoundationModelsAsync(string secFile)
        {
            var errMsg = "";

            try
            {
                AmazonBedrockClient? awsAmazonBedrockClient = null;

                // CreateClient fills errMsg on failure, and that text is passed back unchanged in
                // the response.
                if (!CreateClient(secFile, ref awsAmazonBedrockClient, ref errMsg))
                {
                    //Not created
                    return new ckAWSResponse { Success = false, Error = errMsg };
                }

                // The using block disposes the client on every return path inside it.
                using (var client = awsAmazonBedrockClient)
                {
                    var modelsResponse = await client.ListFoundationModelsAsync(new ListFoundationModelsRequest());

                    // A non-OK status returns Success = false with errMsg still empty, because no
                    // exception text was set.
                    if (modelsResponse?.HttpStatusCode == HttpStatusCode.OK)
                    {
                        // Each summary is written to the console before the same list is returned
                        // to the caller.
                        foreach (var modelSummary in modelsResponse.ModelSummaries)
                        {
                            PrintModelInfo(modelSummary);
                        }

                        return new ckAWSResponse { Success = true, Error = errMsg, Object = modelsResponse.ModelSummaries };
                    }
                    else
                    {
                        return new ckAWSResponse { Success = false, Error = errMsg };
                    }
                }
            }
            catch (AmazonBedrockException ex)
            {
                errMsg = "AwsBedrock.GetModelList " + ex.Message;

                //Not created
                return new ckAWSResponse { Success = false, Error = errMsg };
            }
        }

        /// <summary>
        /// Returns custom model summaries in Object on HTTP 200. It uses the same client setup and
        /// error handling as ListFoundationModelsAsync but prints nothing.
        /// </summary>
        public static async Task<ckAWSResponse> ListCustomModelsAsync(string secFile)
        {
            var errMsg = "";

            try
            {
                AmazonBedrockClient? awsAmazonBedrockClient = null;

                if (!CreateClient(secFile, ref awsAmazonBedrockClient, ref errMsg))
                {
                    return new ckAWSResponse { Success = false, Error = errMsg };
                }

                // The using declaration disposes the client when the method returns.
                using var client = awsAmazonBedrockClient;

                var modelsResponse = await client.ListCustomModelsAsync(new ListCustomModelsRequest());

                if (modelsResponse?.HttpStatusCode == HttpStatusCode.OK)
                {
                    return new ckAWSResponse
                    {
                        Success = true,
                        Error = errMsg,
                        Object = modelsResponse.ModelSummaries
                    };
                }

                return new ckAWSResponse { Success = false, Error = errMsg };
            }
            catch (AmazonBedrockException ex)
            {
                errMsg = "AwsBedrock.GetModelList " + ex.Message;
                return new ckAWSResponse { Success = false, Error = errMsg };
            }
        }

        /// <summary>
        /// Maps a file extension, lower-cased first, to the Bedrock document-format string and
        /// returns null for anything else. For example, "Report.PDF" gives ".pdf" and then the Pdf
        /// value, while ".rtf" gives null, which Converse reports as an unsupported file.
        /// </summary>
        private static string? DetectDocumentFormat(string filePath)
        {
            var ext = Path.GetExtension(filePath)?.ToLowerInvariant();

            return ext switch
            {
                ".pdf" => Amazon.BedrockRuntime.DocumentFormat.Pdf.Value,
                ".txt" => Amazon.BedrockRuntime.DocumentFormat.Txt.Value,
                ".csv" => Amazon.BedrockRuntime.DocumentFormat.Csv.Value,
                ".doc" => Amazon.BedrockRuntime.DocumentFormat.Doc.Value,
                ".docx" => Amazon.BedrockRuntime.DocumentFormat.Docx.Value,
                ".xls" => Amazon.BedrockRuntime.DocumentFormat.Xls.Value,
                ".xlsx" => Amazon.BedrockRuntime.DocumentFormat.Xlsx.Value,
                ".html" => Amazon.BedrockRuntime.DocumentFormat.Html.Value,
                ".md" => Amazon.BedrockRuntime.DocumentFormat.Md.Value,
                _ => null
            };
        }

        /// <summary>
        /// Builds a document name from the file name without its extension, keeping only letters,
        /// digits, hyphens, parentheses, square brackets and single spaces. It falls back to
        /// "document" whenever nothing usable remains.
        /// </summary>
        private static string SanitizeDocumentName(string filePath)
        {
            var rawName = Path.GetFileNameWithoutExtension(filePath);

            if (string.IsNullOrWhiteSpace(rawName))
                return "document";

            // Each disallowed character becomes a space. For example, "Q3_report.v2" first loses
            // ".v2" as its extension, and "Q3_report" then becomes "Q3 report".
            var normalized = Regex.Replace(rawName, @"[^A-Za-z0-9\-\(\)\[\] ]", " ");
            // Collapses the runs of spaces left by the previous replacement, so "a__b" becomes "a
            // b" and then "a b".
            normalized = Regex.Replace(normalized, @"\s{2,}", " ");
            normalized = normalized.Trim();

            // A name made only of disallowed characters, such as "___", ends up empty after the
            // trim and is replaced by "document".
            return string.IsNullOrWhiteSpace(normalized) ? "document" : normalized;
        }

        /// <summary>
        /// Sends one user turn to the model and returns the concatenated reply text, or Success =
        /// false with an error message. Argument errors are returned before any client is created,
        /// so they cost no guardian units.
        /// </summary>
        public static ckOpenAI.ckOpenAiResponse Converse(
            string secFile,
            string modelId,
            string prompt,
            List<string>? filePaths,
            int maxTokens,
            float? temperature = null,
            float? topP = null,
            string? systemPrompt = null)
        {
            int filesizeMb = 0;
            var sw = new Stopwatch();
            string errMsg = "";

            try
            {
                // 1. VALIDATION

                if (string.IsNullOrWhiteSpace(secFile))
                {
                    return new ckOpenAI.ckOpenAiResponse
                    {
                        Success = false,
                        Error = "AwsBedrock.Converse: secFile is required."
                    };
                }

                if (string.IsNullOrWhiteSpace(modelId))
                {
                    return new ckOpenAI.ckOpenAiResponse
                    {
                        Success = false,
                        Error = "AwsBedrock.Converse: modelId is required."
                    };
                }

                // An empty prompt is allowed only when at least one file is supplied, so the
                // message always has at least one content block.
                if (string.IsNullOrWhiteSpace(prompt))
                {
                    if (filePaths == null || filePaths.Count == 0)
                    {
                        return new ckOpenAI.ckOpenAiResponse
                        {
                            Success = false,
                            Error = "AwsBedrock.Converse: prompt or at least one file is required."
                        };
                    }
                }

                if (maxTokens <= 0)
                {
                    return new ckOpenAI.ckOpenAiResponse
                    {
                        Success = false,
                        Error = "AwsBedrock.Converse: maxTokens must be greater than zero."
                    };
                }

                // Only one sampling control may be set. Passing both temperature 0.5 and topP 0.9
                // is rejected here, before the range checks run.
                if (temperature.HasValue && topP.HasValue)
                {
                    return new ckOpenAI.ckOpenAiResponse
                    {
                        Success = false,
                        Error = "AwsBedrock.Converse: temperature and topP cannot both be specified."
                    };
                }

                if (temperature.HasValue)
                {
                    // The bounds are inclusive, so 0 and 1 are both accepted.
                    if (temperature.Value < 0 || temperature.Value > 1)
                    {
                        return new ckOpenAI.ckOpenAiResponse
                        {
                            Success = false,
                            Error = "AwsBedrock.Converse: temperature must be between 0 and 1."
                        };
                    }
                }

                if (topP.HasValue)
                {
                    if (topP.Value < 0 || topP.Value > 1)
                    {
                        return new ckOpenAI.ckOpenAiResponse
                        {
                            Success = false,
                            Error = "AwsBedrock.Converse: topP must be between 0 and 1."
                        };
                    }
                }

                // Ensure filePaths is not null
                filePaths ??= new List<string>();

                // File size validation
                if (filePaths.Count > 0)
                {
                    // The size limit defaults to 4 MB of total file size, and a configured value
                    // of 0 or less turns the check off.
                    ckConfig.ConfigGeneralSettingsGet("AWSBedrockMaxSizeFiles", out int maxFileSizeConfigured, 4);

                    // filesizeMb is the combined size of all listed files. It is also kept for the
                    // audit line written after a successful call.
                    if (!ckConfig.FileListSize(filePaths, out filesizeMb, ref errMsg))
                    {
                        return new ckOpenAI.ckOpenAiResponse { Success = false, Error = errMsg };
                    }

                    // For example, files totaling 6 MB under a 4 MB limit return
                    // "BedrockMaxSizeFiles exceeded: 6MB > 4MB".
                    if (maxFileSizeConfigured > 0 && filesizeMb > maxFileSizeConfigured)
                    {
                        return new ckOpenAI.ckOpenAiResponse
                        {
                            Success = false,
                            Error = $"BedrockMaxSizeFiles exceeded: {filesizeMb}MB > {maxFileSizeConfigured}MB"
                        };
                    }
                }

                // Cache check
                var extractionResults = new List<alreTra.ExtractionResult>();
                // The key holds every request setting except the files. A null value formats as
                // empty, so model "m", prompt "hi", no system prompt, 100 tokens and no
                // temperature or topP give "m|hi||100|||".
                var hashKey = $"{modelId}|{prompt}|{systemPrompt}|{maxTokens}|{temperature}|{topP}|";
                // The cache is read only for requests without files, because file contents are not
                // part of the key and two requests with different files would otherwise share a
                // result.
                if (filePaths == null || filePaths.Count == 0)
                {
                    // A hit returns the first cached entry's text straight away, skipping the
                    // guardian check, the client creation and the token accounting.
                    if (ckConfig.ExtractionCacheGet("AWSBedrock", hashKey, ref extractionResults))
                    {
                        return new ckOpenAI.ckOpenAiResponse { Success = true, Object = extractionResults[0].TextSolved, TextResult = extractionResults[0].TextSolved };
                    }
                }

                // Guardian check
                if (!ckConfig.GuardianCheck("AWSBedrock", 1))
                {
                    // The guardian is charged one unit per call that gets past validation and the
                    // cache.
                    return new ckOpenAI.ckOpenAiResponse { Success = false, Error = "AWSBedrock CostGuardian exceeded!" };
                }

                // Timeout config
                var timeoutSec = 120;
                // The local defaults are overwritten by the out parameters, so the values that
                // take effect are the config defaults passed as the third argument.
                ckConfig.ConfigGeneralSettingsGet("AWSBedrockTimeoutSec", out timeoutSec, 120);

                // Retry config
                var maxRetries = 3;
                ckConfig.ConfigGeneralSettingsGet("AWSBedrockMaxRetries", out maxRetries, 3);
                // A configured retry count of 0 or less is raised to 1, so the client always gets
                // at least one retry.
                if (maxRetries < 1) maxRetries = 1;

                // Create client
                AmazonBedrockRuntimeClient? awsAbrtClient = null;

                // The extra null test protects the using declaration below if creation reports
                // success without assigning a client.
                if (!CreateClientRuntime(
                        secFile,
                        ref awsAbrtClient,
                        timeoutSec,
                        maxRetries,
                        ref errMsg) || awsAbrtClient == null)
                {
                    return new ckOpenAI.ckOpenAiResponse
                    {
                        Success = false,
                        Error = errMsg
                    };
                }

                // Disposes the runtime client when Converse returns, after the finally block below
                // has disposed the streams.
                using var client = awsAbrtClient;

                // Content order is the prompt text first, followed by one block per file in list
                // order.
                var contentBlocks = new List<ContentBlock>();

                if (!string.IsNullOrWhiteSpace(prompt))
                {
                    contentBlocks.Add(new ContentBlock
                    {
                        Text = prompt
                    });
                }

                // Every stream given to a content block is collected here so that the finally
                // block can dispose it on every exit path, including the early returns inside the
                // loop.
                var memoryStreams = new List<MemoryStream>();

                try
                {
                    // Add optional file
                    if (filePaths != null && filePaths.Count > 0)
                    {
                        foreach (var filePath in filePaths)
                        {
                            // A blank or missing path fails the whole request, and the blocks
                            // built for earlier files are discarded.
                            if (string.IsNullOrWhiteSpace(filePath) || !File.Exists(filePath))
                            {
                                return new ckOpenAI.ckOpenAiResponse
                                {
                                    Success = false,
                                    Error = $"File not found: {filePath}"
                                };
                            }

                            string extension = Path.GetExtension(filePath).ToLowerInvariant();

                            if (IsImageFormat(extension))
                            {
                                byte[] bytes;
                                Amazon.BedrockRuntime.ImageFormat format;

                                // TIFF files are decoded with System.Drawing and re-encoded as
                                // PNG, because GetImageFormat has no TIFF mapping.
                                if (extension == ".tif" || extension == ".tiff")
                                {
                                    // This stream is disposed at the end of the branch, which is
                                    // safe because ToArray has already copied its bytes.
                                    using var ms = new MemoryStream();

                                    using (var src = System.Drawing.Image.FromFile(filePath))
                                    {
                                        src.Save(ms, System.Drawing.Imaging.ImageFormat.Png); // Bedrock-compatible
                                    }

                                    bytes = ms.ToArray();
                                    format = Amazon.BedrockRuntime.ImageFormat.Png;
                                }
                                else
                                {
                                    bytes = File.ReadAllBytes(filePath);
                                    format = GetImageFormat(extension);

                                    if (format == null)
                                    {
                                        return new ckOpenAI.ckOpenAiResponse
                                        {
                                            Success = false,
                                            Error = $"Unsupported image format: {filePath}"
                                        };
                                    }
                                }

                                // A new stream is wrapped around the byte array so that every
                                // image, whether converted or read directly, is handled the same
                                // way.
                                var imageStream = new MemoryStream(bytes);
                                memoryStreams.Add(imageStream);

                                contentBlocks.Add(new ContentBlock
                                {
                                    Image = new ImageBlock
                                    {
                                        Format = format,
                                        Source = new ImageSource
                                        {
                                            Bytes = imageStream
                                        }
                                    }
                                });
                            }
                            else
                            {
                                // Any extension that IsImageFormat rejects is treated as a
                                // document, and an unrecognised document extension ends the
                                // request.
                                var documentFormat = DetectDocumentFormat(filePath);

                                if (documentFormat == null)
                                {
                                    return new ckOpenAI.ckOpenAiResponse
                                    {
                                        Success = false,
                                        Error = $"Unsupported file format: {filePath}"
                                    };
                                }

                                var bytes = File.ReadAllBytes(filePath);
                                var stream = new MemoryStream(bytes);
                                memoryStreams.Add(stream);

                                contentBlocks.Add(new ContentBlock
                                {
                                    Document = new DocumentBlock
                                    {
                                        Name = SanitizeDocumentName(filePath),
                                        Format = documentFormat,
                                        Source = new DocumentSource
                                        {
                                            Bytes = stream
                                        }
                                    }
                                });
                            }
                        }
                    }

                    // Build inference config
                    var inferenceConfig = new InferenceConfiguration
                    {
                        MaxTokens = maxTokens
                    };

                    // Validation allows at most one of these two values, so the request carries
                    // temperature, topP or neither.
                    if (temperature.HasValue)
                    {
                        inferenceConfig.Temperature = temperature.Value;
                    }

                    if (topP.HasValue)
                    {
                        inferenceConfig.TopP = topP.Value;
                    }

                    // Build request
                    var converseRequest = new ConverseRequest
                    {
                        ModelId = modelId,
                        Messages = new List<Message>
                        {
                            new Message
                            {
                                // The request always holds exactly one user message with no
                                // earlier turns, so no conversation state is kept between calls.
                                Role = ConversationRole.User,
                                Content = contentBlocks
                            }
                        },
                        InferenceConfig = inferenceConfig
                    };

                    // System prompt (optional)
                    if (!string.IsNullOrWhiteSpace(systemPrompt))
                    {
                        // The system prompt travels separately from the user content and is left
                        // out entirely when blank.
                        converseRequest.System = new List<SystemContentBlock>
                        {
                            new SystemContentBlock
                            {
                                Text = systemPrompt
                            }
                        };
                    }

                    // Call
                    sw = Stopwatch.StartNew();
                    // The call runs synchronously on the caller's thread. The stopwatch measures
                    // only this call, retries included, and not the file preparation.
                    var response = client.ConverseAsync(converseRequest)
                        .GetAwaiter()
                        .GetResult();

                    sw.Stop();

                    if (response == null)
                    {
                        return new ckOpenAI.ckOpenAiResponse
                        {
                            Success = false,
                            Error = "AwsBedrock.Converse: null response"
                        };
                    }

                    // Extract text
                    var textResult = string.Join(
                        "",
                        response.Output?.Message?.Content?
                            .Where(x => !string.IsNullOrWhiteSpace(x.Text))
                            .Select(x => x.Text)
                            ?? Enumerable.Empty<string>()
                    );

                    // Concatenates the non-blank text parts with no separator. For example, parts
                    // "Hello " and "world" give "Hello world", and image or tool parts with no
                    // Text are skipped. A missing message yields an empty string, which is then
                    // reported as an empty response.
                    if (string.IsNullOrWhiteSpace(textResult))
                    {
                        // An empty reply is logged and returned as a failure, so it is never
                        // cached and never charged to the token guardians.
                        ckConfig.TrackLog("AwsBedrockConverse", 1, $"Empty response from model {modelId}");

                        return new ckOpenAI.ckOpenAiResponse
                        {
                            Success = false,
                            Error = $"AwsBedrock.Converse: Empty response returned by model '{modelId}'."
                        };
                    }

                    // Tokens
                    int tokenPrompt = response.Usage?.InputTokens ?? 0;
                    int tokenCompletion = response.Usage?.OutputTokens ?? 0;
                    // When Usage is null, both counts and the total are 0. Otherwise the total
                    // comes from TotalTokens rather than the sum, so input 120 and output 30 with
                    // TotalTokens 150 give 150, and an unset TotalTokens gives 0.
                    int tokenTotal = response.Usage == null ? tokenPrompt + tokenCompletion : response.Usage.TotalTokens.GetValueOrDefault();

                    // CostGuardian
                    ckConfig.GuardianCheck("AWSBedrockTokensInput", tokenPrompt);
                    // Input and output tokens are charged to separate guardian keys after the call
                    // has already completed.
                    ckConfig.GuardianCheck("AWSBedrockTokensOutput", tokenCompletion);

                    if (filePaths == null || filePaths.Count == 0)
                    {
                        // Cache
                        extractionResults.Add(new alreTra.ExtractionResult { TextSolved = textResult });
                        // Stores a one-entry list, which matches the read path that returns
                        // extractionResults[0]. As with the read, only requests without files are
                        // cached.
                        ckConfig.ExtractionCacheSet("AWSBedrock", hashKey, extractionResults);
                    }

                    // Tracking
                    if (ckConfig.ConfigGeneralSettingsExists("|AWSBedrockTrackConsumption|"))
                    {
                        // Logged only when the general settings contain the marker with its
                        // surrounding pipes. The line records token counts, file count, total file
                        // size and call duration.
                        var auditMsg =
                            $"[Bedrock] SecFile: {secFile} | Model: {modelId} | Prompt: {tokenPrompt} | Completion: {tokenCompletion} | Total: {tokenTotal} | Files: {filePaths.Count} | FilesSize(Mb): {filesizeMb} | ElapsedMs: {sw.ElapsedMilliseconds}";
                        DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSBEDROCK_TOKENS", modelId, 1, 1, auditMsg);
                    }

                    // The text is returned in both Object and TextResult. The total token count
                    // appears only in the audit line.
                    return new ckOpenAI.ckOpenAiResponse
                    {
                        Success = true,
                        Object = textResult,
                        TextResult = textResult,
                        tokenPrompt = tokenPrompt,
                        tokenCompletion = tokenCompletion
                    };
                }
                catch (AmazonBedrockRuntimeException ex)
                {
                    // Service errors such as throttling, validation or access failures are logged
                    // and returned with the model id. The finally block still disposes the
                    // streams.
                    ckConfig.TrackLog("AwsBedrockConverse", 1, $"BedrockException: {ex.Message}");

                    return new ckOpenAI.ckOpenAiResponse
                    {
                        Success = false,
                        Error = $"AwsBedrock.Converse: Can't invoke '{modelId}'. Reason: {ex.Message}"
                    };
                }
                finally
                {
                    // Dispose streams
                    foreach (var ms in memoryStreams)
                    {
                        // Dispose errors are swallowed so that one failing stream cannot stop the
                        // others from being released or replace the method's result.
                        try { ms?.Dispose(); } catch { }
                    }
                }
            }
            catch (Exception ex)
            {
                // Catches everything else, such as file read errors, image decoding failures,
                // config errors and errors raised while the client is created, and returns it as
                // an unexpected error.
                ckConfig.TrackLog("AwsBedrockConverse", 1, ex.Message);

                return new ckOpenAI.ckOpenAiResponse
                {
                    Success = false,
                    Error = $"AwsBedrock.Converse: Unexpected error. Reason: {ex.Message}"
                };
            }
        }

        /// <summary>
        /// Expects a lower-cased extension that includes the dot, as Converse passes it. TIFF
        /// counts as an image here because Converse converts it to PNG before it reaches
        /// GetImageFormat.
        /// </summary>
        private static bool IsImageFormat(string extension)
        {
            return extension == ".png" ||
                   extension == ".jpg" ||
                   extension == ".jpeg" ||
                   extension == ".gif" ||
                   extension == ".webp" ||
                   extension == ".tif" ||
                   extension == ".tiff";
        }

        /// <summary>
        /// Returns null for any extension outside PNG, JPEG, GIF and WebP, and TIFF is one of them,
        /// so TIFF files must be converted first.
        /// </summary>
        private static Amazon.BedrockRuntime.ImageFormat? GetImageFormat(string extension)
        {
            return extension switch
            {
                ".png" => Amazon.BedrockRuntime.ImageFormat.Png,
                ".jpg" or ".jpeg" => Amazon.BedrockRuntime.ImageFormat.Jpeg,
                ".gif" => Amazon.BedrockRuntime.ImageFormat.Gif,
                ".webp" => Amazon.BedrockRuntime.ImageFormat.Webp,
                _ => null // unsupported
            };
        }

        static void PrintModelInfo(FoundationModelSummary modelSummary)
        {
            // Writes one line per model, joining each list property with commas, for example
            // "model-id, Customization: ..., Stream: ..., Input: TEXT, IMAGE, Output: TEXT".
            Console.WriteLine(
                $"{modelSummary.ModelId}, " +
                $"Customization: {string.Join(", ", modelSummary.CustomizationsSupported)}, " +
                $"Stream: {modelSummary.ResponseStreamingSupported}, " +
                $"Input: {string.Join(", ", modelSummary.InputModalities)}, " +
                $"Output: {string.Join(", ", modelSummary.OutputModalities)}");
        }

    }
}
