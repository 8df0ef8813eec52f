/*
 * Checks the format of a hyphen-separated license code for one of four products and classifies its
 * type. ValidarLicencia requires five parts. It checks the first part against a prefix pattern or
 * a fixed literal, checks the second part as a type code, and then validarVersionLicencia matches
 * the last three parts against the versions listed for the chosen product. These steps pass
 * results through static fields (ErrorLicencia, ProductoActual, MessageError, iMes, iAnho), which
 * each ValidarLicencia call partly resets. getFechaTemporal and getTipoLicencia are independent
 * helpers that read only the second part.
 */
using System;
using System.Text;
using System.Text.RegularExpressions;

namespace Drarara.Base.Logger
{
    /// <summary>
    /// Clase que realiza validaciones de código de licencia
    /// </summary>
    public static class ValidarLicencias
    {
        /// <summary>
        /// The member names matter, not their values: validarVersionLicencia compares their
        /// ToString() with ProductoActual.
        /// </summary>
        public enum pTipoSitema { ADMI = 0, CONT = 1, NOMI = 2, PVTA = 3 };
        /// <summary>
        /// Set at the start of every ValidarLicencia call and read by validarVersionLicencia to
        /// choose the allowed versions.
        /// </summary>
        private static string ProductoActual;

        /// <summary>
        /// True means the code was rejected. ValidarLicencia returns this flag directly, so true is
        /// the failure result.
        /// </summary>
        private static bool ErrorLicencia = false;
        /// <summary>
        /// Overwritten with "Licencia Valida" by validarVersionLicencia when the version matches.
        /// It is a separate variable from ValidarLicencia's out parameter of the same name.
        /// </summary>
        public static string MessageError = "Licencia inválida.";
        /// <summary>
        /// Filled by getFechaTemporal only for temporary codes; otherwise these fields keep their
        /// earlier values.
        /// </summary>
        private static int iAnho = 0;
        private static int iMes = 0;

        /// <summary>
        /// Enumeración de tipo de licencia
        /// </summary>
        public enum pTipoLicencia
        {
            Estándar = 0,
            Cortesia = 1,
            Interna = 2,
            Temporal = 3
        }

