using System;
using System.Globalization;

namespace DorvaTec.Tools {
    /// <summary>
    /// Converts a number to a currency string.
    /// </summary>
    /// <remarks>
    /// <para>Convierte un número a una cadena literal. Al convertir el número, la primera parte se considera como la parte entera y la segunda como la parte decimal.</para>
    /// <para>Convert a number to a literal string. When converting to number, the first part is considered an integer, while the second is the fractional part.</para>
    /// </remarks>
    public class Num2Text {
        /// <summary>
        /// Word returned when every group is zero. The money methods check against it to substitute
        /// "NO".
        /// </summary>
        private const String ZERO = "Zero";

        private readonly String[] aT0 = { "ONE", "TWO", "THREE", "FOUR", "FIVE", "SIX", "SEVEN", "EIGHT", "NINE" };
        private readonly String[] aT1 = { "TEN", "ELEVEN", "TWELVE", "THIRTEEN", "FOURTEEN", "FIFTEEN", "SIXTEEN", "SEVENTEEN", "EIGHTEEN", "NINETEEN" };
        private readonly String[] aT2 = { "TWENTY", "THIRTY", "FORTY", "FIFTY", "SIXTY", "SEVENTY", "EIGHTY", "NINETY" };
        /// <summary>
        /// Scale words are indexed by group count starting at 1, so index 2 is thousands. Int64
        /// needs at most 7 groups.
        /// </summary>
        private readonly String[] aT3 = { "", "", " THOUSAND ", " MILLION ", " BILLION ", " TRILLION ", " QUADRILLION ", " QUINTILLION ", "", "" };
        private readonly String[] bT0 = { "UN", "DOS", "TRES", "CUATRO", "CINCO", "SEIS", "SIETE", "OCHO", "NUEVE" };
        private readonly String[] bT1 = { "DIEZ", "ONCE", "DOCE", "TRECE", "CATORCE", "QUINCE", "DIECISEIS", "DIECISIETE", "DIECIOCHO", "DIECINUEVE" };
        private readonly String[] bT2 = { "VEINTI", "TREINTA", "CUARENTA", "CINCUENTA", "SESENTA", "SETENTA", "OCHENTA", "NOVENTA" };
        /// <summary>
        /// Spanish alternates MIL between groups, for example group 4 reads "MIL" to give "MIL
        /// MILLONES". Groups 3 and 5 are always plural, which MonedaAPalabras partly corrects
        /// afterward.
        /// </summary>
        private readonly String[] bT3 = { "", "", " MIL ", " MILLONES ", " MIL ", " BILLON(ES) ", " MIL ", " TRILLON(ES) ", "", "" };
        /// <summary>
        /// These hold state between calls, so one instance shared across threads can mix results.
        /// </summary>
        private Object strParteEntera = ZERO;
        private Object strParteReal = ZERO;
        private readonly String strPuntoDecimal;
        private readonly String strSeparadorMiles;

        /// <summary>
        /// Public Constructor Class
        /// </summary>
        public Num2Text() {
            // Separators are captured from the current culture once, at construction. Numbers must
            // use the same culture's symbols.
            this.strPuntoDecimal = CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator;
            this.strSeparadorMiles = CultureInfo.CurrentCulture.NumberFormat.CurrencyGroupSeparator;
        }

        /// <summary>
        /// Convierte un digito en texto a su nombre en palabras.
        /// </summary>
        /// <param name="Numero">Numero en texto &lt;1-9&gt;</param>
        /// <returns>Valor como numero de texto</returns>
        private String ConvertirDigito(String Numero) {
            if (Numero == "0") return string.Empty;
            return this.bT0[Convert.ToInt64(Numero) - 1];
        }

        /// <summary>
        /// Convierte un digito en texto a su nombre en palabras.
        /// </summary>
        /// <param name="Number">Numero en texto &lt;1-9&gt;</param>
        /// <returns>Valor como numero de texto</returns>
        private String ConvertDigit(String Number) {
            if (Number == "0") return string.Empty;
            return this.aT0[Convert.ToInt64(Number) - 1];
        }

