namespace App.ConcurrencyDemo
{
    /// <summary>
    ///  Parsing tolerante de números/booleanos provenientes de configuraciones
    ///  (session_parameters, *_ext, Secciones.Valor). Normaliza coma/punto decimal
    ///  y convierte con InvariantCulture, con respaldo en la cultura actual.
    /// </summary>
    internal static class ValueParser
    {
        /// <summary>
        ///  Convierte un texto a Boolean con invariantes reglas:
        ///  - 'true'/'false' (insensible a mayúsculas).
        ///  - Numérico: cero = False, distinto de cero = True (1, -1, 2 => True).
        ///  Lanza InvalidCastException ante un valor no interpretable.
        /// </summary>
        public static bool ParseBool ( string text )
        {
            // Null is treated as empty. Empty or whitespace then fails both parses and throws.
            string l_trimmed = ( text ?? string.Empty ).Trim ();
            bool l_result;
            if ( bool.TryParse ( l_trimmed , out l_result ) )
            {
                return l_result;
            }

            double l_number;
            // Numérico: cero = False; distinto de cero = True.
            if ( double.TryParse ( l_trimmed , System.Globalization.NumberStyles.Any , System.Globalization.CultureInfo.InvariantCulture , out l_number ) ||
                double.TryParse ( l_trimmed , System.Globalization.NumberStyles.Any , System.Globalization.CultureInfo.CurrentCulture , out l_number ) )
            {
                return ( l_number != 0d );
            }

            // The message shows the original text, not the trimmed one.
            throw new System.InvalidCastException ( "No se puede convertir '" + text + "' a Boolean." );
        }

        /// <summary>
        ///  Convierte un texto numérico a Integer tolerando decimales
        ///  y redondeo bancario.
        ///  Ejemplos: "1"=>1, "2.5"=>2.
        ///  Lanza InvalidCastException ante un valor no interpretable.
        /// </summary>
        public static int ParseInt ( string text )
        {
            string l_trimmed = ( text ?? string.Empty ).Trim ();
            int l_result;
            // Plain integers take this fast path, for example " 42 " gives 42.
            if ( int.TryParse ( l_trimmed , System.Globalization.NumberStyles.Integer ,
                System.Globalization.CultureInfo.InvariantCulture , out l_result ) )
            {
                return l_result;
            }

            decimal l_number;
            if ( TryParseDecimal ( l_trimmed , out l_number ) )
            {
                // Banker's rounding: "2.5" gives 2 and "3.5" gives 4. A value outside the int
                // range makes the decimal-to-int cast throw OverflowException rather than
                // InvalidCastException.
                return (int)System.Math.Round ( l_number , System.MidpointRounding.ToEven );
            }

            throw new System.InvalidCastException ( "No se puede convertir '" + text +
                "' a Integer." );
        }

        /// <summary>
        ///  Versión no-throw de conversión a Boolean (incluye numéricos:
        ///  0 = False, distinto de 0 = True). Devuelve False si no se pudo convertir.
        /// </summary>
        public static bool TryParseBool ( string text , out bool result )
        {
            result = false;
            string l_trimmed = ( text ?? string.Empty ).Trim ();
            // Unlike ParseBool, empty input returns false without trying the numeric parse.
            if ( l_trimmed.Length == 0 )
            {
                return false;
            }

            if ( bool.TryParse ( l_trimmed , out result ) )
            {
                return true;
            }

            double l_number;
            if ( double.TryParse ( l_trimmed , System.Globalization.NumberStyles.Any ,
                    System.Globalization.CultureInfo.InvariantCulture , out l_number ) ||
                double.TryParse ( l_trimmed , System.Globalization.NumberStyles.Any ,
                    System.Globalization.CultureInfo.CurrentCulture , out l_number ) )
            {
                // Any non-zero number counts as true, including "0.001" and "-1".
                result = ( l_number != 0d );
                return true;
            }

            return false;
        }

        /// <summary>
        ///  Versión no-throw de conversión a Integer. Devuelve False si no se pudo convertir.
        /// </summary>
        public static bool TryParseInt ( string text , out int result )
        {
            result = 0;
            string l_trimmed = ( text ?? string.Empty ).Trim ();
            if ( l_trimmed.Length == 0 )
            {
                return false;
            }

            if ( int.TryParse ( l_trimmed , System.Globalization.NumberStyles.Integer ,
                System.Globalization.CultureInfo.InvariantCulture , out result ) )
            {
                return true;
            }

            decimal l_number;
            // This goes through TryParseDecimal, so "2,5" becomes 2.5 and rounds to 2. ParseInt
            // does the same.
            if ( TryParseDecimal ( l_trimmed , out l_number ) )
            {
                // The range is checked before rounding, so out-of-range values return false
                // instead of throwing on the cast.
                if ( l_number < new decimal ( int.MinValue ) ||
                    l_number > new decimal ( int.MaxValue ) )
                {
                    return false;
                }

                result = (int)System.Math.Round ( l_number , System.MidpointRounding.ToEven );
                return true;
            }

            return false;
        }

        // Normalización numérica tolerante (coma/punto). Devuelve False si no se pudo.
        public static bool TryParseDecimal ( string text , out decimal result )
        {
            result = 0m;
            string l_trimmed = ( text ?? string.Empty ).Trim ();
            if ( l_trimmed.Length == 0 )
            {
                return false;
            }

            // A comma with no dot is read as the decimal separator: "1,5" becomes "1.5", which is
            // 1.5. Text with both separators, such as "1,234.5", goes to the branch below.
            if ( l_trimmed.IndexOf ( ',' ) >= 0 &&
                l_trimmed.IndexOf ( '.' ) < 0 )
            {
                return decimal.TryParse ( l_trimmed.Replace ( ',' , '.' ) ,
                    System.Globalization.NumberStyles.Any , System.Globalization.CultureInfo.InvariantCulture , out result );
            }

            // The invariant parse treats a comma as a thousands separator: "1,234.5" gives 1234.5.
            return decimal.TryParse ( l_trimmed , System.Globalization.NumberStyles.Any ,
                    System.Globalization.CultureInfo.InvariantCulture , out result ) ||
                decimal.TryParse ( l_trimmed , System.Globalization.NumberStyles.Any ,
                    System.Globalization.CultureInfo.CurrentCulture , out result );
        }
    }
}
