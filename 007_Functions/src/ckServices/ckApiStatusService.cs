using System;
using System.Reflection;
using DraviVo;
using prireVia.Api.V1;
using Functions;

namespace ckServices
{
    /// <summary>
    /// Arma la respuesta del endpoint de estado de la API sin depender de ventanas:
    /// lee el estado vivo del servicio con <c>ckConfig.DralanexGetState</c>.
    ///
    /// El detalle de la cola (Queued/Processing/Done/Failed) se lee del filesystem con
    /// paths absolutos derivados de <see cref="ckConfig.RootPathGet"/>.
    /// </summary>
    public static class ckApiStatusService
    {
        /// <summary>
        /// RootPath/JobsAPIQueue: archivos de jobs recibidos a la espera de ser tomados.
        /// </summary>
        private const string QueuedFolder = "JobsAPIQueue";

        /// <summary>
        /// RootPath/JobsTemp: cada carpeta representa un job en ejecución (Processing).
        /// </summary>
        private const string ProcessingFolder = "JobsTemp";

        /// <summary>
        /// RootPath/JobsAPIDone: cada carpeta representa un job completado.
        /// </summary>
        private const string DoneFolder = "JobsAPIDone";

        /// <summary>
        /// RootPath/JobsAPIError: los ".err" de los jobs fallidos.
        /// </summary>
        private const string ErrorFolder = "JobsAPIError";

        /// <summary>
        /// Never throws: a failing state read degrades to "unhealthy", and the reason and queue
        /// counts are exposed only when includeDetail is true.
        /// </summary>
        public static ServiceStatusResponse Get(bool includeDetail)
        {
            // Estado vivo del servicio. Nunca relanza: si la lectura revienta,
            // degrada a "unhealthy" con la razón en vez de tirar abajo el endpoint.
            string reason = "";
            // Assigned on both paths below, so the response always reflects either the live state
            // or a forced false.
            bool active;
            try
            {
                active = ckConfig.DralanexGetState(ref reason);
            }
            catch (Exception ex)
            {
                ckConfig.TrackLog("ckApiStatusService", 1, ex.GetType().Name + ": " + ex.Message);
                active = false;
                reason = "State check failed.";
            }

            ServiceStatusResponse response = new ServiceStatusResponse
            {
                State = active ? "healthy" : "unhealthy",
                Message = includeDetail ? reason : null,
                Version = GetServiceVersion(),
                ServerTimeUtc = DateTime.UtcNow
            };

            if (includeDetail)
            {
                response.Queue = ReadQueueCounts();
            }

            return response;
        }

        /// <summary>
        /// A failure partway through is logged and the counts read so far are kept; the rest stay
        /// at their defaults.
        /// </summary>
        private static QueueStatus ReadQueueCounts()
        {
            QueueStatus queue = new QueueStatus();
            try
            {
                string rootPath = ckConfig.RootPathGet();
                // Queued counts every file in the folder, while Failed counts only ".err" files.
                queue.Queued = CountFiles(System.IO.Path.Combine(rootPath, QueuedFolder), "*.*");
                // Processing and Done count subdirectories, one per job, so loose files in those
                // folders are ignored.
                queue.Processing = CountDirectories(System.IO.Path.Combine(rootPath, ProcessingFolder));
                queue.Done = CountDirectories(System.IO.Path.Combine(rootPath, DoneFolder));
                queue.Failed = CountFiles(System.IO.Path.Combine(rootPath, ErrorFolder), "*.err");
            }
            catch (Exception ex)
            {
                ckConfig.TrackLog("ckApiStatusService.Queue", 1, ex.GetType().Name + ": " + ex.Message);
            }
            return queue;
        }

        /// <summary>
        /// A missing folder counts as zero rather than as an error, so a fresh install reports an
        /// empty queue.
        /// </summary>
        private static int CountFiles(string fullPath, string searchPattern)
        {
            if (!System.IO.Directory.Exists(fullPath))
            {
                return 0;
            }
            return System.IO.Directory.GetFiles(fullPath, searchPattern).Length;
        }

        private static int CountDirectories(string fullPath)
        {
            if (!System.IO.Directory.Exists(fullPath))
            {
                return 0;
            }
            return System.IO.Directory.GetDirectories(fullPath).Length;
        }

        /// <summary>
        /// Returns null when there is no entry assembly, its location is empty, or reading version
        /// info throws.
        /// </summary>
        private static string GetServiceVersion()
        {
            try
            {
                // La versión sale del ensamblado que hospeda la API.
                // Null si no se pudo determinar.
                string location = System.Reflection.Assembly.GetEntryAssembly()?.Location;
                if (string.IsNullOrEmpty(location)) return null;
                return System.Diagnostics.FileVersionInfo.GetVersionInfo(location).FileVersion;
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}
