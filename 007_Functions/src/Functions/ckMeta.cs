/*
 * Builds WhatsApp request bodies for a template or a plain text message and posts them through a
 * REST call configured by a secured API file. Both builders pass their JSON to WhatsAppSendJson,
 * which runs a guardian check, sends the POST and reads the first message id from the reply. A
 * second guardian call in a finally block runs on each exit from that method.
 */
using DraviVo.ThImgOps;
using System;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using ckServices;
using System.Net.Http;
using Newtonsoft.Json;

namespace Functions
{
    public static class ckMeta
    {




        public async static Task<ckAWSResponse> WhatsAppSendTemplate(string apiSecFileName, string whatsappTo, string templateName, string language)
        {
            // The template name and language go through JsonConvert.ToString, which quotes and
            // escapes them; a null value becomes an empty JSON string.
            string jsonBody = "{ \"messaging_product\": \"whatsapp\", " +
                "\"to\": \"" + whatsappTo + "\", " +
                "\"type\": \"template\", " +
                "\"template\": { \"name\": " + JsonConvert.ToString(templateName ?? "") + ", \"language\": { \"code\": " + JsonConvert.ToString(language ?? "") + " } } }";

            return ckMeta.WhatsAppSendJson(apiSecFileName, jsonBody);

        }



        public async static Task<ckAWSResponse> WhatsAppSendMessage(string apiSecFileName, string whatsappTo, string messageText)
        {
            // The message text is escaped the same way, so quotes or line breaks in it still give
            // valid JSON.
            string jsonBody = "{ \"messaging_product\": \"whatsapp\"," +
                "\"recipient_type\": \"individual\", " +
                "\"to\": \"" + whatsappTo + "\"," +
                " \"type\": \"text\", " +
                "\"text\": { \"body\": " + JsonConvert.ToString(messageText ?? "") + "}}";

            return ckMeta.WhatsAppSendJson(apiSecFileName, jsonBody);

        }

        public static ckAWSResponse WhatsAppSendJson(string apiSecFileName, string jsonBody)
        {
            string outputStr = "";
            try
            {

                if (!ckConfig.GuardianCheck("MetaWhatsapp")) return new ckAWSResponse() { Success = false, Error = "Guardian check " };

                string error = "";

                // Posts the body with a timeout value of 20000; on failure, the error text comes
                // back prefixed with "API ".
                if (!ServiceManager.RestEngineExecuteSecFileAPI(apiSecFileName, "", "", "", "POST", null, jsonBody, "", 20000, ref outputStr, ref error))
                {
                    return new ckAWSResponse() { Success = false, Error = "API " + error };
                }

                dynamic jsonObject = JsonConvert.DeserializeObject(outputStr);

                // The first entry in "messages" with a non-empty id wins; if none has one, the raw
                // reply is returned as the error.
                foreach (var item in jsonObject.SelectToken("messages"))
                {
                    if (item.SelectToken("id").ToString() != "")
                    {

                        return new ckAWSResponse() { Success = true, Object = item.SelectToken("id").ToString() };


                    }
                }

                return new ckAWSResponse() { Success = false, Error = outputStr };
            }

            catch (Exception ex)
            {
                string ErrorString = ex.Message;
                // Template and text sends both log under the same "WhatsApp.SendTemplate" label.
                ThGdip.DralanexTrackLog("Meta", "WhatsApp.SendTemplate", 3, 3, ErrorString);
                return new ckAWSResponse() { Success = false, Error = ErrorString };
            }
            finally
            {

                // This also runs when the guardian check above fails and returns early.
                ckConfig.GuardianCheck("MetaWhatsapp", 1);

            }
        }

    }//class Meta
}