        /// <summary>
        /// Determina si se trata de un numero con punto decimal
        /// </summary>
        /// <param name="Number">Dicho numero</param>
        /// <returns>True o False depende si porta punto decimal</returns>
        private Boolean IsNumeric(String Number) {
            var bPunto = false;
            var iCuantos = 0;
            var bGood = false;
            // Convert.ToChar throws if a separator string is not exactly one character.
            var cPunto = Convert.ToChar(this.PuntoDecimal);
            var cComa = Convert.ToChar(this.SeparadorMiles);

            // An empty string is no number.
            if (Number.Length == 0) return false;
            do {
                if (Number[iCuantos] == cPunto) {
                    // A second decimal point rejects the number, so "1.2.3" is refused.
                    if (bPunto) {
                        bGood = false;
                        break;
                    } else {
                        bPunto = true;
                        iCuantos = iCuantos + 1;
                        continue;
                    }
                }

                // Group separators are accepted anywhere, so "1,,2" passes. Char.IsNumber also
                // accepts non-ASCII digits, which Convert.ToInt64 later rejects.
                if (Char.IsNumber(Number[iCuantos]) || Number[iCuantos] == cComa) {
                    bGood = true;
                } else {
                    bGood = false;
                    break;
                }

                iCuantos = iCuantos + 1;
            } while (iCuantos < Number.Length);

            return bGood;
        }

        /// <summary>
        /// Convierte un numero en dieces
        /// </summary>
        /// <param name="Numero">Digito a convertir</param>
        /// <returns>Cadena de texto con el valor del numero</returns>
        private String ConvertirDiecis(String Numero) {
            string sResultado;

            // Expects exactly two digits. The 10..19 case indexes bT1 directly, for example "15"
            // gives index 5, which is QUINCE.
            if (Convert.ToInt64(Numero.Substring(0, 1)) == 1) // Si los dos primeros digitos numericos estan entre 10 y 19
                sResultado = this.bT1[Convert.ToInt64(Numero) - 10];
            else if (Convert.ToInt64(Numero.Substring(0, 2)) == 20) //si los dos digitos son iguales a 20
                sResultado = "VEINTE";
            else {
                sResultado = this.bT2[Convert.ToInt64(Numero.Substring(0, 1)) - 2]; //si los dos primeros digitos numericos estan entre 21 y 99, busca la decena en el areglo de 20 en 20

                // Twenties fuse with the unit, as in "VEINTI"+"TRES", and round tens take no "Y".
                // Other tens join with " Y ", for example "34" gives "TREINTA Y CUATRO".
                sResultado += Convert.ToInt64(Numero.Substring(0, 2)) > 20 && Convert.ToInt64(Numero.Substring(0, 2)) < 30 || Convert.ToInt64(Numero.Substring(0, 2)) % 10 == 0
                                  ? "" : " Y ";

                sResultado += this.ConvertirDigito(Numero.Substring(Numero.Length - 1, 1)); //busca la unidad y se la añade a la decena
            }

            return sResultado;
        }

        /// <summary>
        /// Convertir a palabras de 10 a 99
        /// </summary>
        /// <param name="Number">Numero en formato de texto de 10 hasta 99</param>
        /// <returns>Cadena de texto con el valor del numero</returns>
        private String ConvertTeens(String Number) {
            string sReturn;

            // A tens digit of 1 indexes aT1 directly. Otherwise the tens word gets a trailing
            // space that Trim in ConvertHundreds removes when the unit is 0.
            if (Convert.ToInt64(Number.Substring(0, 1)) == 1) //si los dos primeros digitos numericos estan entre 10 y 19
                sReturn = this.aT1[Convert.ToInt64(Number) - 10];
            else {
                sReturn = this.aT2[Convert.ToInt64(Number.Substring(0, 1)) - 2] + " "; //si los dos primeros dígitos están entre 20 y 99
                sReturn += this.ConvertDigit(Number.Substring(Number.Length - 1, 1));  //busca la unidad y se la añade a la decena
            }

            return sReturn;
        }