        /// <summary>
        /// Valida código de licencia
        /// </summary>
        /// <param name="pLicencia">Parámetro de licencia para validación</param>
        /// <param name="MessageError">Parámetro que será llenado en caso de error</param>
        public static bool ValidarLicencia(string pLicencia, out string MessageError, pTipoSitema pTipoSistem)
        {
            // Records the product so that validarVersionLicencia picks that product's version
            // list.
            ProductoActual = pTipoSistem.ToString();

            ErrorLicencia = false;
            MessageError = "Licencia inválida.";
            string[] Literales;
            // Trims the code and splits it on '-'. Split always returns at least one element, so
            // Literales[0] exists; an empty code or one starting with '-' leaves it empty and is
            // rejected. For example, "ABCD-1234-3-XX-10" splits into five parts.
            string iLicencia = pLicencia.Trim();

            char[] ch = new char[1];
            ch[0] = Convert.ToChar("-");
            Literales = iLicencia.Split(ch);

            if (Literales[0].ToString() != "")
            {
                // Exactly five parts are required, because the last three are joined again for the
                // version check.
                if (Literales.Length != 5)
                {
                    ErrorLicencia = true;
                }
                else
                {
                    // The length of the first part picks the check: seven characters must match
                    // the prefix pattern, and four must equal the literal "9998". Any other length
                    // is rejected.
                    if (Literales[0].Length == 4 || Literales[0].Length == 7)
                    {
                        try
                        {
                            if (Literales[0].Length == 7)
                            {
                                StringBuilder sPrefijos = new StringBuilder();
                                sPrefijos.Append("AAN|");
                                sPrefijos.Append("ACA|");
                                sPrefijos.Append("ACE|");
                                sPrefijos.Append("AED|");
                                sPrefijos.Append("AEX|");
                                sPrefijos.Append("ALL|");
                                sPrefijos.Append("AOC|");
                                sPrefijos.Append("AOR|");

                                sPrefijos.Append("CAN|");
                                sPrefijos.Append("CCA|");
                                sPrefijos.Append("CCB|");
                                sPrefijos.Append("CCE|");
                                sPrefijos.Append("CEX|");
                                sPrefijos.Append("CFL|");
                                sPrefijos.Append("CLL|");
                                sPrefijos.Append("COC|");
                                sPrefijos.Append("COR|");
                                sPrefijos.Append("CRD|");

                                sPrefijos.Append("IAN|");
                                sPrefijos.Append("ICA|");
                                sPrefijos.Append("IEX|");
                                sPrefijos.Append("ILL|");
                                sPrefijos.Append("IOC|");
                                sPrefijos.Append("IOR|");
                                sPrefijos.Append("ICE|");

                                // The list ends in '|', which adds an empty alternative. The {3}
                                // repeat can therefore be met by one prefix plus two empty
                                // matches, so a seven-character part such as "CAN1234" matches:
                                // one listed prefix followed by four digits.
                                Regex regLic = new Regex("^(" + sPrefijos+ "){3}[0-9]{4}$");
                                if (!regLic.IsMatch(Literales[0]))
                                {
                                    ErrorLicencia = true;
                                }
                            }
                            else
                            {
                                if (Literales[0] != "9998")
                                    ErrorLicencia = true;
                            }
                        }
                        catch (Exception)
                        {
                            // A regex exception counts as a rejection instead of propagating.
                            ErrorLicencia = true;
                        }

                        if (!ErrorLicencia)
                        {
                            // The second part passes as four digits, or as a code ending in I, T
                            // or C followed by digits. Only the end of these patterns is anchored,
                            // so "XI123" also matches regTipo.
                            Regex regCodTipo = new Regex("^[0-9]{4}$");
                            Regex regTipo = new Regex("I[0-9]{3}$");
                            Regex regTemporal = new Regex("T[A-C1-9]{1}[0-9]{2}$");
                            Regex regCortesia = new Regex("C[0-9]{3}$");
                            if (regTemporal.IsMatch(Literales[1]))
                            {
                                // Passes the whole trimmed code, which getFechaTemporal splits
                                // again, and stores month and year in the static fields.
                                getFechaTemporal(iLicencia, out iMes, out iAnho);
                            }
                            else
                            {
                                if (!regCodTipo.IsMatch(Literales[1]) && !regTipo.IsMatch(Literales[1]) && !regCortesia.IsMatch(Literales[1]))
                                {
                                    ErrorLicencia = true;
                                }
                            }
                        }

                        // Runs even after a rejection. In that case validarVersionLicencia does
                        // nothing and the flag stays true.
                        validarVersionLicencia(Literales[2] + "-" + Literales[3] + "-" + Literales[4]);
                    }
                    else
                    {
                        ErrorLicencia = true;
                    }
                }
            }
            else
            {
                ErrorLicencia = true;
            }

            return ErrorLicencia;
        }

