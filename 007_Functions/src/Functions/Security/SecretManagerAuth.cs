using System;
using System.Collections.Generic;
using App.ConcurrencyDemo;
using MelnoRo.Functions;
using DraviVo;

namespace Functions.Security
{
    /// <summary>
    /// Un usuario interno como lo ve el autenticador: sólo lo necesario para 
    /// decidir y construir AuthenticationData.
    /// </summary>
    public sealed class DralanexUserRecord
    {
        public string UserID { get; }
        public string StoredPassword { get; }
        public string DisplayName { get; }
        public bool IsAdmin { get; }

        public DralanexUserRecord(string userID, string storedPassword, string displayName, bool isAdmin)
        {
            UserID = userID;
            StoredPassword = storedPassword;
            DisplayName = displayName;
            IsAdmin = isAdmin;
        }
    }

    /// <summary>
    /// Resultado de autenticar. Ninguna información sensible.
    /// </summary>
    public sealed class AuthenticationOutcome
    {
        public bool Success { get; internal set; }
        public string UserID { get; internal set; }
        public string DisplayName { get; internal set; }
        public bool IsAdmin { get; internal set; }

        /// <summary>
        /// Si no es null, la contraseña del usuario todavía estaba almacenada 
        /// en claro y ya vale este hash: el código debe persistirlo en lugar de
        /// la contraseña original.
        /// </summary>
        public string UpgradedPasswordHash { get; internal set; }

        /// <summary>
        /// Motivo de depuración. NO debe mostrarse a un usuario final: distinguir
        /// "no existe" de "contraseña mala" da un oráculo de enumeración.
        /// </summary>
        public string ErrorMessage { get; internal set; }
    }

    /// <summary>
    /// Autenticación de login interno (AuthenticationMode.Internal) contra la lista de usuarios
    /// del config global. Las contraseñas se verifican con PasswordHasher sobre una lista en memoria.
    /// </summary>
    public static class InternalAuthenticator
    {
        private const string Ctx = "InternalAuth";

        /// <summary>Mensaje único y opaco para toda falla de usuario/contraseña.</summary>
        public const string GenericFailureMessage = "Invalid User/Password";

        /// <summary>
        /// Hash contra el que se verifica cuando el usuario no existe.
        /// 
        /// Hay que pagar el mismo costo aunque el usuario no exista: si la 
        /// contraseña se verifica sólo cuando el usuario existe, el login responde
        /// mucho más rápido para un usuario falso que para uno real, y eso 
        /// le basta a un atacante para enumerar las cuentas válidas midiendo el
        /// tiempo de respuesta.
        /// </summary>
        private static readonly string DummyHash = BuildDummyHash();

        private static string BuildDummyHash()
        {
            try
            {
                return PasswordHasher.DummyHashForTiming();
            }
            catch (Exception ex)
            {
                // Sólo se degrada la igualación de tiempos.
                SecurityLog.LogWarn(Ctx, "No se pudo preparar el hash de igualación de tiempos: " + ex.Message +
                         ". La autenticación funciona, pero un atacante puede distinguir " +
                         "usuarios existentes de inexistentes midiendo el tiempo de respuesta.");
                return null;
            }
        }

        /// <summary>Gasta el mismo tiempo que una verificación real, contra un hash que nadie conoce.</summary>
        private static void DummyVerify(string password)
        {
            if (DummyHash == null) return;
            PasswordHasher.Verify(DummyHash, password ?? "", out bool _);
        }

