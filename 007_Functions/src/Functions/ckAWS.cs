/*
 * Wraps Amazon S3, Textract, Rekognition, Comprehend and SageMaker behind static helpers that
 * return a ckAWSResponse holding Success, Error and an Object result. Most of these have a bool
 * Sync twin that blocks on the async method and copies the result or the error into ref
 * parameters. Every Textract, Rekognition, Comprehend and SageMaker method resolves its region and
 * keys through GetCredentials, which reads a SecFile and consults a ckConfig guard; the S3 helpers
 * instead build a client straight from a SecFile or from raw keys. Textract and Rekognition
 * results are mapped onto a CkRecoPage of lines and words whose boxes are scaled by 10000 and can
 * be saved to a file, while Comprehend entity and key-phrase results are cached through ckConfig.
 * After a successful service call each of these methods calls ckConfig.GuardianCheck with its own
 * key, and their failures are logged through DralanexTrackLog and returned rather than thrown.
 */
using DraviVo;
using System.IO;
using System.Threading.Tasks;
using Amazon;
using Amazon.S3;
using Amazon.S3.Transfer;
using Amazon.S3.Model;
using Amazon.Textract;
using Amazon.Textract.Model;
using Amazon.Rekognition;
using Amazon.Rekognition.Model;
using Amazon.Runtime;
using Amazon.Runtime.CredentialManagement;
using Amazon.Comprehend;
using Amazon.Comprehend.Model;
using System;
using System.Text;
using System.Collections.Generic;
using Amazon.SageMakerRuntime;
using Amazon.SageMakerRuntime.Model;
using prireVia.ML;
using Functions.Security;

namespace Functions
{
    public static class ckAWS
    {
        /// <summary>
        /// Collects the SystemName of each region the SDK enumerates, for example "us-east-2". That
        /// is the form GetCredentials and both S3CreateClient overloads pass to
        /// RegionEndpoint.GetBySystemName. The list keeps the SDK's enumeration order.
        /// </summary>
        public static List<string> AmazonGetRegions()
        {
            List<string> regions = new List<string>();
            foreach (RegionEndpoint region in RegionEndpoint.EnumerableAllRegions)
            {
                regions.Add(region.SystemName);
            }
            return regions;
        }
        /// <summary>
        /// Resolves a SecFile into a region and credentials for the service methods. The checks run
        /// in a fixed order and the first one that fails sets errMsg and returns false: blank name
        /// replaced by the configured default, file existence, the "AWSCredential" guard, a
        /// readable SecFile and a non-blank region. The two ref outputs are assigned only after
        /// every check passes. Exceptions are reported through TrackEx and errMsg instead of being
        /// thrown.
        /// </summary>
        public static bool GetCredentials(string SecFile, ref RegionEndpoint AmazonRegion, ref BasicAWSCredentials amazonCredentials, ref string errMsg)
        {
            try
            {
                // The fallback runs before the emptiness test, so the test also covers a blank
                // configured default. When both are blank, the caller gets the message naming
                // AmazonDefaultSecFile.
                if (string.IsNullOrWhiteSpace(SecFile))
                    SecFile = ckConfig.oDralanexConfig.AmazonDefaultSecFile;
                if (string.IsNullOrWhiteSpace(SecFile))
                {
                    errMsg = "No se informó SecFile de Amazon y no hay uno por defecto configurado (AmazonDefaultSecFile).";
                    return false;
                }

                // The path comes from SecFileFunctions.FilePath with the "Amazon" category.
                // Existence is checked before the guard, so a missing file fails without calling
                // GuardianCheck.
                if (!File.Exists(Security.SecFileFunctions.FilePath("Amazon", SecFile)))
                {
                    errMsg = "SecFile " + SecFile + " not found!";
                    return false;
                }

                // A false guard result stops the call here. The error text quotes the configured
                // AmazonLimit so the caller can see which limit applied.
                if (!ckConfig.GuardianCheck("AWSCredential", 1))
                {
                    errMsg = "AWS CostGuard " + ckConfig.oDralanexConfig.AmazonLimit.ToString() + " exceeded!";
                    return false;
                }

                var oAmaConfig = new Security.SecFileAmazon();
                // getObject is called with true as its second argument. A false return ends the
                // call with an error that names the SecFile, before any decrypted key is read.
                if (!oAmaConfig.getObject(SecFile, true))
                {
                    errMsg = "No se pudo leer el SecFile de Amazon '" + SecFile + "'.";
                    return false;
                }
                if (string.IsNullOrWhiteSpace(oAmaConfig.AmazonRegion))
                {
                    errMsg = "El SecFile de Amazon '" + SecFile + "' no tiene región configurada.";
                    return false;
                }
                AmazonRegion = RegionEndpoint.GetBySystemName(oAmaConfig.AmazonRegion); //"us-east-1"
                // The keys come from the decrypted properties of the SecFile object, so this line
                // depends on getObject having succeeded above.
                amazonCredentials = new BasicAWSCredentials(oAmaConfig.AmazonAccessKeyDecrypted, oAmaConfig.AmazonSecretKeyDecrypted);

                // The log entry is written at level 5 and records the SecFile name but not the
                // keys.
                ckConfig.TrackLog("ckAWS", 5, "Credenciales de AWS accedidas (SecFile: " + SecFile + ")");
                return true;
            }
            catch (Exception ex)
            {
                // The message is prefixed with the method name and the SecFile, so a caller can
                // tell which file failed. The exception itself is passed to TrackEx at level 1.
                errMsg = "AWS.getCredentials (" + SecFile + "): " + ex.Message;
                ckConfig.TrackEx(ex, 1, "SecFile: " + SecFile);
                return false;
            }
        }

        /// <summary>
        /// Builds an S3 client directly from a named SecFile. Unlike GetCredentials, it applies no
        /// default-name fallback, no existence check and no guard before reading the file. The bool
        /// returned by getObject is not examined.
        /// </summary>
        public static AmazonS3Client S3CreateClient(string secFileName)
        {
            SecFileAmazon oAmaConfig = new SecFileAmazon();
            oAmaConfig.getObject(secFileName, true);
            BasicAWSCredentials creds = new BasicAWSCredentials(oAmaConfig.AmazonAccessKeyDecrypted, oAmaConfig.AmazonSecretKeyDecrypted);
            RegionEndpoint region1 = RegionEndpoint.GetBySystemName(oAmaConfig.AmazonRegion);
            var s3Client = new AmazonS3Client(creds, region1);
            return s3Client;
        }

        /// <summary>
        /// Overload for callers that already hold plain keys and a region SystemName such as
        /// "us-east-2". It does no SecFile lookup and no guard check.
        /// </summary>
        public static AmazonS3Client S3CreateClient(string accessKey, string secretKey, string AmazonRegion)
        {
            BasicAWSCredentials creds = new BasicAWSCredentials(accessKey, secretKey);
            RegionEndpoint region1 = RegionEndpoint.GetBySystemName(AmazonRegion);
            var s3Client = new AmazonS3Client(creds, region1);
            return s3Client;
        }
        /// <summary>
        /// Stores the keys as a named profile in the SDK's shared credentials file through
        /// SharedCredentialsFile.RegisterProfile. It returns true once registration returns, and
        /// any exception from the SDK propagates to the caller.
        /// </summary>
        public static bool WriteProfile(String profileName, String keyId, String secret)
        {
            Console.WriteLine("Create the [" + profileName + "] profile...");

            CredentialProfileOptions options = new CredentialProfileOptions
            {
                AccessKey = keyId,
                SecretKey = secret
            };

            CredentialProfile basicProfile = new CredentialProfile(profileName, options);

            // The profile region is fixed to USWest1 whatever keys are passed in.
            basicProfile.Region = RegionEndpoint.USWest1;

            // Set up a new SharedCredentialsFile.
            var credentialsFile = new SharedCredentialsFile();

            // Save the profile (adds the new profile to the shared credentials file).
            credentialsFile.RegisterProfile(basicProfile);
            return true;

        }

