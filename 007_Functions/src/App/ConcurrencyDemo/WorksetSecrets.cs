namespace App.ConcurrencyDemo
{
    //  Capa de robustez en LECTURA de secretos cifrados con ECB.
    //  Un valor protegido con una clave maestra distinta de la de esta máquina no puede
    //  descifrarse aquí. En ese caso el valor se conserva tal cual, se continúa con el resto
    //  de los parámetros y se avisa una sola vez, de forma accionable.
    internal static class WorksetSecrets
    {
        // Orígenes ya avisados: una única alerta por origen/campo por proceso.
        private static readonly System.Collections.Generic.HashSet < string > mUnreadableReported =
            new System.Collections.Generic.HashSet < string > (System.StringComparer.Ordinal );

        /// <summary>
        /// The set is static and shared across threads, so the lock serialises Add. Add returns
        /// true only on the first call for a given origin.
        /// </summary>
        private static bool ShouldReport ( string origin )
        {
            lock ( mUnreadableReported ) {
                return mUnreadableReported.Add ( origin );}
        }

        // Resuelve los valores secretos de un workset leído en esta máquina (cifrado ECB,
        // Secciones.Valor).
        internal static System.Collections.Generic.Dictionary < string , string > ResolveSecrets (
            System.Collections.Generic.Dictionary < string , string > inp_params ,
            string inp_worksetname , out int inp_unreadable )
        {
            // The count starts at 0 even when inp_params is null, so callers can always read it.
            inp_unreadable = 0;
            if ( inp_params == null )
            {
                return null;
            }

            var l_resultado =
                new System.Collections.Generic.Dictionary < string , string > ( inp_params.Comparer );
            foreach ( var l_entry in inp_params )
            {
                // A null value is stored as an empty string in the result.
                string l_valor = l_entry.Value ?? "";
                if ( l_valor.Length > 0 && Functions.Security.Secrets.IsProtected ( l_valor ) )
                {
                    // Origen legible para el log: "<workset>/<campo>".
                    string l_campo = ( string.IsNullOrEmpty ( inp_worksetname ) ? "(sin nombre)" : inp_worksetname ) +
                        "/" + l_entry.Key;
                    string l_plano = "";
                    if ( Functions.Security.Secrets.TryDecrypt ( l_valor ,
                            Functions.Security.SecretOrigin.ThubanEcb , out l_plano , l_campo ) )
                    {
                        // On success the decrypted text replaces the stored value.
                        l_valor = l_plano;
                    }
                    else
                    {
                        // Every failed field is counted, even when its warning was already logged
                        // earlier in the process.
                        inp_unreadable++;
                        if ( ShouldReport ( l_campo ) )
                        {
                            Functions.ckConfig.TrackLog ( "CAPTIKA" , "WorksetSecrets" , 1 , 3 ,
                                "Resolve: el campo '" + l_entry.Key + "' del workset '" + inp_worksetname +
                                "' está " + "protegido con una clave maestra que NO es la de esta máquina. Se conserva el valor y se continúa con el resto de los parámetros. Para resolverlo: abrir el workset en el escritorio de ESTA máquina y reingresar ese campo." );
                        }
                    }
                }

                // Every key is copied, with protected ones either decrypted or left unchanged. The
                // result therefore has the same keys as the input.
                l_resultado[l_entry.Key] = l_valor;
            }

            // The prefixed key keeps the summary's once-only flag separate from the per-field
            // origins. A null workset name yields the key "RESUMEN|".
            if ( inp_unreadable > 0 && ShouldReport ( "RESUMEN|" + inp_worksetname ) )
            {
                // Resumen accionable (una vez por workset).
                Functions.ckConfig.TrackLog ( "CAPTIKA" , "WorksetSecrets" , 1 , 3 ,
                    "Resolve: el workset '" + inp_worksetname + "' tiene " + inp_unreadable +
                    " secreto(s) que no se " + "pueden descifrar en esta máquina (clave maestra distinta). Reingresalos desde el escritorio si la función que los usa está activa." );
            }

            return l_resultado;
        }

        // Equivalente interno a ConfigXMLGet que resuelve además los secretos cifrados con ECB.
        // Un secreto ilegible no tumba toda la configuración.
        internal static bool TryLoadWorkset ( string inp_config_name , string inp_worksetname ,
            out System.Collections.Generic.Dictionary < string , string > out_params , out string out_error )
        {
            // On failure, the outputs set by ConfigXMLGet are returned unchanged and no secrets
            // are resolved.
            if ( !Functions.ckConfig.ConfigXMLGet ( inp_config_name , out out_params , out out_error ) )
            {
                return false;
            }

            int l_unreadable;
            // The unreadable count is dropped: unreadable fields keep their protected value and
            // the load still reports success.
            out_params = ResolveSecrets ( out_params , inp_worksetname , out l_unreadable );
            return true;
        }
    }
}