        /// <summary>
        /// Autentica contra DralanexAuthenticationData.AuthenticationDralanexUsers.
        /// </summary>
        /// <remarks>
        /// Como si/no al inicio de sesión: devuelve el Id resuelto, si es Administrador, y un 
        /// mensaje de error "genérico" para no decir si el usuario existe o simplemente no se
        /// escribió bien la contraseña. Porque saber los dos ayuda a atacar.
        /// </remarks>
        public static bool LoginInternalPwdUser(ref string loginId, string loginPass, out bool isAdmin,
                                     out string errMsg)
        {
            isAdmin = false;
            errMsg = GenericFailureMessage;

            try
            {
                ThDralanexConfig cfg = ckConfig.oDralanexConfig;
                if (cfg == null)
                {
                    SecurityLog.LogException(Ctx, null, "No hay configuración cargada; no se puede autenticar a nadie.");
                    return false;
                }

                if (cfg.AuthenticationMode != AuthenticationMode.Internal)
                {
                    SecurityLog.LogException(Ctx, null,
                        $"Login interno invocado con AuthenticationMode={cfg.AuthenticationMode}. " +
                        "No corresponde a este camino de autenticación.");
                    return false;
                }

                // De la configuración a los registros que el autenticador entiende.
                var records = new List<DralanexUserRecord>();
                if (cfg.AuthenticationDralanexUsers != null)
                {
                    foreach (var u in cfg.AuthenticationDralanexUsers)
                    {
                        if (u == null) continue;
                        records.Add(new DralanexUserRecord(
                            u.UserID, u.UserPass, u.UserName, u.UserTokenAdmin));
                    }
                }

                AuthenticationOutcome outcome = Authenticate(records, loginId, loginPass);
                if (!outcome.Success)
                {
                    errMsg = outcome.ErrorMessage;
                    return false;
                }

                isAdmin = outcome.IsAdmin;
                loginId = outcome.UserID;
                errMsg = "";

                if (outcome.UpgradedPasswordHash != null)
                    PersistUpgradedPassword(cfg, outcome.UserID, outcome.UpgradedPasswordHash);

                return true;
            }
            catch (Exception ex)
            {
                SecurityLog.LogException(Ctx, ex, $"Fallo inesperado en el login interno de '{loginId}'");
                isAdmin = false;
                errMsg = GenericFailureMessage;
                return false;
            }
        }

        /// <summary>
        /// Reescribe el registro del usuario con el hash nuevo y guarda la 
        /// configuración, para que las contraseñas instaladas a mano (en claro, 
        /// como estaban guardadas antes) queden hasheadas sin intervención.
        /// </summary>
        /// <remarks>
        /// El login no depende de que el guardado funcione: si la migración no quedó 
        /// guardada, se reintenta en el próximo ingreso; nunca se bloquea al usuario.
        /// </remarks>
        private static void PersistUpgradedPassword(ThDralanexConfig cfg, string userId, string upgradedPasswordHash)
        {
            try
            {
                bool matched = false;
                foreach (var u in cfg.AuthenticationDralanexUsers)
                {
                    if (u != null && string.Equals(u.UserID, userId, StringComparison.Ordinal))
                    {
                        u.UserPass = upgradedPasswordHash;
                        matched = true;
                        break;
                    }
                }

                if (!matched)
                {
                    SecurityLog.LogWarn(Ctx, $"No se encontró al usuario '{userId}' para persistir su contraseña migrada. Se reintenta en el próximo login.");
                    return;
                }
                string errMsg = "";
                cfg.SaveConfig(ref errMsg);

                SecurityLog.LogInfo(Ctx, $"Contraseña del usuario '{userId}' migrada a hash en este login.");
            }
            catch (Exception ex)
            {
                SecurityLog.LogWarn(Ctx, $"No se pudo persistir la contraseña migrada de '{userId}': {ex.Message}. " +
                         "El login se acepta igual y se reintenta en el próximo ingreso.");
            }
        }