        /// <summary>
        /// Turns the raw ListBucketsResponse from GetBucketsList into a list of bucket names. A
        /// failure passes through with the same Error text. A null response object still gives
        /// success, with an empty list. Each name is also echoed to the console.
        /// </summary>
        public static async Task<ckAWSResponse> GetBucketListStrings(AmazonS3Client s3Client)
        {
            ckAWSResponse resp;
            ckAWSResponse aWSResponse = await ckAWS.GetBucketsList(s3Client).ConfigureAwait(false);
            var oResp = aWSResponse;
            if (oResp.Success == false)
            {
                resp = new ckAWSResponse
                {
                    Success = false,
                    Error = oResp.Error
                };
            }
            else
            {
                // Object is untyped on ckAWSResponse. This cast relies on GetBucketsList placing a
                // ListBucketsResponse there on success.
                var response = (ListBucketsResponse)oResp.Object;
                var BucketList = new List<string>();

                // The null guard covers a success response whose Object was never set, so the
                // method returns an empty list instead of throwing.
                if (response != null)
                {
                    foreach (S3Bucket bucket in response.Buckets)
                    {
                        BucketList.Add(bucket.BucketName);
                        Console.WriteLine(bucket.BucketName);
                    }
                }
                resp = new ckAWSResponse
                {
                    Success = true,
                    Object = BucketList
                };
            }
            return resp;
        }
        /// <summary>
        /// Blocking wrapper over GetBucketListStrings. On success, bucketList is replaced by the
        /// List&lt;string&gt; it returns. On failure, errMsg gets the error and bucketList keeps
        /// the value passed in.
        /// </summary>
        public static bool GetBucketListStringsSync(AmazonS3Client s3Client, ref List<string> bucketList, ref string errMsg)
        {
            ckAWSResponse result = ckAWS.GetBucketListStrings(s3Client).GetAwaiter().GetResult();
            if (result.Success == true)
            {
                bucketList = (List<string>)result.Object;
                return true;
            }

            errMsg = result.Error;
            return false;
        }
        /// <summary>
        /// Only AmazonS3Exception is logged and turned into a failed response; any other exception
        /// escapes to the caller. On success the whole ListBucketsResponse goes into Object.
        /// </summary>
        public static async Task<ckAWSResponse> GetBucketsList(AmazonS3Client s3Client)
        {
            ckAWSResponse resp;
            try
            {
                // The console line reads Buckets.Count, so a response carrying a null Buckets list
                // throws here.
                ListBucketsResponse listBucketsResponse = await s3Client.ListBucketsAsync().ConfigureAwait(continueOnCapturedContext: false);
                Console.WriteLine($"Number of buckets: {listBucketsResponse.Buckets.Count}");
                resp = new ckAWSResponse
                {
                    Success = true,
                    Object = listBucketsResponse
                };
            }
            catch (AmazonS3Exception ex)
            {
                string error = ex.Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "ckAWS.GetBucketsList", 1, 1, error);
                resp = new ckAWSResponse
                {
                    Success = false,
                    Error = error
                };
            }
            return resp;
        }