        /// <summary>
        /// Convierte a tres cifras con valores normales
        /// </summary>
        /// <param name="Numero">Numero a convertir</param>
        /// <returns>Cadena de texto con el valor del numero</returns>
        private String ConvertirCentenas(String Numero) {
            var sReturn = "";
            if (Convert.ToInt64(Numero) != 0) {
                // Left-pads to three digits, for example "7" becomes "000007".Substring(1, 3),
                // which is "007".
                Numero = ("000" + Numero).Substring(Numero.Length, 3); //tres cifras; fill in with zeroes on the left
                if (Numero.Substring(0, 1) != "0") {
                    switch (Numero.Substring(0, 1)) {
                        case "1":
                            // Exactly 100 is CIEN, while 101..199 use CIENTO.
                            sReturn = Numero.Substring(1, 2) == "00" ? " CIEN " : " CIENTO ";
                            break;
                        case "2":
                        case "3":
                        case "4":
                        case "6":
                        case "8":
                            // Regular hundreds are the unit name plus CIENTOS, for example DOS
                            // becomes DOSCIENTOS. 5, 7 and 9 are irregular and spelled out above.
                            sReturn = " " + this.ConvertirDigito(Numero.Substring(0, 1)) + "CIENTOS ";
                            break;
                        case "5":
                            sReturn = " QUINIENTOS ";
                            break;
                        case "7":
                            sReturn = " SETECIENTOS ";
                            break;
                        case "9":
                            sReturn = " NOVECIENTOS ";
                            break;
                    }
                }

                if (Numero.Length >= 2) {
                    if (Numero.Substring(1, 1) != "0") {
                        sReturn += this.ConvertirDiecis(Numero.Substring(1));
                    } else {
                        // With a zero tens digit only the unit is spoken, for example "105" gives
                        // "CIENTO CINCO".
                        sReturn += this.ConvertirDigito(Numero.Substring(2));
                    }
                }

                return sReturn.Trim();
            }

            return "";
        }

        /// <summary>
        /// Convert Hundreds
        /// </summary>
        /// <param name="Number">Number to convert</param>
        /// <returns>String with the value of the number</returns>
        private String ConvertHundreds(String Number) {
            var sReturn = "";
            if (Convert.ToInt64(Number) != 0) {
                Number = ("000" + Number).Substring(Number.Length, 3);

                if (Number.Substring(0, 1) != "0") {
                    sReturn = this.ConvertDigit(Number.Substring(0, 1)) + " HUNDRED ";
                }
                if (Number.Length >= 2) {
                    if (Number.Substring(1, 1) != "0") {
                        sReturn += this.ConvertTeens(Number.Substring(1));
                    } else {
                        sReturn += this.ConvertDigit(Number.Substring(2));
                    }
                }

                return sReturn.Trim();
            }

            return "";
        }

        /// <summary>
        /// Convierte una cantidad en numero entero.
        /// </summary>
        /// <param name="Numero">Numero a convertir</param>
        /// <returns>Retorna en numero en palabras del numero dado</returns>
        private String aPalabras(Int64 Numero) {
            var Valor = "";
            string     sOut = "", // parcial
                        sReturn = ""; // final
            int iCount;

            Valor = Numero.ToString();
            iCount = 1;
            do {
                if (Valor.Length < 3) {
                    sOut = this.ConvertirCentenas(Valor);
                } else {
                    // Digits are consumed three at a time from the right. Each group's words are
                    // prefixed to the result with its scale word.
                    sOut = this.ConvertirCentenas(Valor.Substring(Valor.Length - 3, 3));
                }

                // Empty groups add neither words nor a scale word, for example 1000000 gives "UN
                // MILLONES" with no "MIL". Thousands of millions over an empty millions group
                // still say "MILLONES", as in "UN MIL MILLONES".
                if (sOut.Length > 0)
                    sReturn = sOut + this.bT3[iCount] + (iCount == 4 && Numero / 1000000 % 1000 == 0 ? "MILLONES " : "") + sReturn;

                if (Valor.Length > 3) {
                    Valor = Valor.Substring(0, Valor.Length - 3);
                } else {
                    Valor = "";
                }

                iCount++;
            } while (Valor.Length > 0);

            if (sReturn.Length == 0)
                sReturn = ZERO.ToString();

            return sReturn.Trim();
        }