        /// <summary>
        /// Núcleo de autenticación, pensado para probarse sin ckConfig: se le pasan
        /// sólo los usuarios. Nunca lanza; los errores del autenticador se registran
        /// y se devuelve resultado negativo con mensaje opaco.
        /// </summary>
        public static AuthenticationOutcome Authenticate(IEnumerable<DralanexUserRecord> users,
                                                         string userName, string password)
        {
            var outcome = new AuthenticationOutcome
            {
                Success = false,
                IsAdmin = false,
                UserID = userName,
                ErrorMessage = GenericFailureMessage
            };

            try
            {
                if (string.IsNullOrWhiteSpace(userName) || string.IsNullOrEmpty(password))
                {
                    SecurityLog.LogInfo(Ctx, ""); // Un usuario o contraseña vacía es con frecuencia un problema de la aplicación cliente.
                    return outcome;
                }

                if (users == null)
                {
                    SecurityLog.LogException(Ctx, null, "La lista de usuarios internos es nula. Con AuthenticationMode.Internal y sin usuarios cargados nadie puede entrar.");
                    return outcome;
                }

                string wanted = Normalize(userName);

                DralanexUserRecord match = null;
                int matches = 0;
                foreach (var candidate in users)
                {
                    if (candidate == null || string.IsNullOrWhiteSpace(candidate.UserID))
                        continue;

                    if (!string.Equals(Normalize(candidate.UserID), wanted, StringComparison.Ordinal))
                        continue;

                    matches++;
                    if (match == null) match = candidate;
                }

                // Duplicados: se rechaza en lugar de "elegir el primero".
                // Dos usuarios que resuelven al mismo Id siendo uno más privilegiado que el otro son
                // un error de configuración, no una ambigüedad que el autenticador deba resolver.
                if (matches > 1)
                {
                    SecurityLog.LogException(Ctx, null,
                        $"Hay {matches} usuarios internos que resuelven al mismo nombre " +
                        $"('{wanted}'). Se DENIEGA el acceso: elegir uno sería arbitrario y " +
                        "podría entregar el privilegio del registro equivocado. " +
                        "Hay que eliminar los duplicados en la configuración.");
                    // Se hashea igual que a un usuario inexistente, para no
                    // distinguir este caso por el tiempo de respuesta.
                    DummyVerify(password);
                    return outcome;
                }

                if (match == null)
                {
                    DummyVerify(password);
                    SecurityLog.LogInfo(Ctx, $"Login rechazado: el usuario '{userName}' no existe.");
                    return outcome;
                }

                // Una fila mal configurada deja la contraseña en blanco. Se exige que la
                // contraseña almacenada exista antes de verificarla, para que ninguna
                // configuración incompleta autorice el ingreso conociendo sólo el nombre de usuario.
                if (string.IsNullOrEmpty(match.StoredPassword))
                {
                    SecurityLog.LogException(Ctx, null,
                        $"El usuario '{match.UserID}' no tiene contraseña almacenada. " +
                        "No puede iniciar sesión; hay que asignarle una desde el " +
                        "formulario de configuración.");
                    return outcome;
                }

                bool needsUpgrade;
                if (!PasswordHasher.Verify(match.StoredPassword, password, out needsUpgrade))
                {
                    SecurityLog.LogInfo(Ctx, $"Login rechazado para el usuario '{match.UserID}': contraseña incorrecta.");
                    return outcome;
                }

                outcome.Success = true;
                outcome.UserID = match.UserID;
                outcome.DisplayName = match.DisplayName;
                outcome.IsAdmin = match.IsAdmin;
                outcome.ErrorMessage = "";

                if (needsUpgrade)
                {
                    try
                    {
                        outcome.UpgradedPasswordHash = PasswordHasher.Hash(password);
                    }
                    catch (Exception hashEx)
                    {
                        // No invalida el login: simplemente no se migra en esta pasada.
                        SecurityLog.LogWarn(Ctx, $"No se pudo generar el hash nuevo para '{match.UserID}': {hashEx.Message}. " +
                                 "El login se acepta y se reintenta la migración en el próximo ingreso.");
                    }
                }

                SecurityLog.LogInfo(Ctx, $"Login correcto: '{match.UserID}' (admin={match.IsAdmin}" +
                         (outcome.UpgradedPasswordHash != null ? ", contraseña migrada a hash" : "") + ").");
                return outcome;
            }
            catch (Exception ex)
            {
                SecurityLog.LogException(Ctx, ex, $"Fallo inesperado autenticando al usuario '{userName}'");
                outcome.Success = false;
                outcome.IsAdmin = false;
                outcome.UpgradedPasswordHash = null;
                outcome.ErrorMessage = GenericFailureMessage;
                return outcome;
            }
        }

        /// <summary>
        /// Cuántos usuarios de la colección todavía tienen contraseña en claro, para
        /// que la aplicación informe y planifique la migración sin esperar al
        /// primer login de cada persona.
        /// </summary>
        public static int CountPendingMigration(IEnumerable<DralanexUserRecord> users)
        {
            if (users == null) return 0;

            int pending = 0;
            foreach (var u in users)
                if (u != null && PasswordHasher.IsLegacy(u.StoredPassword))
                    pending++;
            return pending;
        }

        /// <summary>
        /// Cuántos usuarios de la configuración cargada todavía tienen contraseña
        /// en claro.
        /// </summary>
        public static int CountPendingMigration()
        {
            try
            {
                var users = ckConfig.oDralanexConfig?.AuthenticationDralanexUsers;
                if (users == null) return 0;

                int pending = 0;
                foreach (var u in users)
                    if (u != null && PasswordHasher.IsLegacy(u.UserPass))
                        pending++;
                return pending;
            }
            catch (Exception ex)
            {
                SecurityLog.LogWarn(Ctx, "No se pudo contar las contraseñas pendientes de migrar: " + ex.Message);
                return 0;
            }
        }

        private static string Normalize(string v) => (v ?? string.Empty).Trim().ToLowerInvariant();
    }
}
