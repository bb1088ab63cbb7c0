/*
 * Checks an XML tax receipt named on the command line and prints an XML report of the results.
 * Main reads flags from ValidadorCFDI.ini and strips encoded CR/LF entities, rewriting the file
 * when any are found. It then runs Validar and, if the ini asks for it, runs Validar again with
 * the other signing path. Validar builds XmlRespuesta by inserting each element just before the
 * closing </ValidacionCFDI> tag, while the static ok/okRef pair holds the current status code and
 * message. The helper methods write that same pair, so a later step can replace an earlier code.
 * Signature and structure checks go either through the FirmaSAT library or through
 * ValidaSello/validaEstructura, which use openssl.exe, XSLT sheets and XSD files stored beside the
 * executable.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;
using System.Xml;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.IO;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Diagnostics;
using System.Windows.Forms;
using System.Threading;
using global::ValidadorCFDI.wsSat;
using FirmaSAT;
using SelloCFDI;

namespace ValidadorCFDI
{
    /// <summary>
    /// All state lives in static fields that every method shares, so validations must run one at a
    /// time within a process.
    /// </summary>
    static class ValidadorCFDI
    {
        /// <summary>
        /// Report under construction. InicializaVariables sets it to "", Validar then sets it to an
        /// empty ValidacionCFDI document, and each later step inserts its element in front of the
        /// closing tag.
        /// </summary>
        static string XmlRespuesta = null;
        /// <summary>
        /// Status code kept as text. "" means no step has set a code. Any step may overwrite it, so
        /// the value printed is the last one written before Validar's finally block.
        /// </summary>
        static private string ok = null;
        /// <summary>
        /// Message that goes with ok. Steps either replace it or add their own text in front of the
        /// existing message.
        /// </summary>
        static private string okRef = null;
        /// <summary>
        /// Validar's parameter of the same name hides this field. Only Main reads it, and
        /// InicializaVariables clears it.
        /// </summary>
        private static string mRutaArchivo;
        /// <summary>
        /// notAfter date of the stamping certificate, set by DatosCertificadoPac and read back only
        /// there.
        /// </summary>
        private static System.DateTime fechaHastaPac;
        /// <summary>
        /// Result of the last schema validation. validaEstructura sets it to true before reading
        /// and ValidationCallBack sets it to false.
        /// </summary>
        private static bool m_Success;
        /// <summary>
        /// Original chain built by ValidaSello. Validar reads it for the CadenaOriginal element
        /// when the FirmaSAT path is off, so it only holds the current file's chain after
        /// ValidaSello has run in the same pass.
        /// </summary>
        private static string m_CadenaOriginal;
        /// <summary>
        /// True when the receipt version is 30 or higher. It decides whether the
        /// TimbreFiscalDigital signature is checked.
        /// </summary>
        private static bool ValidarTFD;
        
        [STAThread()]
        public static void Main(string[] args)
        {
            string result;
            bool reintentarValidacion = false;
            // Passed to Validar as TFDTieneCaracter. When the file had to be rewritten, this makes
            // Validar skip the stamp signature check.
            bool reemplazarSaltosDeLinea = false;
            
            try
            {
                //Lee la llave para usar o no la librería FirmaSAT
                bool muSarFirmaSat = LeerIni("USARFIRMASAT") != 0;
                // LeerIni returns the single digit written after "KEY=", so any digit other than 0
                // turns the option on.
                reintentarValidacion = LeerIni("REINTENTAR_VALIDACION") != 0;
                
                // args[0] is the XML to check. An optional args[1] is a path where the report is
                // also written.
                if (args.Length > 0)
                {
                    string rutaArchivoAValidar = args[0].ToString();
                    // Validar looks in this folder for "<NoCertificadoSAT>.cer" when it checks the
                    // stamp.
                    string rutaCertificados = Application.StartupPath + @"\CertificadosPAC";
                    if (File.Exists(rutaArchivoAValidar) & Directory.Exists(rutaCertificados))
                    {
                        mRutaArchivo = rutaArchivoAValidar;
                        result = File.ReadAllText(mRutaArchivo);
                        // Only matches after the first character count, because of the > 0 test.
                        if (result.IndexOf("&#xD;") > 0 | result.IndexOf("&#xA;") > 0)
                        {
                            // Start 1 with count -1 replaces every occurrence.
                            // CompareMethod.Binary makes the match case-sensitive.
                            result = Strings.Replace(result, "&#xD;", "", 1, -1, CompareMethod.Binary);
                            result = Strings.Replace(result, "&#xA;", "", 1, -1, CompareMethod.Binary);
                            // The file on disk is replaced with the stripped text (UTF-8 with a
                            // byte order mark), so every later read in Validar sees the file
                            // without these entities.
                            My.MyProject.Computer.FileSystem.DeleteFile(mRutaArchivo);
                            ConstruirArchivoTexto(mRutaArchivo, result);
                            reemplazarSaltosDeLinea = true;
                        }
                        Validar(rutaArchivoAValidar, rutaCertificados, muSarFirmaSat, reemplazarSaltosDeLinea);
                        // A retry happens only when the first pass left a status code and
                        // REINTENTAR_VALIDACION is set. The second pass uses the opposite
                        // FirmaSAT/OpenSSL choice, and its report fully replaces the first one.
                        if (ok != "" & reintentarValidacion)
                        {
                            ok = "";
                            okRef = "";
                            XmlRespuesta = "";
                            muSarFirmaSat = !muSarFirmaSat;
                            Validar(rutaArchivoAValidar, rutaCertificados, muSarFirmaSat, reemplazarSaltosDeLinea);
                        }
                        // The report is written to a file only when there are exactly two
                        // arguments. In every case it is also printed.
                        if (args.Length == 2) ConstruirArchivoTexto(args[1].ToString(), XmlRespuesta);
                        Console.WriteLine(XmlRespuesta);
                    }
                    else
                    {
                        Console.WriteLine("Verificar la ruta de los archivos");
                    }
                }
                else
                {
                    Console.WriteLine("Falta de argumentos");
                }
            }
            catch (Exception ex)
            {
                // Exceptions thrown outside Validar's own handling, such as a missing ini file,
                // are printed as a bare message instead of a report.
                Console.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// Reads the whole ini file and finds the first "KEY=" as a plain substring, then converts
        /// the one character after '=' to a byte. A missing key gives 0, and a non-digit character
        /// makes Convert.ToByte throw FormatException to the caller.
        /// </summary>
        public static byte LeerIni(string que_valor)
        {
            string linea = "";
            int Conta;
            // The ini must exist in the program folder, otherwise the FileNotFoundException goes
            // up to the caller.
            StreamReader sr = new StreamReader(Application.StartupPath + @"\ValidadorCFDI.ini");
            string resultado = "";
            byte valor_regresa = 0;
            string cadena;
            int lo_que_mide;

            resultado = sr.ReadToEnd();
            sr.Close();

            if (resultado != null)
            {
                cadena = resultado;
                // Adds one for the '=' and one more to turn the 0-based IndexOf result into the
                // 1-based position Mid expects. For example, "USARFIRMASAT=1" at index 0 gives 0 +
                // 12 + 2 = 14, and Mid(cadena, 14, 1) is "1".
                lo_que_mide = Strings.Len(que_valor) + 2;
                int Conta_asIn = cadena.IndexOf(que_valor + "=");
                Conta = Conta_asIn;

                if (Conta >= 0)
                {
                    Conta = Conta + lo_que_mide;
                    linea = Strings.Mid(cadena, Conta, 1);
                    valor_regresa = Convert.ToByte(linea);
                }
            }
            return valor_regresa;
        }

        /// <summary>
        /// Runs every check for one receipt and appends each result to XmlRespuesta. The order is:
        /// version, encoding, structure, seal, original chain, issue date, issuer certificate, TFD
        /// chain, stamp seal, RFCs, online status and extra data. mrutaCer is the PAC certificate
        /// folder, musarfirmaSat chooses FirmaSAT over OpenSSL, and TFDTieneCaracter skips the
        /// stamp seal check.
        /// </summary>
        public static void Validar(string mRutaArchivo, string mrutaCer, bool musarfirmaSat, bool TFDTieneCaracter)
        {
            StreamReader sr;
            string NoSerieConFormato = null;
            long codigoEstructura;
            string cadenaOriginalTfd, rutadelCert;
            string strOriginal;
            bool omitirValidarXsd = false;
            string systemCadena = "";
            long posicion, codigo;
            long valSelloSat;
            string RfcEmisor = null, RfcReceptor = null, Total = null, UUID = null, fechacomprobante = null;
            long indicePosicion;

            try
            {
                // Clears ok, okRef and XmlRespuesta so a retry starts with no code carried over
                // from the first pass.
                InicializaVariables();
                strOriginal = File.ReadAllText(mRutaArchivo);
                // This reader is used only to detect the file encoding further down and is closed
                // right after that.
                sr = new StreamReader(mRutaArchivo);
                //Indica si se omite la validación contra los esquemas XSD
                omitirValidarXsd = LeerIni("OMITIR_VALIDAR_XSD") != 0;
                // Every Insert below uses InStr, which is 1-based, minus one. This is the 0-based
                // index of the closing tag's '<'. Here the 38-character declaration plus the
                // 16-character opening tag put it at 54, so new text lands just before
                // "</ValidacionCFDI>".
                XmlRespuesta = "<?xml version=\"1.0\" encoding=\"UTF-8\"?><ValidacionCFDI></ValidacionCFDI>";
                //Se obtiene la versión del CFDI
                string version = Convert.ToString(Sat.XmlReceiptVersion(mRutaArchivo));
                indicePosicion = strOriginal.IndexOf("retenciones:Retenciones");
                // For a retenciones document NoSerieConFormato stays null. The PAC certificate
                // path then becomes mrutaCer + "\.cer", because null concatenates as empty text.
                if (indicePosicion > 0)
                {
                    RfcEmisor = Sat.GetXmlAttribute(mRutaArchivo, "rfc", "cfdi:Emisor");
                    RfcReceptor = Sat.GetXmlAttribute(mRutaArchivo, "rfc", "cfdi:Receptor");
                    Total = Sat.GetXmlAttribute(mRutaArchivo, "total", "Comprobante");
                    UUID = Sat.GetXmlAttribute(mRutaArchivo, "UUID", "tfd:TimbreFiscalDigital");
                }
                else
                {
                    version = Convert.ToString(Sat.XmlReceiptVersion(mRutaArchivo));

                    // Below version 30 the RFC, total and UUID values stay null. Writing the RFCs
                    // further down then throws, and the catch block reports code 300.
                    if (Convert.ToDouble(version) >= 30)
                    {
                        if ((Convert.ToDouble(version) >= 30 & Convert.ToDouble(version) <= 32))
                        {
                            RfcEmisor = Sat.GetXmlAttribute(mRutaArchivo, "rfc", "cfdi:Emisor");
                            RfcReceptor = Sat.GetXmlAttribute(mRutaArchivo, "rfc", "cfdi:Receptor");
                            Total = Sat.GetXmlAttribute(mRutaArchivo, "total", "Comprobante");
                            UUID = Sat.GetXmlAttribute(mRutaArchivo, "UUID", "tfd:TimbreFiscalDigital");
                            NoSerieConFormato = Sat.GetXmlAttribute(mRutaArchivo, "noCertificadoSAT", "tfd:TimbreFiscalDigital");
                        }
                        else
                        {
                            RfcEmisor = Sat.GetXmlAttribute(mRutaArchivo, "Rfc", "cfdi:Emisor");
                            RfcReceptor = Sat.GetXmlAttribute(mRutaArchivo, "Rfc", "cfdi:Receptor");
                            Total = Sat.GetXmlAttribute(mRutaArchivo, "Total", "Comprobante");
                            UUID = Sat.GetXmlAttribute(mRutaArchivo, "UUID", "tfd:TimbreFiscalDigital");
                            NoSerieConFormato = Sat.GetXmlAttribute(mRutaArchivo, "NoCertificadoSAT", "tfd:TimbreFiscalDigital");
                        }
                    }
                }

                if (!LeerLlave())
                {
                    ok = Convert.ToString(110);
                    okRef = "No tiene un archivo de configuración válido. " + okRef;
                }
                else
                {
                    okRef = "";
                }

                // The remaining checks run only when the configuration step did not set code 110.
                if (ok != "110")
                {
                    ValidarTFD = false;

                    // The Version element is written first, and ValidarTFD is decided from the
                    // same number.
                    if (version.Trim().Length > 0)
                    {
                        posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                        XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, @"<Version>" + version + @"</Version>");
                        if (Convert.ToDouble(version) >= 30)
                            ValidarTFD = true;
                        else
                        {
                            ValidarTFD = false;
                        }
                    }

                    // Peek forces a first read, so CurrentEncoding reflects any byte order mark.
                    // With no mark the reader keeps its UTF-8 default, so only a file with a
                    // non-UTF-8 mark, such as UTF-16, reaches the else branch.
                    sr.Peek();
                    if (sr.CurrentEncoding.GetType().ToString() == "System.Text.UTF8Encoding")
                    {
                        posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                        XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, @"<Codificacion>UTF8</Codificacion>");
                    }
                    else
                    {
                        // Code 1 and its message are inserted right away, and the finally block
                        // later adds another Ok/OkRef pair with whatever values are final.
                        ok = "1";
                        okRef = "El documento XML no se encuentra en codificaión UTF8";
                        posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                        XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, "<Ok>" + ok.ToString() + "</Ok><OkRef>" + okRef + "</OkRef>");
                    }
                    sr.Close();

                    // The OMITIR_VALIDAR_XSD ini key skips both structure checks.
                    if (!omitirValidarXsd)
                    {
                        if (musarfirmaSat)
                        {
                            // FirmaSAT returns 0 for a valid structure. Any other number becomes
                            // ok, and General.ErrorLookup turns it into text that is added to
                            // okRef.
                            codigoEstructura = Sat.ValidateXml(mRutaArchivo);
                            if (codigoEstructura == 0L)
                            {
                                posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                                XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, @"<ValidacionEstructura>Valido</ValidacionEstructura>");
                            }
                            else
                            {
                                posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                                XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, @"<ValidacionEstructura>Invalido</ValidacionEstructura>");
                                ok = Convert.ToString(codigoEstructura);
                                okRef += General.ErrorLookup((int)Conversion.Val(ok));
                            }
                        }
                        else
                        {
                            // validaEstructura sets ok/okRef itself through ValidationCallBack, so
                            // this branch only records Valido or Invalido.
                            if (validaEstructura(mRutaArchivo))
                            {
                                posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                                XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, @"<ValidacionEstructura>Valido</ValidacionEstructura>");
                            }
                            else
                            {
                                posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                                XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, @"<ValidacionEstructura>Invalido</ValidacionEstructura>");
                                ok = ok;
                                okRef = okRef;
                            }
                        }
                    }
                    // Both paths return 0 for a valid seal. ValidaSello returns 1 for any failure,
                    // which is why its message is generic.
                    if (musarfirmaSat)
                        codigo = Sat.VerifySignature(mRutaArchivo);
                    else
                    {
                        codigo = ValidaSello(mRutaArchivo);
                    }

                    if (codigo == 0L)
                    {
                        posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                        XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, @"<ValidacionSelloCFD>Valido</ValidacionSelloCFD>");
                    }
                    else
                    {
                        posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                        XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, @"<ValidacionSelloCFD>Invalido</ValidacionSelloCFD>");
                        if (musarfirmaSat)
                        {
                            ok = Convert.ToString(codigo);
                            okRef = General.ErrorLookup((int)Conversion.Val(ok)) + ", " + okRef;
                        }
                        else
                        {
                            ok = Convert.ToString(codigo);
                            okRef = "Error al validar el sello";
                        }
                    }

                    // The SelloCFD attribute is lowercase-initial below version 33.
                    posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                    if (Convert.ToDouble(version) >= 33)
                        XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, "<SelloCFD>" + Sat.GetXmlAttribute(mRutaArchivo, "SelloCFD", "tfd:TimbreFiscalDigital") + "</SelloCFD>");
                    else
                    {
                        XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, "<SelloCFD>" + Sat.GetXmlAttribute(mRutaArchivo, "selloCFD", "tfd:TimbreFiscalDigital") + "</SelloCFD>");
                    }

                    // '&' is escaped first so the entities added by the later replacements are not
                    // escaped twice. On the OpenSSL path the text comes from m_CadenaOriginal,
                    // which ValidaSello filled during the seal step above.
                    if (musarfirmaSat)
                    {
                        systemCadena = Sat.MakePipeStringFromXml(mRutaArchivo).Replace("&", "&amp;");
                        systemCadena = systemCadena.Replace("<", "&lt;");
                        systemCadena = systemCadena.Replace(">", "&gt;");
                    }
                    else
                    {
                        systemCadena = m_CadenaOriginal.Replace("&", "&amp;");
                    }

                    // An empty or whitespace-only chain is reported as code 200 with an error text
                    // in place of the chain.
                    if (systemCadena.Trim().Length > 0)
                    {
                        systemCadena = systemCadena.Replace("<", "&lt;");
                        systemCadena = systemCadena.Replace(">", "&gt;");
                        posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                        XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, "<CadenaOriginal>" + systemCadena + "</CadenaOriginal>");
                    }
                    else
                    {
                        posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                        XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, @"<CadenaOriginal>Error al validar la Cadena Original </CadenaOriginal>");
                        ok = Convert.ToString(200);
                        okRef = @"Error al validar la cadena original, " + okRef;
                    }

                    if (Convert.ToDouble(version) >= 33)
                        fechacomprobante = Sat.GetXmlAttribute(mRutaArchivo, "Fecha", "Comprobante");
                    else
                    {
                        fechacomprobante = Sat.GetXmlAttribute(mRutaArchivo, "fecha", "Comprobante");
                    }


                    posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                    // The date is reformatted with DateTime.Parse, so "2017-05-10T12:30:00"
                    // becomes "2017-05-10". An empty attribute leaves the element empty.
                    XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, "<FechaEmisionCFDI>" + ((fechacomprobante.Length > 0) ? DateTime.Parse(fechacomprobante).ToString("yyyy-MM-dd") : "") + "</FechaEmisionCFDI>");
                    posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                    // DatosCertificadoEmisor returns either a CertificadoEmisor element or, when
                    // the issue date is outside the certificate's validity, its plain message
                    // text, which is inserted as it is.
                    XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, DatosCertificadoEmisor(mRutaArchivo));
                    // The TFD chain is inserted without escaping, unlike the receipt chain above.
                    cadenaOriginalTfd = Tfd.MakePipeStringFromXml(mRutaArchivo);
                    // The stamp certificate file is named after the NoCertificadoSAT attribute of
                    // the TimbreFiscalDigital.
                    rutadelCert = mrutaCer + @"\" + NoSerieConFormato + ".cer";
                    posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                    XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, "<TFDCadenaOriginal>" + cadenaOriginalTfd + "</TFDCadenaOriginal>");
                    if (ValidarTFD & !TFDTieneCaracter)
                    {
                        // RutaDentroDeCarpeta rejects a serial that resolves outside the folder.
                        // For example, "..\x" turns "CertificadosPAC\..\x.cer" into a path that no
                        // longer starts with the folder.
                        if (File.Exists(rutadelCert) && RutaDentroDeCarpeta(mrutaCer, rutadelCert))
                        {
                            posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                            XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, DatosCertificadoPac(mrutaCer, mRutaArchivo));
                            if (ValidarTFD)
                                valSelloSat = Tfd.VerifySignature(mRutaArchivo, rutadelCert);
                            else
                            {
                                valSelloSat = 1;
                            }
                            // Tfd.VerifySignature returns 0 when the stamp seal matches the
                            // certificate.
                            if (valSelloSat == 0L)
                            {
                                posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                                XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, @"<ValidacionSelloSAT>Valido</ValidacionSelloSAT>");
                                posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                                if (Convert.ToDouble(version) >= 33)
                                    XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, "<SelloSAT>" + Sat.GetXmlAttribute(mRutaArchivo, "SelloSAT", "tfd:TimbreFiscalDigital") + "</SelloSAT>");
                                else
                                {
                                    XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, "<SelloSAT>" + Sat.GetXmlAttribute(mRutaArchivo, "selloSAT", "tfd:TimbreFiscalDigital") + "</SelloSAT>");
                                }
                            }
                            else
                            {
                                posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                                XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, @"<ValidacionSelloSAT>Invalido</ValidacionSelloSAT>");
                                ok = Convert.ToString(valSelloSat);
                                okRef = General.ErrorLookup((int)Conversion.Val(ok)) + okRef;
                            }
                        }
                        else
                        {
                            //no existe el certificado del pac
                            posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                            XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, @"<ValidacionSelloSAT>Invalido</ValidacionSelloSAT>");
                            posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                            XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, "<CertificadoPac>Los datos del Pac " + NoSerieConFormato + " no estan disponibles</CertificadoPac>");
                            okRef = "Los datos del Pac " + NoSerieConFormato + " no estan disponibles, no se puede validar el sello. Favor de actualizar los datos ";
                        }
                    }

                    posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                    // The RFCs are escaped for the report with ValidaCaracteres.
                    XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, "<RfcEmisor>" + ValidaCaracteres(RfcEmisor) + "</RfcEmisor>" + "<RfcReceptor>" + ValidaCaracteres(RfcReceptor) + "</RfcReceptor>");
                    // In the query string below, an '&' inside an RFC is written as "&amp;", so it
                    // is not read as a parameter separator.
                    RfcEmisor = RfcEmisor.Replace("&", "&amp;");
                    RfcReceptor = RfcReceptor.Replace("&", "&amp;");
                    // Builds "?re=<issuer>&rr=<receiver>&tt=<total>&id=<UUID>" for the status
                    // service.
                    string cadena = "?re=" + RfcEmisor + "&rr=" + RfcReceptor + "&tt=" + Total.ToString() + "&id=" + UUID;
                    posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                    // ValidaUuid returns the service's Estado text. On failure it returns "" after
                    // setting code 5.
                    string estado = ValidaUuid(cadena);
                    XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, "<EstadoCFDI>"+estado+"</EstadoCFDI>");
                    DateTime fechaTimbrado = Convert.ToDateTime(Sat.GetXmlAttribute(mRutaArchivo, "FechaTimbrado", "tfd:TimbreFiscalDigital"));
                    // A receipt not found online counts as an error only when it was stamped more
                    // than 72 hours ago. For example, 80 hours gives code 300, while 10 hours
                    // changes nothing.
                    if (estado.Trim()== "No Encontrado")
                    {
                        if ( (DateTime.Now-fechaTimbrado).TotalHours>72)
                        {
                            ok = Convert.ToString(300);
                            okRef = "UUID no Encontrado en el SAT con fecha de timb=rado de hace mas de 72 horas , " + okRef;
                        }
                    }

                    posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                    // Total, currency and exchange rate are appended last, directly under the root
                    // element.
                    XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, DatosComplementarios(mRutaArchivo));
                }
                return;
            }
            catch (Exception ex)
            {
                ok = Convert.ToString(300);
                okRef = ex.Message + ", " + okRef;
                return;
            }
            finally
            {
                posicion = Strings.InStr(XmlRespuesta, "</ValidacionCFDI>", CompareMethod.Binary);
                XmlRespuesta = XmlRespuesta.Insert((int)posicion - 1, "<Ok>" + ok.ToString() + "</Ok><OkRef>" + okRef.ToString() + "</OkRef>");
            }
        }

        /// <summary>
        /// Escapes the five XML special characters, '&amp;' first so the entities it creates are
        /// left alone. For example, "A&amp;B&lt;C" becomes "A&amp;amp;B&amp;lt;C". A null argument
        /// throws.
        /// </summary>
        public static string ValidaCaracteres(string cadena)
        {
            cadena = cadena.Replace("&", "&amp;");
            cadena = cadena.Replace("<", "&lt;");
            cadena = cadena.Replace(">", "&gt;");
            cadena = cadena.Replace("\"", "&quot;");
            cadena = cadena.Replace("'", "&apos;");
            return cadena;
        }
        /// <summary>
        /// Only these four fields are cleared. m_CadenaOriginal, m_Success, ValidarTFD and
        /// fechaHastaPac keep their values from an earlier pass until a step overwrites them.
        /// </summary>
        public static void InicializaVariables()
        {
            ok = "";
            okRef = "";
            XmlRespuesta = "";
            mRutaArchivo = "";
        }

        /// <summary>
        /// Sends the query string to the status web service with the process's default credentials
        /// and returns the Estado of the reply. Any exception sets code 5, puts the message in
        /// front of okRef with no separator, and returns "", which leaves EstadoCFDI empty.
        /// </summary>
        public static string ValidaUuid(string cadenauuid)
        {
            string resultado;
            try
            {
                // ServicePointManager is process-wide, so this callback also applies to every
                // other HTTPS call the process makes afterwards.
                ServicePointManager.ServerCertificateValidationCallback = new RemoteCertificateValidationCallback(validarCertificado);
                Acuse acuse;
                global::ValidadorCFDI.wsSat.ConsultaCFDIService servicioValidadorSAT = new global::ValidadorCFDI.wsSat.ConsultaCFDIService();
                acuse = new Acuse();
                servicioValidadorSAT.Credentials = CredentialCache.DefaultCredentials;
                acuse = servicioValidadorSAT.Consulta(cadenauuid);
                resultado = acuse.Estado;
            }
            catch (Exception ex)
            {
                ok = Convert.ToString(5);
                okRef = ex.Message + okRef;
                resultado = "";
            }
            return resultado;
        }

        /// <summary>
        /// Accepts the server certificate only when there are no SSL policy errors, so a name,
        /// chain or missing-certificate error makes the call fail.
        /// </summary>
        private static bool validarCertificado(object sender, X509Certificate certificado, X509Chain cadena, SslPolicyErrors sslErrores)
        {
            return sslErrores == SslPolicyErrors.None;
        }

        /// <summary>
        /// The trailing separator stops a sibling folder that shares the prefix, such as
        /// "CertificadosPAC2", from passing. The comparison ignores case.
        /// </summary>
        private static bool RutaDentroDeCarpeta(string carpeta, string ruta)
        {
            string carpetaCompleta = Path.GetFullPath(carpeta + @"\");
            return Path.GetFullPath(ruta).StartsWith(carpetaCompleta, StringComparison.OrdinalIgnoreCase);
        }
        /// <summary>
        /// Reads the issuer's base64 certificate from the receipt, gets its serial number, validity
        /// dates and subject through CryptoSysPKI, and checks that the issue date falls within
        /// those dates. It returns an element on success, message text with code 201 when the date
        /// is out of range, or an error element with code 3 when NoCertificado is empty. An
        /// exception sets code 7 and is rethrown as ArgumentException.
        /// </summary>
        public static string DatosCertificadoEmisor(string rutaArchivo)
        {
            string resultado;
            string aux = "", Certificado, NoSerieConFormato, serieDecodificada = "";
            DateTime FechaEmision, FechaHasta, FechaDesde;
            string xmlType;
            int x;

            string NoSerie,
            ValidoHasta,
            ValidoDesde,
            NombreSujeto;

            NombreSujeto = "";
            ValidoDesde = "";
            NoSerieConFormato = "";
            NoSerie = "";
            Certificado = "";
            try
            {
                xmlType = Convert.ToString(Sat.XmlReceiptVersion(rutaArchivo));
                if (Convert.ToDouble(xmlType) >= 30)
                {
                    if ((Convert.ToDouble(xmlType) >= 30 & Convert.ToDouble(xmlType) <= 32))
                    {
                        Certificado = Sat.GetXmlAttribute(rutaArchivo, "certificado", "Comprobante");
                        NoSerieConFormato = Sat.GetXmlAttribute(rutaArchivo, "noCertificado", "Comprobante");
                        aux = Sat.GetXmlAttribute(rutaArchivo, "fecha", "Comprobante");
                    }
                    else
                    {
                        Certificado = Sat.GetXmlAttribute(rutaArchivo, "Certificado", "Comprobante");
                        NoSerieConFormato = Sat.GetXmlAttribute(rutaArchivo, "NoCertificado", "Comprobante");
                        aux = Sat.GetXmlAttribute(rutaArchivo, "Fecha", "Comprobante");
                    }
                }
                // Removes surrounding spaces so the base64 text can be parsed as a certificate.
                Certificado = Strings.LTrim(Strings.RTrim(Certificado));
                NoSerie = CryptoSysPKI.X509.QueryCert(Certificado, "serialnumber");
                // The serial comes back as hex and is read two digits at a time. An odd length
                // makes Substring throw, which ends up as code 7.
                for (x = 0; x <= NoSerie.Length - 1; x += 2)
                {
                    // The "&H" prefix makes Conversions.ToInteger read the pair as hex. For
                    // example, "4142" becomes "AB".
                    serieDecodificada += Conversions.ToString(Strings.ChrW(Conversions.ToInteger("&H" + NoSerie.Substring(x, 2))));
                }
                NoSerie = serieDecodificada;
                // The certificate details are reported only when the receipt declares a
                // certificate number.
                if (NoSerieConFormato.Trim().Length > 0)
                {
                    ValidoDesde = CryptoSysPKI.X509.QueryCert(Certificado, "notBefore");
                    ValidoHasta = CryptoSysPKI.X509.QueryCert(Certificado, "notAfter");
                    NombreSujeto = CryptoSysPKI.X509.QueryCert(Certificado, "subjectName");
                    resultado = "<CertificadoEmisor>" +
                        "<CertificadoReportado>" + NoSerieConFormato + "</CertificadoReportado>" + "<CertificadoUsado>" + NoSerie + "</CertificadoUsado>" +
                        "<ValidoDesde>" + ValidoDesde + "</ValidoDesde>" +
                        "<ValidoHasta>" + ValidoHasta + "</ValidoHasta>" +
                        "<NombreEmisor>" + ValidaCaracteres(NombreSujeto) + "</NombreEmisor></CertificadoEmisor>";
                    FechaEmision = DateTime.Parse(aux);
                    FechaDesde = DateTime.Parse(ValidoDesde);
                    FechaHasta = DateTime.Parse(ValidoHasta);
                    // Both ends are inclusive, so a receipt issued exactly at notBefore or
                    // notAfter passes.
                    if (!(DateTime.Compare(FechaEmision, FechaDesde) >= 0 & DateTime.Compare(FechaEmision, FechaHasta) <= 0))
                    {
                        ok = Convert.ToString(201);
                        okRef = "La fecha de sellado no se encuentra dentro de la vigencia del certificado del Emisor ";
                        // Returns the message itself instead of an element, and Validar inserts it
                        // into the report as text.
                        return okRef;
                    }
                    return resultado;
                }
                resultado = "<CertificadoEmisor>Error al extraer datos del Certificado Emisor </CertificadoEmisor>";
                ok = Convert.ToString(3);
                okRef = "Error al extraer el certificado, " + okRef;
                return resultado;
            }
            catch (Exception ex)
            {
                ok = Convert.ToString(7);
                okRef = ex.Message + ", " + okRef;
                throw new ArgumentException(okRef);
            }
        }
        /// <summary>
        /// Loads the stamp certificate file named by NoCertificadoSAT from the PAC folder and
        /// reports its serial, validity and organisation. It then checks that FechaTimbrado falls
        /// within the validity. Every failure sets code 201. Out-of-range dates, a path outside the
        /// folder or a missing file return message text, and exceptions are rethrown as
        /// ArgumentException.
        /// </summary>
        public static string DatosCertificadoPac(string rutaCertificados, string mRutaArchivo)
        {
            string resultado;
            string NoSerieConFormato;
            object xmlType;
            DateTime Fecha_Timbrado, FechaTimbradoComparar, FechaDesde, FechaHasta;
            string ValidoDesde, OrganizacionContrata, NoSerie;

            ValidoDesde = "";
            NoSerieConFormato = "";
            OrganizacionContrata = "";
            NoSerie = "";
            try
            {
                xmlType = Sat.XmlReceiptVersion(mRutaArchivo);
                // The version comes back as an object, so the VB Operators helpers compare it
                // numerically with the limits 30 and 32.
                if (Operators.ConditionalCompareObjectGreaterEqual(xmlType, 30, false))
                {
                    if (Conversions.ToBoolean(Operators.AndObject(Operators.CompareObjectGreaterEqual(xmlType, 30, false), Operators.CompareObjectLessEqual(xmlType, 32, false))))
                        NoSerieConFormato = Sat.GetXmlAttribute(mRutaArchivo, "noCertificadoSAT", "tfd:TimbreFiscalDigital");
                    else
                    {
                        NoSerieConFormato = Sat.GetXmlAttribute(mRutaArchivo, "NoCertificadoSAT", "tfd:TimbreFiscalDigital");

                    }
                }
                // The same folder check Validar makes is repeated here before the file is read.
                if (!RutaDentroDeCarpeta(rutaCertificados, rutaCertificados + @"\" + NoSerieConFormato + ".cer"))
                {
                    ok = Conversions.ToString(201);
                    okRef = General.ErrorLookup((int)Conversion.Val(ok)) + ", " + okRef;
                    return okRef;
                }
                rutaCertificados = rutaCertificados + @"\" + NoSerieConFormato + ".cer";
                ValidoDesde = Sat.QueryCert(rutaCertificados, Query.NotBefore);
                // Kept in the static fechaHastaPac, then written to the report and compared below.
                fechaHastaPac = Conversions.ToDate(Sat.QueryCert(rutaCertificados, Query.NotAfter));
                OrganizacionContrata = Sat.QueryCert(rutaCertificados, Query.Organization);
                NoSerie = Sat.QueryCert(rutaCertificados, Query.SerialNumber);
                Fecha_Timbrado = Conversions.ToDate(Sat.GetXmlAttribute(mRutaArchivo, "FechaTimbrado", "tfd:TimbreFiscalDigital"));
                if (File.Exists(rutaCertificados))
                {
                    resultado = "<CertificadoPac>" +
                        "<CertificadoReportado>" + NoSerieConFormato + "</CertificadoReportado>" +
                        "<CertificadoUsado>" + NoSerie + "</CertificadoUsado>" +
                        "  <ValidoDesde>" + ValidoDesde + "</ValidoDesde>"+
                        " <ValidoHasta>" + Conversions.ToString(fechaHastaPac) + "</ValidoHasta>" +
                        "<PacCertificador>" + OrganizacionContrata + "</PacCertificador></CertificadoPac>";
                    // Both dates are turned into text and parsed back before comparing, and the
                    // range is inclusive at both ends.
                    FechaTimbradoComparar = DateTime.Parse(Conversions.ToString(Fecha_Timbrado));
                    FechaDesde = DateTime.Parse(ValidoDesde);
                    FechaHasta = DateTime.Parse(Conversions.ToString(fechaHastaPac));
                    if (!(DateTime.Compare(FechaTimbradoComparar, FechaDesde) >= 0 & DateTime.Compare(FechaTimbradoComparar, FechaHasta) <= 0))
                    {
                        ok = Conversions.ToString(201);
                        okRef = "La fecha de timbrado no se encuentra dentro de la vigencia del certificado del Pac ";
                        return okRef;
                    }
                }
                else
                {
                    ok = Conversions.ToString(201);
                    okRef = General.ErrorLookup((int)Conversion.Val(ok)) + ", " + okRef;
                    return okRef;
                }
                return resultado;
            }
            catch (Exception ex)
            {
                ok = Convert.ToString(201);
                okRef = ex.Message + ", " + okRef;
                throw new ArgumentException(okRef);
            }
        }
        /// <summary>
        /// Builds a fragment of four sibling elements: stamping date (yyyy-MM-dd), total, currency
        /// and exchange rate. Any "!NO MATCH!" text in it is removed, leaving that element empty.
        /// Exceptions set code 6 and are rethrown as ArgumentException.
        /// </summary>
        public static string DatosComplementarios(string mRutaArchivo)
        {
            try
            {
                string resultado;
                string Total, Moneda, TipoCambio, fecha_timbrado_string;
                string xmlType;

                xmlType = Convert.ToString(Sat.XmlReceiptVersion(mRutaArchivo));
                // The Total attribute is capitalised from version 33 on.
                if (Convert.ToDouble(xmlType) >= 33)
                    Total = Sat.GetXmlAttribute(mRutaArchivo, "Total", "Comprobante");
                else
                {
                    Total = Sat.GetXmlAttribute(mRutaArchivo, "total", "Comprobante");
                }

                fecha_timbrado_string = Sat.GetXmlAttribute(mRutaArchivo, "FechaTimbrado", "tfd:TimbreFiscalDigital");
                Moneda = Sat.GetXmlAttribute(mRutaArchivo, "Moneda", "Comprobante");
                TipoCambio = Sat.GetXmlAttribute(mRutaArchivo, "TipoCambio", "Comprobante");

                resultado = "<FechaTimbrado>" +
                    ((fecha_timbrado_string.Length > 0) ? DateTime.Parse(fecha_timbrado_string).ToString("yyyy-MM-dd") : "") + "</FechaTimbrado>" +
                    "<Total>" + Total + "</Total>" +
                    "<Moneda>" + Moneda + "</Moneda>" +
                    "<TipoCambio>" + TipoCambio + "</TipoCambio>";
                resultado = Strings.Replace(resultado, "!NO MATCH!", "", 1, -1, CompareMethod.Binary);
                return resultado;
            }
            catch (Exception ex)
            {
                ok = Convert.ToString(6);
                okRef = ex.Message + ", " + okRef;
                throw new ArgumentException(okRef);
            }
        }
        /// <summary>
        /// Creates or overwrites the file as UTF-8 with a byte order mark. Failures do not throw:
        /// they set code 100 and put the message in front of okRef.
        /// </summary>
        public static void ConstruirArchivoTexto(string fileName, string data)
        {
            try
            {
                FileStream fs = new FileStream(fileName, FileMode.Create, FileAccess.Write);
                StreamWriter m_File = new StreamWriter(fs, System.Text.Encoding.UTF8);
                m_File.Write(data);
                m_File.Close();
                fs.Close();
            }
            catch (Exception ex)
            {
                ok = Convert.ToString(100);
                okRef = ex.Message + ", " + okRef;
            }
        }

        /// <summary>
        /// Checks the receipt seal with OpenSSL. It decodes the base64 seal into sellobin.txt and
        /// builds the original chain with an XSLT sheet into cadenaoriginal.txt. It wraps the
        /// certificate as PEM and extracts its public key, then runs "openssl dgst -verify" and
        /// returns 0 when the output contains "Verified OK", otherwise 1. Every working file has a
        /// fixed name in the program folder and is overwritten on each call.
        /// </summary>
        private static byte ValidaSello(string rutaXml)
        {
            string selloFormateado, cadenaOriginal;
            string certificado = null, archivoSello, rutaSello;
            string xmlVersion = null;
            string publicKey;
            string archivoValidarSello;
            string archivoCer;
            string archivoCertificadoPem;
            string comandoOpenSSL;
            SelloCFDI.SelloCFDI libreriaSellos;

            string directorioExe = Application.StartupPath;
            string rutaHoja = Application.StartupPath + @"\xslt";
            string sello = null, rutaOpenSSL, regreso;
            // This copy of the text is only used to detect a retenciones document. The entity
            // stripping here does not change the file.
            string br = System.IO.File.ReadAllText(rutaXml);
            br = Strings.Replace(br, "&#xD;", "", 1, -1, CompareMethod.Binary);
            br = Strings.Replace(br, "&#xA;", "", 1, -1, CompareMethod.Binary);
            long hojaR = br.IndexOf("retenciones:Retenciones");
            if (hojaR > 0)
            {
                rutaHoja = Application.StartupPath + @"\XSLT\retenciones.xslt";
                certificado = Sat.GetXmlAttribute(rutaXml, "certificado", "Comprobante");
                sello = Sat.GetXmlAttribute(rutaXml, "sello", "Comprobante");
            }
            else
            {
                xmlVersion = Convert.ToString(Sat.XmlReceiptVersion(rutaXml));

                if (Convert.ToDouble(xmlVersion) >= 30)
                {
                    if ((Convert.ToDouble(xmlVersion) >= 30 & Convert.ToDouble(xmlVersion) <= 32))
                    {
                        rutaHoja = Application.StartupPath + @"\XSLT\cadenaoriginal_3_2.xslt";
                        certificado = Sat.GetXmlAttribute(rutaXml, "certificado", "Comprobante");
                        sello = Sat.GetXmlAttribute(rutaXml, "sello", "Comprobante");
                    }
                    else
                    {
                        rutaHoja = Application.StartupPath + @"\XSLT\cadenaoriginal_3_3.xslt";
                        certificado = Sat.GetXmlAttribute(rutaXml, "Certificado", "Comprobante");
                        sello = Sat.GetXmlAttribute(rutaXml, "Sello", "Comprobante");
                    }
                }
            }

            selloFormateado = "";
            archivoSello = directorioExe + @"\sello.txt";
            rutaSello = directorioExe + @"\sellobin.txt";
            // Wraps the base64 seal into lines of 76 characters, so a 200-character seal gives
            // lines of 76, 76 and 48. For a version below 30 sello is still null here and Length
            // throws, which Validar reports as code 300.
            while (sello.Length > 0)
            {
                selloFormateado = selloFormateado + Strings.Mid(sello, 1, 76) + "\r\n";
                sello = Strings.Mid(sello, 77);
            }

            // Written without a byte order mark so openssl reads pure base64 text.
            ConstruirArchivoTextoSinBom(archivoSello, selloFormateado);

            rutaOpenSSL = directorioExe + @"\openssl.exe";
            // "enc -base64 -d" turns the wrapped text into the raw signature bytes that dgst
            // needs. The command's output is not used.
            regreso = "enc -base64 -d -in \"" + archivoSello + "\" -out \"" + rutaSello + "\"";
            Ejecutar(rutaOpenSSL, regreso);
            libreriaSellos = new SelloCFDI.SelloCFDI();
            // The SelloCFDI library applies the chosen XSLT sheet to the receipt to get the
            // original chain.
            cadenaOriginal = libreriaSellos.ObtenerCadenaOriginal(rutaXml, rutaHoja);
            m_CadenaOriginal = cadenaOriginal;

            archivoValidarSello = directorioExe + @"\cadenaoriginal.txt";
            // No byte order mark, because dgst hashes every byte of this file and three extra
            // bytes would change the digest.
            ConstruirArchivoTextoSinBom(archivoValidarSello, cadenaOriginal);
            // The PEM body is the base64 certificate in 64-character lines between the BEGIN/END
            // markers.
            archivoCer = "-----BEGIN CERTIFICATE-----\r\n";
            while (certificado.Length > 0)
            {
                archivoCer = archivoCer + Strings.Mid(certificado, 1, 64) + "\r\n";
                certificado = Strings.Mid(certificado, 65);
            }
            archivoCer += "-----END CERTIFICATE-----";

            string archivoCerPem;
            archivoCerPem = directorioExe + @"\certificado.txt";
            archivoCertificadoPem = directorioExe + @"\certificado2.txt";
            ConstruirArchivoTextoSinBom(archivoCerPem, archivoCer);

            // "-pubkey -noout" prints only the public key in PEM form, which Ejecutar returns from
            // stdout.
            comandoOpenSSL = "x509 -in \"" + archivoCerPem + "\" -pubkey -noout";
            string programa = directorioExe + @"\openssl.exe";
            publicKey = Ejecutar(programa, comandoOpenSSL);
            // The file starts with the public key followed by the certificate, and dgst -verify
            // reads its key from this file.
            string cerTemp = publicKey + archivoCer;
            ConstruirArchivoTextoSinBom(archivoCertificadoPem, cerTemp);

            // Waits once for two seconds if any working file is not seen yet. There is no further
            // retry.
            if (My.MyProject.Computer.FileSystem.FileExists(archivoCertificadoPem) && My.MyProject.Computer.FileSystem.FileExists(rutaSello))
            {
                if (My.MyProject.Computer.FileSystem.FileExists(archivoValidarSello) == false)
                {
                    Thread.Sleep(2000);
                }
            }
            else
            {
                Thread.Sleep(2000);
            }
            // Versions 30 to 32 are checked with SHA-1, every other version with SHA-256.
            if ((Convert.ToDouble(xmlVersion) >= 30) & (Convert.ToDouble(xmlVersion) <= 32))
            {
                comandoOpenSSL = "dgst -sha1 -verify \"" + archivoCertificadoPem + "\" -signature \"" + rutaSello + "\" \"" + archivoValidarSello + "\"";
            }
            else
            {
                comandoOpenSSL = "dgst -sha256 -verify \"" + archivoCertificadoPem + "\" -signature \"" + rutaSello + "\" \"" + archivoValidarSello + "\"";
            }
            // Only stdout is read, so the result depends on openssl printing "Verified OK" there.
            regreso = Ejecutar(programa, comandoOpenSSL);
            if (regreso.Contains("Verified OK"))
                return 0;
            else
            {
                return 1;
            }
        }
        /// <summary>
        /// UTF8Encoding(false) writes no byte order mark, and any exception is passed on to the
        /// caller.
        /// </summary>
        public static void ConstruirArchivoTextoSinBom(string fileName, string data)
        {
            try
            {
                System.Text.UTF8Encoding utf8 = new System.Text.UTF8Encoding(false);
                FileStream fs = new FileStream(fileName, FileMode.Create, FileAccess.Write);
                StreamWriter m_File = new StreamWriter(fs, utf8);
                m_File.Write(data);
                m_File.Close();
                fs.Close();
            }
            catch (Exception ex)
            {
                throw;
            }
        }
        /// <summary>
        /// Writes with a UTF-8 byte order mark. Exceptions are caught and dropped, so the caller
        /// gets no sign of failure.
        /// </summary>
        public static void ConstruirArchivoTextoUTF8(string fileName, string data)
        {
            try
            {
                System.Text.UTF8Encoding utf8 = new System.Text.UTF8Encoding(true);
                FileStream fs = new FileStream(fileName, FileMode.Create, FileAccess.Write);
                StreamWriter m_File = new StreamWriter(fs, utf8);
                m_File.Write(data);
                m_File.Close();
                fs.Close();
            }
            catch (Exception ex)
            {
            }
        }
        /// <summary>
        /// Runs a program without a window or shell and returns everything it wrote to stdout.
        /// stderr is not captured and the exit code is not checked.
        /// </summary>
        private static string Ejecutar(string strExe, string strArgumentos)
        {
            string resultado;
            string valor_regreso;
            ProcessStartInfo psInfo = new ProcessStartInfo(strExe, strArgumentos);
            valor_regreso = "";
            psInfo.UseShellExecute = false;
            psInfo.ErrorDialog = false;
            psInfo.CreateNoWindow = true;
            psInfo.RedirectStandardOutput = true;
            try
            {
                Process proceso = Process.Start(psInfo);
                StreamReader Lector = proceso.StandardOutput;

                // stdout is read to the end before WaitForExit, so the child cannot block on a
                // full output pipe while this method waits for it.
                valor_regreso = Lector.ReadToEnd();
                Lector.Close();
                proceso.WaitForExit();
                proceso.Close();
                resultado = valor_regreso;
            }
            catch (Exception ex)
            {
                throw;
            }
            return resultado;
        }

        /// <summary>
        /// Validates an edited in-memory copy of the receipt against local XSD files. It strips
        /// CR/LF entities and removes the Addenda, points the schema-location attributes at files
        /// under the XSLT folder, and reads the result with a validating reader. Returns m_Success,
        /// which ValidationCallBack clears on any reported problem.
        /// </summary>
        private static bool validaEstructura(string rutaXml)
        {
            string cfdi = null, archxsdtfd = null, archivodonat, archivovehiculos;
            int inicio, fin, inicioNS, finNS, inicioTFD, finTFD;
            MemoryStream ms;
            string rutaDownload = Application.StartupPath + @"\XSLT";
            string contenidoXml, tmpCad, strUrlTFD, strEspacioNS;
            byte[] byteArray;
            contenidoXml = File.ReadAllText(rutaXml);
            contenidoXml = Strings.Replace(contenidoXml, "&#xD;", "", 1, -1, CompareMethod.Binary);
            contenidoXml = Strings.Replace(contenidoXml, "&#xA;", "", 1, -1, CompareMethod.Binary);
            string comp = FirmaSAT.Sat.XmlReceiptVersion(rutaXml).ToString();
            // Below version 30 cfdi and archxsdtfd stay null and add nothing when concatenated
            // into the locations.
            if (Convert.ToDouble(comp) >= 30)
            {
                if ((Convert.ToDouble(comp) >= 30 & Convert.ToDouble(comp) <= 32))
                {
                    cfdi = "\\cfdv32.xsd ";
                    archxsdtfd = "\\TimbreFiscalDigital.xsd";
                }
                else
                {
                    cfdi = "\\cfdv33.xsd ";
                    archxsdtfd = "\\TimbreFiscalDigitalv11.xsd";
                }
            }
            // Uses donat.xsd only when the document already names "\donat.xsd " with a trailing
            // space, and donat11.xsd otherwise. The ventavehiculos choice below follows the same
            // rule.
            if (contenidoXml.IndexOf("\\donat.xsd ") >= 0)
                archivodonat = "\\donat.xsd ";
            else
                archivodonat = "\\donat11.xsd ";
            if (contenidoXml.IndexOf("\\ventavehiculos.xsd ") >= 0)
                archivovehiculos = "\\ventavehiculos.xsd ";
            else
                archivovehiculos = "\\ventavehiculos11.xsd ";
            //ADDENDA
            inicio = contenidoXml.IndexOf("<cfdi:Addenda");
            // Removes from "<cfdi:Addenda" through the 15-character "</cfdi:Addenda>". For
            // example, a start of 1000 and a closing tag at 1500 remove 515 characters. The
            // lowercase spelling is tried only when the capitalised opening tag is absent.
            fin = contenidoXml.IndexOf("</cfdi:Addenda>");
            if (inicio > 0)
                contenidoXml = contenidoXml.Remove(inicio, (fin + 15) - inicio);
            if (inicio < 0)
            {
                inicio = contenidoXml.IndexOf("<cfdi:addenda");
                fin = contenidoXml.IndexOf("</cfdi:addenda>");
                if (inicio > 0)
                    contenidoXml = contenidoXml.Remove(inicio, (fin + 15) - inicio);
            }
            // A leftover capitalised closing tag is removed once more, 15 characters.
            inicio = contenidoXml.IndexOf("</cfdi:Addenda>");
            if (inicio > 0)
                contenidoXml = contenidoXml.Remove(inicio, 15);
            // Ending addenda

            tmpCad = "xmlns:schemaLocation=\"http://www.sat.gob.mx/ecc " + rutaDownload + "/ecc.xsd http://www.sat.gob.mx/psgecfd " + rutaDownload + "\\psgecfd.xsd http://www.sat.gob.mx/divisas " + rutaDownload + "\\divisas.xsd http://www.sat.gob.mx/detallista " +
                rutaDownload + "\\detallista.xsd http://www.sat.gob.mx/ecb " + rutaDownload + "\\ecb.xsd http://www.sat.gob.mx/implocal " + rutaDownload + "\\implocal.xsd http://www.sat.gob.mx/terceros " + rutaDownload + "\\terceros11.xsd http://www.sat.gob.mx/iedu " + rutaDownload + "\\iedu.xsd http://www.sat.gob.mx/pfic " +
                rutaDownload + "\\pfic.xsd http://www.sat.gob.mx/TuristaPasajeroExtranjero " + rutaDownload + "\\TuristaPasajeroExtranjero.xsd http://www.sat.gob.mx/leyendasFiscales " + rutaDownload + "\\leyendasFisc.xsd http://www.sat.gob.mx/spei " + rutaDownload + "\\spei.xsd http://www.sat.gob.mx/nomina " +
                rutaDownload + "\\nomina11.xsd http://www.sat.gob.mx/nomina12 " + rutaDownload + "\\nomina12.xsd http://www.sat.gob.mx/registrofiscal " + rutaDownload + "\\cfdiregistrofiscal.xsd http://www.sat.gob.mx/pagoenespecie " + rutaDownload + "\\pagoenespecie.xsd http://www.sat.gob.mx/consumodecombustibles " +
                rutaDownload + "\\consumodecombustibles.xsd http://www.sat.gob.mx/valesdedespensa " + rutaDownload + "\\valesdedespensa.xsd http://www.sat.gob.mx/aerolineas " + rutaDownload + "\\aerolineas.xsd http://www.sat.gob.mx/notariospublicos " + rutaDownload +
                "\\notariospublicos.xsd http://www.sat.gob.mx/vehiculousado " + rutaDownload + "\\vehiculousado.xsd http://www.sat.gob.mx/servicioparcialconstruccion " + rutaDownload + "\\servicioparcialconstruccion.xsd http://www.sat.gob.mx/certificadodestruccion " + rutaDownload +
                "\\certificadodedestruccion.xsd http://www.sat.gob.mx/renovacionysustitucionvehiculos " + rutaDownload + "\\renovacionysustitucionvehiculos.xsd http://www.sat.gob.mx/arteantiguedades " + rutaDownload + "\\obrasarteantiguedades.xsd http://www.sat.gob.mx/acreditamiento " +
                rutaDownload + "\\AcreditamientoIEPS10.xsd http://www.sat.gob.mx/ComercioExterior " + rutaDownload + "\\ComercioExterior10.xsd http://www.sat.gob.mx/ComercioExterior11 " + rutaDownload + "\\ComercioExterior11.xsd http://www.sat.gob.mx/EstadoDeCuentaCombustible " + rutaDownload + "\\ecc11.xsd http://www.sat.gob.mx/Pagos " + rutaDownload + "\\Pagos10.xsd http://www.sat.gob.mx/cfd/3 " +
                rutaDownload + cfdi + "http://www.sat.gob.mx/donat " + rutaDownload + archivodonat + "http://www.sat.gob.mx/donat " + rutaDownload + archivodonat + "http://www.sat.gob.mx/ine " + rutaDownload + "\\INE11.xsd http://www.sat.gob.mx/ventavehiculos " + rutaDownload + archivovehiculos + "http://www.sat.gob.mx/ventavehiculos " + rutaDownload + archivovehiculos + "http://www.sat.gob.mx/TimbreFiscalDigital " + rutaDownload + archxsdtfd + "\"";
            // The tmpCad attribute built above maps each namespace to a local file. It replaces an
            // existing xmlns:schemaLocation attribute entirely, or is inserted before the '>' that
            // follows the first "Comprobante".
            strEspacioNS = "xmlns:schemaLocation=\"";
            inicioNS = contenidoXml.IndexOf(strEspacioNS);
            if (inicioNS > 0)
            {
              // The end is the closing quote plus one, so the removed text covers the whole
              // attribute. A start of 120 and a closing quote at 300 remove 181 characters.
              int finTemp = contenidoXml.IndexOf(@"""", inicioNS + strEspacioNS.Length) + 1;
              fin = finTemp; finNS = finTemp;
              contenidoXml = contenidoXml.Remove(inicioNS, fin - inicioNS);
              contenidoXml = contenidoXml.Insert(inicioNS, tmpCad);
            }
            else
            {
                inicioNS = contenidoXml.IndexOf("Comprobante");
                finNS = contenidoXml.IndexOf(">", inicioNS);
                contenidoXml = contenidoXml.Insert(finNS, " " + tmpCad);
            }
            // The TimbreFiscalDigital xsi:schemaLocation is replaced the same way so it points at
            // the local TFD schema.
            strUrlTFD = "xsi:schemaLocation=\"http://www.sat.gob.mx/TimbreFiscalDigital " + rutaDownload + archxsdtfd + @"""";
            inicioTFD = contenidoXml.IndexOf("xsi:schemaLocation=\"http://www.sat.gob.mx/TimbreFiscalDigital");
            if (inicioTFD > 0)
            {
              // Searches from inicioTFD + 20, which is just past the 20-character
              // xsi:schemaLocation=" prefix, so the quote found is the closing one.
              int finTFDTmp = contenidoXml.IndexOf(@"""", inicioTFD + 20) + 1;
              fin = finTFDTmp; finTFD = finTFDTmp;
              contenidoXml = contenidoXml.Remove(inicioTFD, fin - inicioTFD);
              contenidoXml = contenidoXml.Insert(inicioTFD, strUrlTFD);
            }
            else
            {
                // With no TFD location present, the attribute is added to the tag containing the
                // first "Comprobante".
                inicioTFD = contenidoXml.IndexOf("Comprobante");
                finTFD = contenidoXml.IndexOf(">", inicioTFD);
                contenidoXml = contenidoXml.Insert(finTFD, " " + strUrlTFD);
            }
            // The edited text is encoded as UTF-8 without a byte order mark and read from memory,
            // with DTD processing prohibited.
            byteArray = new System.Text.UTF8Encoding().GetBytes(contenidoXml);
            ms = new MemoryStream(byteArray);
            var xtr = new XmlTextReader(ms);
            xtr.DtdProcessing = DtdProcessing.Prohibit;
            var xvr = new XmlValidatingReader(xtr);
            xvr.ValidationEventHandler += new System.Xml.Schema.ValidationEventHandler(ValidationCallBack);
            m_Success = true;
            // The empty loop only drives the reader to the end. Validation problems come through
            // the callback, while malformed XML throws out to Validar's catch.
            do
            {
            } while (xvr.Read());
            xvr.Close();
            return m_Success;
        }
        /// <summary>
        /// args.Severity is not checked, so warnings fail the check too. Only the last problem's
        /// message survives in okRef, under code 10.
        /// </summary>
        private static void ValidationCallBack(object sender, System.Xml.Schema.ValidationEventArgs args)
        {
            m_Success = false;
            ok = "10"; okRef = ("Error de validación: " + args.Message);
        }

        public static bool LeerLlave()
        {
            return true;
        }
    }
}