        /// <summary>
        /// Convierte a palabras
        /// </summary>
        /// <param name="Number">Number to convert</param>
        /// <returns>Returns the string with the value of the converted number</returns>
        private String ToWords(Int64 Number) {
            var Valor = "";
            string     sOut = "", // parcial
                        sReturn = ""; // final
            int iCount;

            Valor = Number.ToString();
            iCount = 1;
            do {
                if (Valor.Length < 3) {
                    sOut = this.ConvertHundreds(Valor);
                } else {
                    sOut = this.ConvertHundreds(Valor.Substring(Valor.Length - 3, 3));
                }

                if (sOut.Length > 0)
                    sReturn = sOut + this.aT3[iCount] + sReturn;

                if (Valor.Length > 3) {
                    Valor = Valor.Substring(0, Valor.Length - 3);
                } else {
                    Valor = "";
                }

                iCount++;
            } while (Valor.Length > 0);

            if (sReturn.Length == 0)
                sReturn = ZERO.ToString();

            return sReturn.Trim();
        }

        /// <summary>
        /// Metodo que convierte una cantidad de dinero a palabras.
        /// </summary>
        /// <param name="Numero">Numero a convertir.</param>
        /// <param name="Moneda">
        /// Texto que determina el tipo de moneda.
        /// <para>Por ejemplo: 'pesos'.</para>
        /// </param>
        /// <returns>Returns a number that represents quantity in money terms.</returns>
        public String MonedaAPalabras(String Numero, String Moneda) {
            Int32 i;
            this.strParteEntera = ZERO;
            this.strParteReal = ZERO;

            if (this.IsNumeric(Numero)) //es un numero real?
            {
                this.RealAPalabras(Numero);
            }

            // Both "Zero" and inputs that fail IsNumeric end up here, so the integer part reads
            // "NO".
            if (this.strParteEntera.ToString() == ZERO.ToString()) {
                this.strParteEntera = "NO";
            }

            // The cents are copied as written after the point, not rounded, and padded to two
            // digits, so "5.5" gives "50/100".
            i = Numero.IndexOf(this.PuntoDecimal);

            if (i >= 0)
                this.strParteReal = Numero.Substring(i + 1, Numero.Length - i - 1).PadRight(2, '0');
            else
                this.strParteReal = "00";

            // These replacements match the exact case "Pesos". Another currency text keeps
            // "MILLONES" without "DE". A leading "UN MILLONES" is fixed regardless of currency.
            string palabras = (this.strParteEntera + " " + Moneda + " " + this.strParteReal + "/100 ").Replace("MILLONES Pesos", "MILLONES DE Pesos");
            return palabras.StartsWith("UN MILLONES") ? "UN MILLON" + palabras.Substring("UN MILLONES".Length) : palabras;
        }

        /// <summary>
        /// Metodo que convierte dolares a palabras.
        /// </summary>
        /// <param name="Number">Numero a convertir.</param>
        /// <returns>Returns a number that represents quantity in money terms.</returns>
        public String CurrencyToWords(String Number) {
            Int32 i;
            this.strParteEntera = ZERO;
            this.strParteReal = ZERO;

            if (this.IsNumeric(Number)) //es un numero real?
            {
                this.RealToWords(Number);
            }

            if (this.strParteEntera.ToString() == ZERO.ToString()) {
                this.strParteEntera = "NO";
            }

            i = Number.IndexOf(this.PuntoDecimal);

            if (i >= 0)
                this.strParteReal = Number.Substring(i + 1, Number.Length - i - 1).PadRight(2, '0');
            else
                this.strParteReal = "00";

            return this.strParteEntera + " " + this.strParteReal + "/100 EE.UU.";
        }