        /// <summary>
        /// Builds an alternation from the versions of ProductoActual and requires the three joined
        /// parts to equal one of them exactly. Joining always adds two hyphens, so the empty
        /// alternative left by the trailing '|' cannot match.
        /// </summary>
        private static void validarVersionLicencia(string pLicencia)
        {
            if (!ErrorLicencia)
            {
                StringBuilder sVersiones = new StringBuilder();
                // The product checks are independent ifs, but ProductoActual holds a single name,
                // so at most one list is added.
                if (ProductoActual == pTipoSitema.ADMI.ToString())
                {
                    sVersiones.Append("3-AD88-3|");
                    sVersiones.Append("3-AD88-10|");
                    sVersiones.Append("3-AD88-OP|");
                }
                if (ProductoActual == pTipoSitema.NOMI.ToString())
                {
                    sVersiones.Append("3-NO27-10|");
                    sVersiones.Append("3-NO27-OP|");
                }
                if (ProductoActual == pTipoSitema.CONT.ToString())
                {
                    sVersiones.Append("3-CO37-10|");
                    sVersiones.Append("3-CO37-OP|");
                }
                if (ProductoActual == pTipoSitema.PVTA.ToString())
                {
                    sVersiones.Append("3-PV23-3|");
                    sVersiones.Append("3-PV23-10|");
                    sVersiones.Append("3-PV23-OP|");
                }
                try
                {
                    Regex regLic = new Regex("^(" + sVersiones + ")$");
                    if (!regLic.IsMatch(pLicencia))
                    {
                        ErrorLicencia = true;
                    }
                    if (!ErrorLicencia)
                    {
                        // Writes the static field; ValidarLicencia's out parameter is not changed
                        // here.
                        MessageError = "Licencia Valida";
                    }
                }
                catch (Exception) 
                {
                    ErrorLicencia = true;
                }
            }
        }

        /// <summary>
        /// Funcion que devuelve la fecha temporal en la licencia
        /// </summary>
        /// <param name="pLicencia">Código de licencia</param>
        /// <param name="iMes">Mes de licencia temporal</param>
        /// <param name="iAnho">Año de licencia temporal</param>
        public static void getFechaTemporal(string pLicencia, out int iMes, out int iAnho)
        {
            // Both outputs start at zero, so a code whose second part is not temporary returns
            // month 0 and year 0.
            iMes = iAnho = 0;
            Regex regTemporal = new Regex("T[A-C1-9]{1}[0-9]{2}$");
            string[] Literales;

            string iLicenciaIn = pLicencia.Trim();

            char[] ch = new char[1];
            ch[0] = Convert.ToChar("-");
            Literales = iLicenciaIn.Split(ch);

            // Reads the second part; a code with no hyphen has only one part, so this index
            // throws.
            pLicencia = Literales[1];

            if (regTemporal.IsMatch(pLicencia))
            {
                // A month character of 1 to 9 is used as is, and A, B, C become 10, 11, 12. The
                // year is the characters after it. For example, "TB25" gives month 11 and year 25.
                iMes = Int32.Parse(pLicencia.Substring(1, 1).ToUpper().Replace("A", "10").Replace("B", "11").Replace("C", "12"));
                iAnho = Int32.Parse(pLicencia.Substring(2));
            }
        }

        /// <summary>
        /// Función que devuelve el tipo de licencia
        /// </summary>
        /// <param name="pLicencia">Código de licencia</param>
        /// <returns>Tipo de licencia</returns>
        public static pTipoLicencia getTipoLicencia(string pLicencia)
        {
            string[] Literales;

            string iLicenciaIn = pLicencia.Trim();

            char[] ch = new char[1];
            ch[0] = Convert.ToChar("-");
            Literales = iLicenciaIn.Split(ch);

            // Tests run in order Interna, Temporal, Cortesia, and anything else is Estándar,
            // including codes that failed validation. For example, "C123" gives Cortesia and
            // "1234" gives Estándar.
            Regex regTipoLic = new Regex("I[0-9]{3}$");
            if (regTipoLic.IsMatch(Literales[1]))
            {
                return pTipoLicencia.Interna;
            }
            else
            {
                Regex regTemporal = new Regex("T[A-C1-9]{1}[0-9]{2}$");
                if (regTemporal.IsMatch(Literales[1]))
                {
                    return pTipoLicencia.Temporal;
                }
                else
                {
                    Regex regCortesia = new Regex("C[0-9]{3}$");
                    if (regCortesia.IsMatch(Literales[1]))
                        return pTipoLicencia.Cortesia;
                    else
                        return pTipoLicencia.Estándar;
                }
            }
        }
    }
}
