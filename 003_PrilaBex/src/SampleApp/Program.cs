/*
 * Reads listener, certificate and request-size settings from the shared configuration into static
 * fields, each keeping its default when reading throws. It then checks the secrets subsystem and
 * stops with an exit code if that check fails. Only after that does it build and run a host that
 * can run as a Windows service, registers the background robot service and the startup class, and
 * configures Kestrel from those static fields. The host builder callbacks read the fields again,
 * so Main must set them first; the certificate password field is decrypted and overwritten inside
 * those callbacks.
 */
using Functions;
using Functions.Security;
using Microsoft.AspNetCore.Hosting;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using System;
using System.IO;
using System.Net;
using System.Threading.Tasks;

namespace SampleApp
{
    public class Program
    {
        // Configure Server Listenings
        private static int       iPortHttp = 0;
        /// <summary>
        /// Default HTTPS port, kept when the configured value cannot be read; zero turns the HTTPS
        /// listener off.
        /// </summary>
        private static int       iPortHttps = 5001;
        /// <summary>
        /// Certificate file passed to UseHttps; the default name comes back both when reading
        /// throws and when the configured name is empty.
        /// </summary>
        private static string    sCertifName = "DralanexWebScanApi.pfx";
        /// <summary>
        /// Empty means the certificate opens without a password; null is set later only when
        /// decryption failed, and it blocks the HTTPS listener.
        /// </summary>
        private static string    sCertifPass = ""; 
        // Max request body size. El default de Kestrel es 30 MB;
        // override vía APIMaxRequestBodyMB.
        private static long      lMaxRequestBodyBytes = 64L * 1024L * 1024L;


        /// <summary>
        /// Each setting has its own try block, so one failing property keeps its default while the
        /// others still load.
        /// </summary>
        public static async Task Main(string[] args)
        {
            // Read config
            string sRoot = Functions.ckConfig.RootPathGet();

            try
            {
                // If this read throws, the port stays 0 and no plain HTTP listener is opened.
                iPortHttp = Functions.ckConfig.oDralanexConfig.APIPortHttp;
            }
            catch
            {
                Functions.ckConfig.TrackLog("DralanexAPI", ckConfig.DEBUG_LevelError, "Startup.Err reading config: Using default port");
            }
            try
            {
                iPortHttps = Functions.ckConfig.oDralanexConfig.APIPortHttps;
            }
            catch
            {
                Functions.ckConfig.TrackLog("DralanexAPI", ckConfig.DEBUG_LevelError, "Startup.Err reading config: Using default secure port");
            }
            try
            {
                sCertifName = Functions.ckConfig.oDralanexConfig.APIsCertifName;
                if (string.IsNullOrEmpty(sCertifName))
                {
                    sCertifName = "DralanexWebScanApi.pfx";
                }
            }
            catch
            {
                Functions.ckConfig.TrackLog("DralanexAPI", ckConfig.DEBUG_LevelError, "Startup.Err reading config: Using default Certificate");
            }
            try
            {
                sCertifPass = Functions.ckConfig.oDralanexConfig.APIsCertifPass ?? "";
            }
            catch
            {
                Functions.ckConfig.TrackLog("DralanexAPI", ckConfig.DEBUG_LevelError, "Startup.Err reading config: No certificate password configured");
            }
            try
            {
                // The configured megabytes are clamped to the range 1 to 512 before conversion, so
                // 0 becomes 1 MB (1,048,576 bytes) and 1000 becomes 512 MB (536,870,912 bytes).
                int iMB = Functions.ckConfig.oDralanexConfig.APIMaxRequestBodyMB;
                if (iMB < 1) iMB = 1;
                if (iMB > 512) iMB = 512;
                lMaxRequestBodyBytes = (long)iMB * 1024L * 1024L;
            }
            catch
            {
                Functions.ckConfig.TrackLog("DralanexAPI", ckConfig.DEBUG_LevelError, "Startup.Err reading config: Using default request body limit");
            }

            // iPortHttp != 0 es un canal HTTP EN CLARO: queda advertido en el log.
            if (iPortHttp != 0)
            {
                Functions.ckConfig.TrackLog("DralanexAPI", ckConfig.DEBUG_LevelError,
                    "Startup.WARN: puerto HTTP en claro habilitado (" + iPortHttp.ToString() +
                    "). Las credenciales de api/Security/GetToken viajan sin cifrar hasta el redirect. " +
                    "Poner APIPortHttp=0 salvo que un consumidor heredado lo necesite.");
            }

            // NO arrancar el servicio con el subsistema de secretos caído: operar con la
            // clave equivocada reescribiría los secretos compartidos.
            try
            {
                // This runs before any host exists, so no listener opens when the secrets store
                // under the root's SecFiles folder is missing or fails its self-check; a false
                // result becomes an exception so both cases share one log and exit path.
                Functions.Security.Secrets.EnsureAvailable(System.IO.Path.Combine(sRoot, "SecFiles"));
                if (!Functions.Security.Secrets.VerifyInstallation())
                {
                    throw new System.InvalidOperationException("Secrets.VerifyInstallation() devolvió false: el subsistema de cifrado no opera correctamente en esta máquina.");
                }
            }
            catch (System.Exception oEx)
            {
                Functions.ckConfig.TrackLog("DralanexAPI", ckConfig.DEBUG_LevelError,
                    "Startup.FATAL: el subsistema de secretos no está disponible (" + oEx.GetType().Name + "): " + oEx.Message +
                    " -- El servicio NO arranca a propósito: operar con la clave equivocada reescribiría los secretos compartidos y los dejaría ilegibles para el resto de los puestos.");
                // Setting ExitCode and returning, rather than rethrowing, ends the process with
                // this code and never builds the host.
                Environment.ExitCode = 78; // EX_CONFIG
                return;
            }

            try
            {
                // RunAsync completes when the host stops; a failure while building or running is
                // logged and reported with an exit code that differs from the secrets failure.
                await CreateHostBuilder(args).Build().RunAsync();
            }
            catch (System.Exception oEx)
            {
                Functions.ckConfig.TrackLog("DralanexAPI", ckConfig.DEBUG_LevelError, "Startup.Err creating host: " + oEx.Message);
                Environment.ExitCode = 70; // EX_SOFTWARE
            }
        }