        /// <summary>
        /// Metodo que convierte un número real a palabras.
        /// </summary>
        /// <param name="Numero">Numero a convertir.</param>
        /// <returns>Returns the number in text format.</returns>
        public String RealAPalabras(String Numero) {
            Int32 i;
            this.strParteEntera = ZERO;
            this.strParteReal = ZERO;

            if (this.IsNumeric(Numero)) //es un numero real?
            {
                // Group separators are removed before Int64 conversion. More than 19 integer
                // digits overflows and throws.
                Numero = Numero.Replace(this.strSeparadorMiles, "");
                i = Numero.IndexOf(this.strPuntoDecimal);

                if (i >= 0) {
                    // The fractional digits are read as an integer after their leading zeros, which
                    // are spoken: "1.05" gives CERO CINCO and "1.5" CINCO. No digits read as zero.
                    string fraccion = Numero.Substring(i + 1, Numero.Length - i - 1);
                    this.strParteEntera = this.aPalabras(Convert.ToInt64(Numero.Substring(0, i)));
                    this.strParteReal = this.aPalabras(Convert.ToInt64("0" + fraccion));
                    if (fraccion.TrimStart('0').Length > 0)
                        this.strParteReal = fraccion.Substring(0, fraccion.Length - fraccion.TrimStart('0').Length).Replace("0", "CERO ") + this.strParteReal;
                } else
                    this.strParteEntera = this.aPalabras(Convert.ToInt64(Numero));
            }

            // Sets both state fields, which the money and integer-only methods read after calling
            // this.
            return this.strParteEntera + " PUNTO " + this.strParteReal;
        }

        /// <summary>
        /// Turns real number to words.
        /// </summary>
        /// <param name="Number">Number to convert.</param>
        /// <returns>Returns the number in text format.</returns>
        public String RealToWords(String Number) {
            Int32 i;
            this.strParteEntera = ZERO;
            this.strParteReal = ZERO;

            if (this.IsNumeric(Number)) // is a real number?
            {
                Number = Number.Replace(this.strSeparadorMiles, "");
                i = Number.IndexOf(this.strPuntoDecimal);

                if (i >= 0) {
                    string fraction = Number.Substring(i + 1, Number.Length - i - 1);
                    this.strParteEntera = this.ToWords(Convert.ToInt64(Number.Substring(0, i)));
                    this.strParteReal = this.ToWords(Convert.ToInt64("0" + fraction));
                    if (fraction.TrimStart('0').Length > 0)
                        this.strParteReal = fraction.Substring(0, fraction.Length - fraction.TrimStart('0').Length).Replace("0", "ZERO ") + this.strParteReal;
                } else
                    this.strParteEntera = this.ToWords(Convert.ToInt64(Number));
            }

            return this.strParteEntera + " DOT " + this.strParteReal;
        }

        /// <summary>
        /// Metodo que convierte la parte entera de un número real a palabras.
        /// </summary>
        /// <param name="Numero">Numero a convertir.</param>
        /// <returns>Devolverá la cadena de texto que representa el número dado.</returns>
        public String EnteroAPalabras(String Numero) {
            this.RealAPalabras(Numero);
            return this.strParteEntera.ToString();
        }

        /// <summary>
        /// Returns The number in text from only the integer part of the number.
        /// </summary>
        /// <param name="Number">Number to convert.</param>
        /// <returns>String with the number in text format.</returns>
        public String IntegerToWords(String Number) {
            this.RealToWords(Number);
            return this.strParteEntera.ToString();
        }

        /// <summary>
        /// Turns The Decimal Symbol.
        /// </summary>
        public String PuntoDecimal {
            get { return this.strPuntoDecimal; }
        }

        /// <summary>
        /// Turns the thousands separator symbol.
        /// </summary>
        public String SeparadorMiles {
            get { return this.strSeparadorMiles; }
        }
    }
}