        /// <summary>
        /// Returns true once PutBucketAsync completes without an AmazonS3Exception. The HTTP status
        /// code is printed but does not decide the result. Other exception types propagate.
        /// </summary>
        public static async Task<bool> S3CreateBucket(AmazonS3Client s3Client, string bucketName)
        {
            try
            {

                Console.WriteLine("\nCreating bucket " + bucketName + "...");
                // The bucket is created in the client's own region, the one set when the client
                // was built.
                PutBucketResponse putBucketResponse = await s3Client.PutBucketAsync(bucketName).ConfigureAwait(continueOnCapturedContext: false);
                Console.WriteLine("Result: " + putBucketResponse.HttpStatusCode.ToString());
                return true;
            }
            catch (AmazonS3Exception ex)
            {
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "ckAWS.S3CreateBucket", 1, 1, ex.Message);
                return false;
            }

        }
        /// <summary>
        /// Blocking wrapper over S3ConnectAndUploadFile. Only the bool and errMsg reach the caller;
        /// nothing is returned in an Object.
        /// </summary>
        public static bool S3ConnectAndUploadFileSync(string secFile, string filepath, string bucketName, string keyName, ref string errMsg)
        {
            var oResp = ckAWS.S3ConnectAndUploadFile(secFile, filepath, bucketName, keyName).GetAwaiter().GetResult();
            if (oResp.Success == true)
            {
                return true;
            }
            else
            {
                errMsg = oResp.Error;
                return false;
            }
        }
        /// <summary>
        /// Creates a client from the SecFile and hands the upload to S3UploadFileAsync, returning
        /// that method's response unchanged. The outer catch handles exceptions from client
        /// creation and prefixes their message with "ckAWS.ConnectNUpload2S3:".
        /// </summary>
        public static async Task<ckAWSResponse> S3ConnectAndUploadFile(string secFile, string filepath, string bucketName, string keyName)
        {
            try
            {
                // The client comes from the SecFile overload, so this path bypasses the
                // GetCredentials checks and guard.
                var client = ckAWS.S3CreateClient(secFile);
                TransferUtility utility = new TransferUtility(client);
                var oResp = ckAWS.S3UploadFileAsync(client, filepath, bucketName, keyName).GetAwaiter().GetResult();
                return oResp;
            }
            catch (Exception ex)
            {
                string error = "ckAWS.ConnectNUpload2S3: " + ex.Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "ckAWS.S3ConnectAndUploadFile", 1, 1, error);
                return new ckAWSResponse
                {
                    Success = false,
                    Error = error
                };
            }

        }
        /// <summary>
        /// Uploads one local file to bucketName under keyName using TransferUtility. S3 exceptions
        /// and all other exceptions are logged under different log keys, "ckAWS.UploadFileAsync"
        /// and its ".ERR" variant, but both produce the same failed response.
        /// </summary>
        public static async Task<ckAWSResponse> S3UploadFileAsync(AmazonS3Client s3Client, string filePath, string bucketName, string keyName)
        {
            try
            {
                // The utility wraps the caller's client, so the upload uses that client's
                // credentials and region.
                TransferUtility utility = new TransferUtility(s3Client);
                await utility.UploadAsync(filePath, bucketName, keyName).ConfigureAwait(continueOnCapturedContext: false);
                Console.WriteLine("Upload 2 completed");
                return new ckAWSResponse
                {
                    Success = true
                };
            }
            catch (AmazonS3Exception ex)
            {
                string error = ex.Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "ckAWS.UploadFileAsync", 1, 1, error);
                return new ckAWSResponse
                {
                    Success = false,
                    Error = error
                };
            }
            catch (Exception ex)
            {
                string error = ex.Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "ckAWS.UploadFileAsync.ERR", 1, 1, error);
                return new ckAWSResponse
                {
                    Success = false,
                    Error = error
                };
            }
        }


        /// <summary>
        /// Blocking wrapper over TextractDetect. The recognised page exists only as the file at
        /// TextractFilePath and only when generateFile is true, because the response carries no
        /// Object.
        /// </summary>
        public static bool TextractDetectSync(string filePath, string features, bool generateFile, string TextractFilePath, string SecFile, ref string errMsg)
        {
            var oResp = ckAWS.TextractDetect(filePath, features, generateFile, TextractFilePath, SecFile).GetAwaiter().GetResult();
            if (oResp.Success == true)
            {
                return true;
            }
            else
            {
                errMsg = oResp.Error;
                return false;
            }
        }
        /// <summary>
        /// Sends a local document file to Textract and converts the returned blocks into a
        /// CkRecoPage. An empty or null features string selects plain text detection; any other
        /// string selects AnalyzeDocument with the features it names. LINE, KEY_VALUE_SET, TABLE
        /// and SIGNATURE blocks each add page lines, and other block types add nothing. The guard
        /// is charged only after the page has been built.
        /// </summary>
        public static async Task<ckAWSResponse> TextractDetect(string filePath, string features, bool generateFile, string TextractFilePath, string SecFile)
        {
            try
            {
                // On success, GetCredentials replaces both region and amazonCredentials through
                // ref. On failure, the method returns before either value is used.
                RegionEndpoint region = RegionEndpoint.GetBySystemName("us-east-2");

                BasicAWSCredentials amazonCredentials = new BasicAWSCredentials("", "");
                string errMsg = "";
                if (!ckAWS.GetCredentials(SecFile, ref region, ref amazonCredentials, ref errMsg))
                {
                    return new ckAWSResponse
                    {
                        Success = false,
                        Error = errMsg
                    };
                }


                // A client is created for each call and disposed when the using block ends, after
                // the page has been built and optionally saved.
                using (AmazonTextractClient client = new AmazonTextractClient(amazonCredentials, region))
                {


                    DetectDocumentTextResponse detectDocumentTextResponse = null;
                    AnalyzeDocumentResponse analyzeDocumentResponse = null;
                    // The whole file is read into memory and sent inline as document bytes, not as
                    // an S3 object reference.
                    byte[] fileBytes = File.ReadAllBytes(filePath);
                    List<Amazon.Textract.Model.Block> oBlocks;
                    // Both branches assign oBlocks, so the conversion loop below works the same
                    // way for text detection and for analysis.
                    if (features == null || features == "")
                    {
                        detectDocumentTextResponse = await client.DetectDocumentTextAsync(new DetectDocumentTextRequest
                        {
                            Document = new Document
                            {
                                Bytes = new MemoryStream(fileBytes)
                            }
                        }).ConfigureAwait(continueOnCapturedContext: false);
                        oBlocks = detectDocumentTextResponse.Blocks;
                    }
                    else
                    {
                        var analyzeReq = new AnalyzeDocumentRequest();
                        analyzeReq.Document = new Document
                        {
                            Bytes = new MemoryStream(fileBytes)
                        };
                        analyzeReq.FeatureTypes = new List<string>();

                        // Features are matched as case-sensitive substrings, so "FORMS,TABLES" and
                        // "TABLES FORMS" both request FORMS and TABLES. A non-empty string that
                        // names none of the three still takes this branch, with an empty
                        // FeatureTypes list.
                        if (features.Contains("FORMS"))  //key-value
                        {
                            analyzeReq.FeatureTypes.Add("FORMS");
                        }
                        if (features.Contains("TABLES"))
                        {
                            analyzeReq.FeatureTypes.Add("TABLES");
                        }
                        if (features.Contains("SIGNATURES"))
                        {
                            analyzeReq.FeatureTypes.Add("SIGNATURES");
                        }

                        analyzeDocumentResponse = await client.AnalyzeDocumentAsync(analyzeReq).ConfigureAwait(continueOnCapturedContext: false);
                        oBlocks = analyzeDocumentResponse.Blocks;
                    }
                    // A single CkRecoPage collects every recognised element from every block.
                    // SavePage below writes it only when generateFile is true.
                    CkRecoPage oPage = new CkRecoPage();
                    // Blocks are handled in the order Textract returns them, so page lines keep
                    // that order. WORD blocks are never matched directly; they reach the page only
                    // as children of a LINE.
                    foreach (Amazon.Textract.Model.Block oBlock in oBlocks)
                    {

                        Console.WriteLine($"Type {oBlock.BlockType}, Text: {oBlock.Text}");

                        switch ((string)oBlock.BlockType)
                        {
                            case "LINE":
                                var oLine = new CkRecoLine();
                                // Textract boxes are fractions of the page. Multiplying by 10000
                                // gives integer units, so Top 0.1234 becomes 1234. Convert.ToInt32
                                // rounds to the nearest integer, and exact halves go to the even
                                // one.
                                oLine.Top = Convert.ToInt32(oBlock.Geometry.BoundingBox.Top * 10000);
                                oLine.Left = Convert.ToInt32(oBlock.Geometry.BoundingBox.Left * 10000);
                                oLine.Height = Convert.ToInt32(oBlock.Geometry.BoundingBox.Height * 10000);
                                oLine.Width = Convert.ToInt32(oBlock.Geometry.BoundingBox.Width * 10000);
                                oLine.ReadString = oBlock.Text;
                                // Relationships[0] is read as the list of child ids, so a LINE
                                // with no relationships throws here and the call ends in a failed
                                // response. For each id, every block is scanned, so words are
                                // added in the relationship's order.
                                foreach (string CID in oBlock.Relationships[0].Ids)
                                {
                                    foreach (Amazon.Textract.Model.Block oBlockFound in oBlocks)
                                    {
                                        if (CID == oBlockFound.Id)
                                        {
                                            CkRecoWord oWord = new CkRecoWord();
                                            oWord.Top = Convert.ToInt32(oBlockFound.Geometry.BoundingBox.Top * 10000);
                                            oWord.Left = Convert.ToInt32(oBlockFound.Geometry.BoundingBox.Left * 10000);
                                            oWord.Height = Convert.ToInt32(oBlockFound.Geometry.BoundingBox.Height * 10000);
                                            oWord.Width = Convert.ToInt32(oBlockFound.Geometry.BoundingBox.Width * 10000);
                                            oWord.ReadString = oBlockFound.Text;
                                            oLine.Words.Add(oWord);
                                        }
                                    }
                                }
                                oPage.PageLines.Add(oLine);
                                break;

                            case "KEY_VALUE_SET":
                                // A lookup of every block by Id is built so ckAWSField can resolve
                                // the key and value blocks it references. Dictionary.Add throws on
                                // a repeated Id, and the outer catch reports that as a failed
                                // response.
                                var keyValueMap = new Dictionary<string, Amazon.Textract.Model.Block>();
                                foreach (Amazon.Textract.Model.Block item in oBlocks)
                                {
                                    keyValueMap.Add(item.Id, item);
                                }
                                ckAWSField field = new ckAWSField(oBlock, keyValueMap);

                                // Only a pair whose key and value both resolved becomes a page
                                // line. The single word takes the value's box, and its text comes
                                // from field.ToString().
                                if (field.Value != null && field.Key != null)
                                {
                                    var line = new CkRecoLine();
                                    var word = new CkRecoWord();
                                    if (field.Value != null)
                                    {
                                        word.Top = Convert.ToInt32(field.Value.Geometry.BoundingBox.Top * 10000);
                                        word.Left = Convert.ToInt32(field.Value.Geometry.BoundingBox.Left * 10000);
                                        word.Height = Convert.ToInt32(field.Value.Geometry.BoundingBox.Height * 10000);
                                        word.Width = Convert.ToInt32(field.Value.Geometry.BoundingBox.Width * 10000);
                                    }
                                    else
                                    {
                                        word.Top = Convert.ToInt32(field.Key.Geometry.BoundingBox.Top * 10000);
                                        word.Left = Convert.ToInt32(field.Key.Geometry.BoundingBox.Left * 10000);
                                        word.Height = Convert.ToInt32(field.Key.Geometry.BoundingBox.Height * 10000);
                                        word.Width = Convert.ToInt32(field.Key.Geometry.BoundingBox.Width * 10000);

                                    }

                                    word.ReadString = field.ToString();
                                    line.Words.Add(word);
                                    oPage.PageLines.Add(line);
                                }

                                break;

                            case "TABLE":
                                // The same Id lookup used for key-value sets is handed to
                                // ckAWSTable to gather the table's cells. The whole table becomes
                                // one line holding one word: its text is table.ToString() and its
                                // box is the table's geometry.
                                var oMap = new Dictionary<string, Amazon.Textract.Model.Block>();
                                foreach (Amazon.Textract.Model.Block item in oBlocks)
                                {
                                    oMap.Add(item.Id, item);
                                }
                                var table = new ckAWSTable(oBlock, oMap);
                                var lineT = new CkRecoLine();
                                var wordT = new CkRecoWord();
                                wordT.Top = Convert.ToInt32(table.Geometry.BoundingBox.Top * 10000);
                                wordT.Left = Convert.ToInt32(table.Geometry.BoundingBox.Left * 10000);
                                wordT.Height = Convert.ToInt32(table.Geometry.BoundingBox.Height * 10000);
                                wordT.Width = Convert.ToInt32(table.Geometry.BoundingBox.Width * 10000);
                                wordT.ReadString = table.ToString();
                                lineT.Words.Add(wordT);
                                oPage.PageLines.Add(lineT);

                                break;

                            case "SIGNATURE":
                                // A signature carries no text, so the line uses a fixed marker.
                                // The word repeats the box and adds the confidence plus "Per"
                                // coordinates in scaled units; for example, Left 0.5 and Top 0.8
                                // appear as "Per,5000,8000,".
                                var lineS = new CkRecoLine();
                                lineS.Top = Convert.ToInt32(oBlock.Geometry.BoundingBox.Top * 10000);
                                lineS.Left = Convert.ToInt32(oBlock.Geometry.BoundingBox.Left * 10000);
                                lineS.Height = Convert.ToInt32(oBlock.Geometry.BoundingBox.Height * 10000);
                                lineS.Width = Convert.ToInt32(oBlock.Geometry.BoundingBox.Width * 10000);
                                lineS.ReadString = "#####SIGNATURE#####";
                                var wordS = new CkRecoWord();
                                wordS.Top = Convert.ToInt32(oBlock.Geometry.BoundingBox.Top * 10000);
                                wordS.Left = Convert.ToInt32(oBlock.Geometry.BoundingBox.Left * 10000);
                                wordS.Height = Convert.ToInt32(oBlock.Geometry.BoundingBox.Height * 10000);
                                wordS.Width = Convert.ToInt32(oBlock.Geometry.BoundingBox.Width * 10000);
                                wordS.ReadString = "#####SIGNATURE##### Confidence: " + oBlock.Confidence + " Location: Per," + wordS.Left + "," + wordS.Top + "," + wordS.Width + "," + wordS.Height;
                                lineS.Words.Add(wordS);
                                oPage.PageLines.Add(lineS);
                                break;

                            // PAGE and MERGED_CELL blocks, like any type without its own case, add
                            // nothing to the page.
                            case "PAGE":
                                break;

                            case "MERGED_CELL":
                                break;


                            default: 
                                break;

                        }
                    }


                    // Saving is best-effort. A false SavePage result or an exception is logged at
                    // level 3, and the response still reports success.
                    if (generateFile == true)
                    {
                        try
                        {
                            ckConfig.ConfigGeneralSettingsExists("|AWSTextract_KeepNativeResponses|");

                            if (oPage.SavePage(TextractFilePath, "AWSTextract", false, ref errMsg) == false)
                            {
                                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "TextractDetect.OcWritingResults", 3, 3, errMsg);
                            }

                        }
                        catch (System.Exception ex)
                        {
                            DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "TextractDetect.WritingResults", 3, 3, ex.Message);
                        }
                    }

                    // The guard key includes the raw features string. Plain detection gives
                    // "AWSTextract", and an analysis with "FORMS,TABLES" gives
                    // "AWSTextractFORMS,TABLES". The call's return value does not change the
                    // response.
                    ckConfig.GuardianCheck("AWSTextract" + features, 1);


                    return new ckAWSResponse
                    {
                        Success = true
                    };

                }
            }
            catch (AmazonTextractException ex)
            {
                // Both catches log under "ckAWS.TextractDetect" at level 3 and return the
                // exception message as Error with Success false.
                string error = (ex as Exception).Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "ckAWS.TextractDetect", 3, 3, error);
                return new ckAWSResponse
                {
                    Success = false,
                    Error = error
                };
            }
            catch (System.Exception ex)
            {
                string error = (ex as System.Exception).Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "ckAWS.TextractDetect", 3, 3, error);
                return new ckAWSResponse
                {
                    Success = false,
                    Error = error
                };
            }
        }

        /// <summary>
        /// Blocking wrapper over RekognitionDetectLabels. TextractFilePath is the output path used
        /// when generateFile is true.
        /// </summary>
        public static bool RekognitionDetectLabelsSync(string filePath, bool generateFile, string TextractFilePath, string SecFile, ref string errMsg)
        {
            var oResp = ckAWS.RekognitionDetectLabels(filePath, generateFile, TextractFilePath, SecFile).GetAwaiter().GetResult();
            if (oResp.Success == true)
            {
                return true;
            }
            else
            {
                errMsg = oResp.Error;
                return false;
            }
        }
        /// <summary>
        /// Sends an image file to Rekognition DetectLabels and turns each returned label into page
        /// lines. The request drops labels below 55 confidence and asks for at most 100 labels. A
        /// label with no instances gives one line with a 1,1,1,1 box. A label with instances gives
        /// one line per instance, with that instance's box scaled by 10000.
        /// </summary>
        public static async Task<ckAWSResponse> RekognitionDetectLabels(string filePath, bool generateFile, string TextractFilePath, string SecFile)
        {
            try
            {
                RegionEndpoint region = RegionEndpoint.GetBySystemName("us-east-2");

                BasicAWSCredentials amazonCredentials = new BasicAWSCredentials("", "");
                string errMsg = "";
                if (!ckAWS.GetCredentials(SecFile, ref region, ref amazonCredentials, ref errMsg))
                {
                    return new ckAWSResponse
                    {
                        Success = false,
                        Error = errMsg
                    };
                }

                // The page is created outside the client's using block because it is saved after
                // the client has been disposed.
                CkRecoPage oPage = new CkRecoPage();

                using (var client = new AmazonRekognitionClient(amazonCredentials, region))
                {

                    var image = File.ReadAllBytes(filePath);

                    const float MIN_CONFIDENCE = 55;
                    const int MAX_LABELS = 100;

                    var detectlabelsRequest = new DetectLabelsRequest
                    {
                        Image = new Amazon.Rekognition.Model.Image
                        {
                            Bytes = new MemoryStream(image)
                        },
                        MaxLabels = MAX_LABELS,
                        MinConfidence = MIN_CONFIDENCE
                    };

                    Console.WriteLine("Detect Labels in image");

                    var detectlabelsResponse = await client.DetectLabelsAsync(detectlabelsRequest).ConfigureAwait(continueOnCapturedContext: false);

                    foreach (Label label in detectlabelsResponse.Labels)
                    {
                        // As an example, a label with three instances produces three lines, each
                        // with its own box, while a label with no instances produces one line at
                        // 1,1,1,1. In every line, the line and its single word share the label
                        // name.
                        if (label.Instances.Count == 0)
                        {
                            var oLine = new CkRecoLine();
                            var oWord = new CkRecoWord();
                            oLine.ReadString = label.Name;
                            oWord.ReadString = label.Name;
                            oLine.Top = 1;
                            oLine.Left = 1;
                            oLine.Height = 1;
                            oLine.Width = 1;
                            oWord.Top = oLine.Top;
                            oWord.Left = oLine.Left;
                            oWord.Height = oLine.Height;
                            oWord.Width = oLine.Width;
                            oLine.Words.Add(oWord);
                            oPage.PageLines.Add(oLine);
                        }
                        else
                        {
                            // Instance boxes are scaled like Textract boxes, so a Left of 0.25
                            // becomes 2500.
                            foreach (Instance instance in label.Instances)
                            {
                                var oLine = new CkRecoLine();
                                var oWord = new CkRecoWord();
                                oLine.ReadString = label.Name;
                                oWord.ReadString = label.Name;
                                oLine.Top = Convert.ToInt32(instance.BoundingBox.Top * 10000);
                                oLine.Left = Convert.ToInt32(instance.BoundingBox.Left * 10000);
                                oLine.Height = Convert.ToInt32(instance.BoundingBox.Height * 10000);
                                oLine.Width = Convert.ToInt32(instance.BoundingBox.Width * 10000);
                                oWord.Top = oLine.Top;
                                oWord.Left = oLine.Left;
                                oWord.Height = oLine.Height;
                                oWord.Width = oLine.Width;
                                oLine.Words.Add(oWord);
                                oPage.PageLines.Add(oLine);
                            }
                        }
                    }


                }

                // Saving uses the "AWSRekognitionFaces" tag, the same one face detection uses. As
                // with Textract, a write failure is only logged.
                if (generateFile == true)
                {
                    try
                    {
                        if (oPage.SavePage(TextractFilePath, "AWSRekognitionFaces", false, ref errMsg) == false)
                        {
                            DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "RekognitionDetectLabels.WritingResults", 3, 3, errMsg);
                        }

                    }
                    catch (System.Exception ex)
                    {
                        DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "ckAWS.RekognitionDetectLabels.WritingResults", 3, 3, ex.Message);
                    }
                }

                // The guard is charged under "AWSDetectLabels" only after detection succeeded, and
                // its result does not change the response.
                ckConfig.GuardianCheck("AWSDetectLabels", 1);
                return new ckAWSResponse
                {
                    Success = true
                };
            }
            catch (AmazonTextractException ex)
            {
                string error = (ex as Exception).Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "ckAWS.RekognitionDetectLabels", 3, 3, error);
                return new ckAWSResponse
                {
                    Success = false,
                    Error = error
                };
            }
            catch (System.Exception ex)
            {
                // Both catches log under the same key at level 3 and return the exception message
                // as Error.
                string error = (ex as System.Exception).Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "ckAWS.RekognitionDetectLabels", 3, 3, error);
                return new ckAWSResponse
                {
                    Success = false,
                    Error = error
                };
            }
        }

        /// <summary>
        /// Blocking wrapper over RekognitionDetectFaces. On failure, errMsg receives the error
        /// text.
        /// </summary>
        public static bool RekognitionDetectFacesSync(string filePath, bool generateFile, string TextractFilePath, string SecFile, ref string sentiment, ref string errMsg)
        {
            var oResp = ckAWS.RekognitionDetectFaces(filePath, generateFile, TextractFilePath, SecFile).GetAwaiter().GetResult();
            if (oResp.Success == true)
            {
                sentiment = (string)oResp.Object;
                return true;
            }
            else
            {
                errMsg = oResp.Error;
                return false;
            }

        }
        /// <summary>
        /// Sends an image file to Rekognition DetectFaces and writes one page line per detected
        /// face, holding a single word with the same text. That text lists the face's coordinates,
        /// confidence and whichever optional attributes the response filled in, one per line.
        /// </summary>
        public static async Task<ckAWSResponse> RekognitionDetectFaces(string filePath, bool generateFile, string TextractFilePath, string SecFile)
        {
            try
            {
                RegionEndpoint region = RegionEndpoint.GetBySystemName("us-east-2");

                BasicAWSCredentials amazonCredentials = new BasicAWSCredentials("", "");
                string errMsg = "";
                if (!ckAWS.GetCredentials(SecFile, ref region, ref amazonCredentials, ref errMsg))
                {
                    return new ckAWSResponse
                    {
                        Success = false,
                        Error = errMsg
                    };
                }

                CkRecoPage oPage = new CkRecoPage();

                using (var client = new AmazonRekognitionClient(amazonCredentials, region))
                {
                    var image = File.ReadAllBytes(filePath);
                    var detectFacesResponse = await client.DetectFacesAsync(new DetectFacesRequest()
                    {
                        Image = new Amazon.Rekognition.Model.Image()
                        {
                            Bytes = new MemoryStream(image)
                        }
                    }).ConfigureAwait(continueOnCapturedContext: false);

                    // Faces are written in response order, and an image with no faces yields an
                    // empty page that is still saved when generateFile is true.
                    foreach (FaceDetail faceDetail in detectFacesResponse.FaceDetails)
                    {
                        var oLine = new CkRecoLine();
                        var oWord = new CkRecoWord();
                        string coord = "";
                        // Without a bounding box, the line keeps its default position and coord
                        // stays empty, so both coordinate entries below are skipped.
                        if (faceDetail.BoundingBox != null)
                        {
                            

                            // Negative scaled Top or Left values are clamped to 1, so a Top of
                            // -0.02 gives -200 and becomes 1. Height and Width are kept exactly as
                            // scaled.
                            oLine.Top = Convert.ToInt32(faceDetail.BoundingBox.Top * 10000) < 0 ? 1 : Convert.ToInt32(faceDetail.BoundingBox.Top * 10000); 
                            oLine.Left = Convert.ToInt32(faceDetail.BoundingBox.Left * 10000) < 0 ? 1 : Convert.ToInt32(faceDetail.BoundingBox.Left * 10000);
                            oLine.Height = Convert.ToInt32(faceDetail.BoundingBox.Height * 10000);
                            oLine.Width = Convert.ToInt32(faceDetail.BoundingBox.Width * 10000);
                            oWord.Top = oLine.Top;
                            oWord.Left = oLine.Left;
                            oWord.Height = oLine.Height;
                            oWord.Width = oLine.Width;
                            // The "Per" coordinates use the scaled and clamped units in
                            // Left,Top,Width,Height order. The next entry lists the unscaled
                            // fractions from the response for comparison.
                            coord = "Per," + oLine.Left + "," + oLine.Top + "," + oLine.Width + "," + oLine.Height;
                        }
                        oLine.ReadString = "Face detected!";
                        // This block is wrapped so an exception while appending attributes adds an
                        // error note to the text. The face is still added and the call does not
                        // fail.
                        try
                        {
                            if (coord != "")
                                oLine.ReadString = oLine.ReadString + Environment.NewLine + " Coordinates Captika: " + coord;
                            if (coord != "")
                                oLine.ReadString = oLine.ReadString + Environment.NewLine + " Coordinates Image: " + faceDetail.BoundingBox.Left + "," + faceDetail.BoundingBox.Top + "," + faceDetail.BoundingBox.Width + "," + faceDetail.BoundingBox.Height;
                            if (faceDetail.Confidence != null)
                                oLine.ReadString = oLine.ReadString + Environment.NewLine + " Confidence: " + faceDetail.Confidence;
                            if (faceDetail.Gender != null)
                                oLine.ReadString = oLine.ReadString + Environment.NewLine + " Gender: " + faceDetail.Gender.Value;
                            if (faceDetail.AgeRange != null)
                                oLine.ReadString = oLine.ReadString + @Environment.NewLine + Environment.NewLine + " FaceAgeRangeHight: " + faceDetail.AgeRange.High;
                            if (faceDetail.AgeRange != null)
                                oLine.ReadString = oLine.ReadString + @Environment.NewLine + Environment.NewLine + " FaceAgeRangeLow: " + faceDetail.AgeRange.Low;
                            if (faceDetail.Sunglasses != null)
                                oLine.ReadString = oLine.ReadString + @Environment.NewLine + " Sunglasses: " + faceDetail.Sunglasses.Value;
                            if (faceDetail.Eyeglasses != null)
                                oLine.ReadString = oLine.ReadString + @Environment.NewLine + " Eyeglasses: " + faceDetail.Eyeglasses.Value;
                            // Only the number of emotion entries is written, not their types or
                            // their confidences.
                            if (faceDetail.Emotions != null)
                                oLine.ReadString = oLine.ReadString + @Environment.NewLine + " Emociones: " + faceDetail.Emotions.Count;
                            if (faceDetail.Smile != null)
                                oLine.ReadString = oLine.ReadString + @Environment.NewLine + " Smile: " + faceDetail.Smile.Value;
                            if (faceDetail.MouthOpen != null)
                                oLine.ReadString = oLine.ReadString + @Environment.NewLine + " MouthOpen: " + faceDetail.MouthOpen.Value;
                            if (faceDetail.Beard != null)
                                oLine.ReadString = oLine.ReadString + @Environment.NewLine + " FaceBeard: " + faceDetail.Beard.Value;
                        }
                        catch (System.Exception ex)
                        {
                            oLine.ReadString = oLine.ReadString + @Environment.NewLine + " Err reading details: " + ex.Message;
                        }
                        // The word copies the complete multi-line text, so consumers reading
                        // either the line or the word see the same details.
                        oWord.ReadString = oLine.ReadString;
                        oLine.Words.Add(oWord);
                        oPage.PageLines.Add(oLine);
                    }


                }


                // As with labels, saving is best-effort; the response stays successful when
                // writing fails.
                if (generateFile == true)
                {
                    try
                    {
                        if (oPage.SavePage(TextractFilePath, "AWSRekognitionFaces", false, ref errMsg) == false)
                        {
                            DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "RekognitionDetectFaces.OcWritingResults", 3, 3, errMsg);
                        }

                    }
                    catch (System.Exception ex)
                    {
                        DraviVo.ThImgOps.ThGdip.DralanexTrackLog("CAPTIKA", "RekognitionDetectFaces.WritingResults", 3, 3, ex.Message);
                    }
                }

                // The guard key is "AWSDetectFaces", and it is charged only after detection
                // succeeded.
                ckConfig.GuardianCheck("AWSDetectFaces", 1);
                return new ckAWSResponse
                {
                    Success = true
                };
            }
            catch (AmazonTextractException ex)
            {
                string error = (ex as Exception).Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "RekognitionDetectFaces", 3, 3, error);
                return new ckAWSResponse
                {
                    Success = false,
                    Error = error
                };
            }
            catch (System.Exception ex)
            {
                string error = (ex as System.Exception).Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "RekognitionDetectFaces", 3, 3, error);
                return new ckAWSResponse
                {
                    Success = false,
                    Error = error
                };
            }
        }

        /// <summary>
        /// Blocking wrapper over ComprehendDetectSentiment. On success, sentiment receives the
        /// value string. On failure only false comes back, and errMsg keeps whatever it held
        /// before.
        /// </summary>
        public static bool ComprehendDetectSentimentSync(string text, string language, string SecFile, ref string sentiment, ref string errMsg)
        {
            var oResp = ckAWS.ComprehendDetectSentiment(text, language, SecFile).GetAwaiter().GetResult();
            if (oResp.Success == true)
            {
                sentiment = (string)oResp.Object;
                return true;
            }
            return false;
        }
        /// <summary>
        /// Sends text to Comprehend DetectSentiment in the given language and returns the
        /// sentiment's Value string, such as POSITIVE or NEGATIVE, in Object. No cache is used, so
        /// every call reaches both GetCredentials and the service.
        /// </summary>
        public static async Task<ckAWSResponse> ComprehendDetectSentiment(string text, string language, string SecFile)
        {
            try
            {
                RegionEndpoint region = RegionEndpoint.GetBySystemName("us-east-2");

                BasicAWSCredentials amazonCredentials = new BasicAWSCredentials("", "");
                string errMsg = "";
                if (!ckAWS.GetCredentials(SecFile, ref region, ref amazonCredentials, ref errMsg))
                {
                    return new ckAWSResponse
                    {
                        Success = false,
                        Error = errMsg
                    };
                }

                // language is passed straight through as the Comprehend language code, for example
                // "es" or "en"; it is not validated here.
                using (AmazonComprehendClient client = new AmazonComprehendClient(amazonCredentials, region))
                {
                    Console.WriteLine("Calling DetectSentiment");
                    DetectSentimentRequest detectSentimentRequest = new DetectSentimentRequest()
                    {
                        Text = text,
                        LanguageCode = language
                    };
                    // A service rejection, such as an unsupported language, arrives as
                    // AmazonComprehendException and is returned as a failed response.
                    DetectSentimentResponse detectSentimentResponse = await client.DetectSentimentAsync(detectSentimentRequest).ConfigureAwait(continueOnCapturedContext: false);
                    ckConfig.GuardianCheck("AWSDetectSentiment", 1);
                    return new ckAWSResponse
                    {
                        Success = true,
                        Object = detectSentimentResponse.Sentiment.Value
                    };
                }
            }
            catch (AmazonComprehendException ex)
            {
                string error = (ex as Exception).Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "ComprehendDetectSentiment", 3, 3, error);
                return new ckAWSResponse
                {
                    Success = false,
                    Error = error
                };
            }
            catch (System.Exception ex)
            {
                string error = (ex as System.Exception).Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "ComprehendDetectSentiment", 3, 3, error);
                return new ckAWSResponse
                {
                    Success = false,
                    Error = error
                };
            }
        }

        /// <summary>
        /// Blocking wrapper over ComprehendDetectEntities. results is replaced only on success;
        /// otherwise errMsg carries the error.
        /// </summary>
        public static bool ComprehendDetectEntitiesSync(string text, string language, string SecFile, string customEndpoint, ref List<alreTra.ExtractionResult> results, ref string errMsg)
        {
            var oResp = ckAWS.ComprehendDetectEntities(text, language, SecFile, customEndpoint).GetAwaiter().GetResult();
            if (oResp.Success == true)
            {
                results = (List<alreTra.ExtractionResult>)oResp.Object;
                return true;
            }
            else
            {
                errMsg = oResp.Error;
                return false;
            }
        }
        /// <summary>
        /// Results are cached per text, language and customEndpoint under the key
        /// "AWSDetectEntities". A cache hit makes no service call and does not charge the
        /// guard.
        /// </summary>
        public static async Task<ckAWSResponse> ComprehendDetectEntities(string text, string language, string SecFile, string customEndpoint)
        {
            try
            {
                List<alreTra.ExtractionResult> results = new List<alreTra.ExtractionResult>();
                // The key joins language, custom endpoint and text with "|", so "es||Hola" means
                // no endpoint was given. The same text sent to different endpoints is therefore
                // cached separately.
                string cacheKey = language + "|" + customEndpoint + "|" + text;
                if (ckConfig.ExtractionCacheGet("AWSDetectEntities", cacheKey, ref results))
                {
                    // A cache hit returns before credentials are resolved, so neither the SecFile
                    // nor the "AWSCredential" guard is touched.
                    return new ckAWSResponse
                    {
                        Success = true,
                        Object = results
                    };
                }

                RegionEndpoint region = RegionEndpoint.GetBySystemName("us-east-2");

                BasicAWSCredentials amazonCredentials = new BasicAWSCredentials("", "");
                string errMsg = "";
                if (!ckAWS.GetCredentials(SecFile, ref region, ref amazonCredentials, ref errMsg))
                {
                    return new ckAWSResponse
                    {
                        Success = false,
                        Error = errMsg
                    };
                }

                using (AmazonComprehendClient client = new AmazonComprehendClient(amazonCredentials, region))
                {
                    DetectEntitiesRequest req = new DetectEntitiesRequest()
                    {
                        Text = text,
                        LanguageCode = language
                    };

                    // An empty customEndpoint uses Comprehend's built-in entity model; any other
                    // value is sent as EndpointArn so a custom recognizer is used.
                    if (customEndpoint != "")
                        req.EndpointArn = customEndpoint;

                    // The entity list is rebuilt from this response, replacing the empty list
                    // created before the cache lookup.
                    var detectEntitiesResponse = await client.DetectEntitiesAsync(req).ConfigureAwait(continueOnCapturedContext: false);
                    
                    results = new List<alreTra.ExtractionResult>();

                    string output = "";
                    foreach (Amazon.Comprehend.Model.Entity entity in detectEntitiesResponse.Entities)
                    {
                        var result = new alreTra.ExtractionResult();

                        // Score is a 0 to 1 fraction. Multiplying by 100 and casting to int
                        // truncates, so 0.8765 becomes 87.
                        result.Confidence = (int)(entity.Score * 100);
                        result.TextOriginal = entity.Text;
                        result.TextSolved = entity.Text;
                        result.Type = entity.Type;
                        // BeginOffset is the entity's character offset in the submitted text.
                        // Calling .Value throws when the offset is missing, which ends in a failed
                        // response.
                        result.Start = entity.BeginOffset.Value;
                        results.Add(result);
                        output = output + Environment.NewLine + entity.Type + "=" + entity.Text;
                    }

                    // The cache is filled before the guard call, so later identical requests are
                    // answered from the cache without a service call.
                    ckConfig.ExtractionCacheSet("AWSDetectEntities", cacheKey, results);
                    ckConfig.GuardianCheck("AWSDetectEntities", 1);
                    return new ckAWSResponse
                    {
                        Success = true,
                        Object = results
                    };
                }
            }
            catch (AmazonComprehendException ex)
            {
                string error = (ex as Exception).Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "ComprehendDetectEntities", 3, 3, error);
                return new ckAWSResponse
                {
                    Success = false,
                    Error = error
                };
            }
            catch (System.Exception ex)
            {
                string error = (ex as System.Exception).Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "ComprehendDetectEntities", 3, 3, error);
                return new ckAWSResponse
                {
                    Success = false,
                    Error = error
                };
            }
        }

        /// <summary>
        /// Blocking wrapper over ComprehendDetectKeyPhrases. results is replaced only on success,
        /// and errMsg is not set on failure.
        /// </summary>
        public static bool ComprehendDetectKeyPhrasesSync(string text, string language, string SecFile, ref List<alreTra.ExtractionResult> results, ref string errMsg)
        {
            var oResp = ckAWS.ComprehendDetectKeyPhrases(text, language, SecFile).GetAwaiter().GetResult();
            if (oResp.Success == true)
            {
                results = (List<alreTra.ExtractionResult>)oResp.Object;
                return true;
            }
            return false;

        }
        /// <summary>
        /// This uses the same caching and guard pattern as entity detection. The cache key is the
        /// text and language under "AWSDetectKeyPhrases", and Type is left unset on each result.
        /// </summary>
        public static async Task<ckAWSResponse> ComprehendDetectKeyPhrases(string text, string language, string SecFile)
        {
            try
            {

                List<alreTra.ExtractionResult> results = new List<alreTra.ExtractionResult>();
                // Key phrases have no custom endpoint, so the key is just language and text, for
                // example "en|Some text".
                string cacheKey = language + "|" + text;
                // On a hit, the cached list is returned without resolving credentials or calling
                // the service.
                if (ckConfig.ExtractionCacheGet("AWSDetectKeyPhrases", cacheKey, ref results))
                {
                    return new ckAWSResponse
                    {
                        Success = true,
                        Object = results
                    };
                }

                RegionEndpoint region = RegionEndpoint.GetBySystemName("us-east-2");

                BasicAWSCredentials amazonCredentials = new BasicAWSCredentials("", "");
                string errMsg = "";
                if (!ckAWS.GetCredentials(SecFile, ref region, ref amazonCredentials, ref errMsg))
                {
                    return new ckAWSResponse
                    {
                        Success = false,
                        Error = errMsg
                    };
                }

                using (AmazonComprehendClient client = new AmazonComprehendClient(amazonCredentials, region))
                {
                    DetectKeyPhrasesRequest req = new DetectKeyPhrasesRequest()
                    {
                        Text = text,
                        LanguageCode = language
                    };

                    var detectKeyPhrasesResponse = await client.DetectKeyPhrasesAsync(req).ConfigureAwait(continueOnCapturedContext: false);

                    string output = "";
                    results = new List<alreTra.ExtractionResult>();
                    foreach (KeyPhrase keyPhrase in detectKeyPhrasesResponse.KeyPhrases)
                    {
                        var result = new alreTra.ExtractionResult();

                        // The score uses the same truncating 0 to 100 conversion as entities, so
                        // 0.999 becomes 99.
                        result.Confidence = (int)(keyPhrase.Score * 100);
                        result.TextOriginal = keyPhrase.Text;
                        result.TextSolved = keyPhrase.Text;
                        result.Start = keyPhrase.BeginOffset.Value;
                        results.Add(result);
                        output = output + Environment.NewLine + keyPhrase.Text;
                    }

                    // The cache is filled before the guard is charged under "AWSDetectKeyPhrases",
                    // the same order entity detection uses.
                    ckConfig.ExtractionCacheSet("AWSDetectKeyPhrases", cacheKey, results);
                    ckConfig.GuardianCheck("AWSDetectKeyPhrases", 1);
                    return new ckAWSResponse
                    {
                        Success = true,
                        Object = results
                    };
                }
            }
            catch (AmazonComprehendException ex)
            {
                string error = (ex as Exception).Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "ComprehendDetectKeyPhrases", 3, 3, error);
                return new ckAWSResponse
                {
                    Success = false,
                    Error = error
                };
            }
            catch (System.Exception ex)
            {
                string error = (ex as System.Exception).Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "ComprehendDetectKeyPhrases", 3, 3, error);
                return new ckAWSResponse
                {
                    Success = false,
                    Error = error
                };
            }
        }
        /// <summary>
        /// Blocking wrapper over ComprehendClassify. predictionLabeled is replaced only on success;
        /// otherwise errMsg carries the error.
        /// </summary>
        public static bool ComprehendClassifySync(string text, string endpointARN, string SecFile, ref DralanexPredictionLabeled predictionLabeled, ref string errMsg)
        {
            var oResp = ckAWS.ComprehendClassify(text, endpointARN, SecFile).GetAwaiter().GetResult();
            if (oResp.Success == true)
            {
                predictionLabeled = (DralanexPredictionLabeled)oResp.Object;
                return true;
            }
            else
            {
                errMsg = oResp.Error;
                return false;
            }
        }
        /// <summary>
        /// Classifies text against a custom Comprehend endpoint. Object holds a
        /// DralanexPredictionLabeled with the first returned class as CLASSIFICATION_ID and every
        /// class's score keyed by name.
        /// </summary>
        public static async Task<ckAWSResponse> ComprehendClassify(string text, string endpointARN, string SecFile)
        {
            try
            {
                //https://docs.aws.amazon.com/comprehend/latest/dg/tutorial-reviews-customize-classifier.html
                RegionEndpoint region = RegionEndpoint.GetBySystemName("us-east-2");

                BasicAWSCredentials amazonCredentials = new BasicAWSCredentials("", "");
                string errMsg = "";
                if (!ckAWS.GetCredentials(SecFile, ref region, ref amazonCredentials, ref errMsg))
                {
                    return new ckAWSResponse
                    {
                        Success = false,
                        Error = errMsg
                    };
                }

                // The text is cut to its first 4900 UTF-16 characters before it is sent, so a
                // 6000-character text loses its last 1100 characters.
                if (text.Length > 4900)
                    text = text.Substring(0, 4900);

                using (var client = new AmazonComprehendClient(amazonCredentials, region))
                {
                    var request = new ClassifyDocumentRequest()
                    {
                        Text = text,
                        EndpointArn = endpointARN
                    };
                    ClassifyDocumentResponse classifyDocumentResponse = await client.ClassifyDocumentAsync(request).ConfigureAwait(continueOnCapturedContext: false);

                    var res = new DralanexPredictionLabeled();
                    // For example, classes returned as A 0.9 and then B 0.1 give CLASSIFICATION_ID
                    // "A" and the scores A 0.9 and B 0.1. A repeated class name makes Score.Add
                    // throw. When Classes is empty, neither field is assigned here.
                    foreach (DocumentClass docClass in classifyDocumentResponse.Classes)
                    {
                        if (res.CLASSIFICATION_ID == null)
                            res.CLASSIFICATION_ID = docClass.Name;
                        if (res.Score == null)
                            res.Score = new Dictionary<string, float>();
                        res.Score.Add(docClass.Name, docClass.Score.Value);
                    }

                    // The guard is charged under "AWSComprehendClassify" only after the endpoint
                    // answered.
                    ckConfig.GuardianCheck("AWSComprehendClassify", 1);

                    return new ckAWSResponse
                    {
                        Success = true,
                        Object = res
                    };
                }
            }
            catch (AmazonComprehendException ex)
            {
                string error = (ex as Exception).Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "ComprehendClassify", 3, 3, error);
                return new ckAWSResponse
                {
                    Success = false,
                    Error = error
                };
            }
            catch (System.Exception ex)
            {
                string error = (ex as System.Exception).Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "ComprehendClassify", 3, 3, error);
                return new ckAWSResponse
                {
                    Success = false,
                    Error = error
                };
            }
        }

        /// <summary>
        /// Blocking wrapper over SageMakerClassify. prediction receives the decoded reply text
        /// exactly as the endpoint returned it.
        /// </summary>
        public static bool SageMakerClassifySync(string text, string endpointARN, string SecFile, ref string prediction, ref string errMsg)
        {
            var oResp = ckAWS.SageMakerClassify(text, endpointARN, SecFile).GetAwaiter().GetResult();
            if (oResp.Success == true)
            {
                prediction = (string)oResp.Object;
                return true;
            }
            else
            {
                errMsg = oResp.Error;
                return false;
            }
        }
        /// <summary>
        /// Invokes a SageMaker endpoint with the text as a one-column CSV body and returns the raw
        /// reply, decoded as ASCII, in Object. The endpointARN argument is passed as EndpointName.
        /// </summary>
        public static async Task<ckAWSResponse> SageMakerClassify(string text, string endpointARN, string SecFile)
        {
            try
            {
                RegionEndpoint region = RegionEndpoint.GetBySystemName("us-east-2");

                BasicAWSCredentials amazonCredentials = new BasicAWSCredentials("", "");
                string errMsg = "";
                if (!ckAWS.GetCredentials(SecFile, ref region, ref amazonCredentials, ref errMsg))
                {
                    return new ckAWSResponse
                    {
                        Success = false,
                        Error = errMsg
                    };
                }

                // A "TEXTO" header line is added and commas become spaces so the text stays in one
                // CSV column. For example, "hola, mundo" becomes "TEXTO", a newline, then "hola
                // mundo" with two spaces.
                text = "TEXTO" + Environment.NewLine + text.Replace(",", " ");

                using (var client = new AmazonSageMakerRuntimeClient(amazonCredentials, region))
                {
                    var request = new InvokeEndpointRequest();

                    // Encoding.ASCII turns every non-ASCII character, such as an accented letter,
                    // into "?". The same applies when the reply is decoded below.
                    byte[] dataAsBytes = Encoding.ASCII.GetBytes(text);
                    request.ContentType = "text/csv";
                    request.Body = new MemoryStream(dataAsBytes);
                    request.EndpointName = endpointARN;

                    // The reply body is not parsed here; its format depends on the model behind
                    // the endpoint.
                    var response = await client.InvokeEndpointAsync(request).ConfigureAwait(continueOnCapturedContext: false);
                    var body = response.Body;

                    // The guard is charged under "AWSSageMaker" after the endpoint replied and
                    // before the reply is decoded.
                    ckConfig.GuardianCheck("AWSSageMaker", 1);

                    return new ckAWSResponse
                    {
                        Success = true,
                        Object = Encoding.ASCII.GetString(body.ToArray())
                    };
                }
            }
            catch (Amazon.SageMaker.AmazonSageMakerException ex)
            {
                // SageMaker exceptions and all other exceptions are logged under "SageMaker" at
                // level 3 and returned as Error.
                var errMsg = (ex as Exception).Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "SageMaker", 3, 3, errMsg);
                return new ckAWSResponse
                {
                    Success = false,
                    Error = errMsg
                };
            }
            catch (System.Exception ex)
            {
                var errMsg = (ex as System.Exception).Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("AWSServices", "SageMaker", 3, 3, errMsg);
                return new ckAWSResponse
                {
                    Success = false,
                    Error = errMsg
                };
            }
        }

    }
}