        /// <summary>
        /// The callbacks below run after Main has loaded the static fields, so they see the
        /// configured or default values.
        /// </summary>
        public static IHostBuilder CreateHostBuilder(string[] args) =>
            Host.CreateDefaultBuilder(args)
                .UseWindowsService()
                .ConfigureServices((b, servic) =>
                {
                    servic.AddHostedService<PrilaBex.DralanexRobot>();
                    // Opciones de Kestrel desde la sección "Kestrel" de la configuración.
                    servic.Configure<Microsoft.AspNetCore.Server.Kestrel.Core.KestrelServerOptions>(b.Configuration.GetSection("Kestrel"));
                })
                .ConfigureWebHostDefaults(webBuilder =>
                {
                    // Decrypt the certificate password (if it was protected at rest)
                    if (Functions.Security.Secrets.IsProtected(sCertifPass))
                    {
                        try
                        {
                            // The decrypted text replaces the stored value, so the listener code
                            // sees only plain text, an empty string, or null.
                            sCertifPass = Functions.Security.Secrets.DecryptSecFileCbc(sCertifPass, "APIsCertifPass");
                        }
                        catch (System.Exception oEx)
                        {
                            Functions.ckConfig.TrackLog("DralanexAPI", ckConfig.DEBUG_LevelError,
                                "Startup.Err descifrando APIsCertifPass (" + oEx.GetType().Name + "). No se abrirá el listener HTTPS.");
                            // Null marks a failed decryption, which is different from an empty
                            // password, and it is checked before the HTTPS listener is opened.
                            sCertifPass = null;
                        }
                    }

                    // Kestrel security & scale:
                    webBuilder.ConfigureKestrel(serverOptions =>
                    {
                        // Applies the size clamped in Main, or 64 MB if the setting could not be
                        // read.
                        serverOptions.Limits.MaxRequestBodySize = lMaxRequestBodyBytes;

                        // Start the WEB SERVICE ON THE INDEPENDENT PORT.
                        // (iPortHttp=0 -> desactivado.)
                        try
                        {
                            if (iPortHttp != 0)
                            {
                                // Plain HTTP binds only to the loopback address, so only this
                                // machine can reach it, while HTTPS below binds to every
                                // interface.
                                serverOptions.Listen(System.Net.IPAddress.Loopback, iPortHttp);
                                Functions.ckConfig.TrackLog("DralanexAPI", Functions.ckConfig.DEBUG_LevelActionForced, "Startup.HTTP Listening on port: " + iPortHttp.ToString());
                            }
                        }
                        catch (System.Exception Ex)
                        {
                            Functions.ckConfig.TrackLog("DralanexAPI", ckConfig.DEBUG_LevelError, "Startup.Err HTTP Listening: " + Ex.Message);
                        }

                        // Start the WEB SERVICE ON THE INDEPENDENT port https
                        // (iPortHttps=0 -> desactivado.)
                        try
                        {
                            if (iPortHttps != 0)
                            {
                            // Si el cert podia estar cifrado y no se pudo descifrar, no abrimos HTTPS
                            // (se volveria sin password o arrancaria con default -- ambos incorrectos).
                            if (sCertifPass == null)
                            {
                                Functions.ckConfig.TrackLog("DralanexAPI", ckConfig.DEBUG_LevelError, "Startup.HTTPs NO habilitado: la contraseña del certificado no se pudo descifrar.");
                            }
                            else
                            {
                            serverOptions.Listen(System.Net.IPAddress.Any, iPortHttps,
                                listenOptions =>
                                {
                                    // A non-empty password goes to the UseHttps overload that
                                    // takes one; an empty password uses the overload that opens
                                    // the certificate file without one.
                                    if (string.IsNullOrEmpty(sCertifPass))
                                    {
                                        listenOptions.UseHttps(sCertifName);
                                    }
                                    else
                                    {
                                        listenOptions.UseHttps(sCertifName, sCertifPass);
                                    }
                                    Functions.ckConfig.TrackLog("DralanexAPI", ckConfig.DEBUG_LevelActionForced, "Startup.HTTPs Listening on port: " + iPortHttps.ToString());
                                });
                            }
                            }
                        }
                        catch (System.Exception Ex)
                        {
                            // A failure on either listener is only logged, so an HTTP error does
                            // not skip the HTTPS setup, and an HTTPS error does not undo the HTTP
                            // listener.
                            Functions.ckConfig.TrackLog("DralanexAPI", ckConfig.DEBUG_LevelError, "Startup.Err HTTPs certificate (" + System.IO.Path.Combine(AppContext.BaseDirectory, sCertifName) + ") : " + Ex.Message);
                        }
                    });

                    
                
                    // Registers the startup class, whose methods the web host calls to add
                    // services and build the request pipeline.
                    webBuilder.UseStartup<PrilaBex.Startup>();
                });
    }
}
