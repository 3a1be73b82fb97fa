/*
 * Decides whether a user may run an application for a company and reports the outcome as a
 * resultConvalidation value plus a message. The string overload opens an ODBC connection and hands
 * it to the connection overload. That overload checks access grants in pw_accessi_mod by group and
 * user, then calls CheckSerialKey. CheckSerialKey reads an encrypted key from pw_app_att, decrypts
 * it with DES and checks its pipe-separated fields. Each check failure is thrown inside a try and
 * caught, so callers get a filled struct instead of an exception.
 */
using System;
using System.Linq;
using System.Text;
using System.Data;
using System.Data.Odbc;
using System.Security.Cryptography;
using System.IO;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace ConvalidateSerialKey
{
    public class Convalidate
    {
        /// <summary>
        /// Result handed to callers; errorMessage is empty when IsValid is
        /// resultConvalidation.IsValid.
        /// </summary>
        public struct ConvalidationApplication
        {
            public resultConvalidation IsValid;
            public string errorMessage;
        }
        /// <summary>
        /// Returned by CheckSerialKey; Azienda and expireDate are filled only when isValid is true.
        /// </summary>
        public struct SerialKey
        {
            public bool isValid;
            public string Azienda;
            /// <summary>
            /// Holds the expiry as a yyyyMMdd number, e.g. 20251231.
            /// </summary>
            public int expireDate;
            /// <summary>
            /// Set true only when the failure came from the connection limit, which the caller maps
            /// to resultConvalidation.maxAllowedConnections.
            /// </summary>
            public bool maxAllowedConnections;
            public string errorDetails;
        }
        public enum resultConvalidation
        {
            IsValid,
            NoLicense,
            NoAuthorized,
            maxAllowedConnections
        };
        //Convalidazione applicazione per codice applicazione passato
        public ConvalidationApplication ConvalidateSerialKey(string dbSysString, string Azienda, string ListaGruppi, string Utente, string Application)
        {
            ConvalidationApplication CA = new ConvalidationApplication();
            // Created outside the try so the finally block can still close it when Open or the
            // check throws.
            OdbcConnection dbSys = new OdbcConnection();
            try
            {
                dbSys.ConnectionString = dbSysString;
                dbSys.Open();

                // The callee catches its own exceptions, so the catch below mainly handles a bad
                // connection string or a failed Open.
                CA = ConvalidateSerialKey(ref dbSys, Azienda, ListaGruppi, Utente, Application);

                dbSys.Close();
                return CA;
            }
            catch (Exception ex)
            {
                CA.IsValid = resultConvalidation.NoLicense;
                CA.errorMessage = ex.Message;
                return CA;
            }
            finally
            {
                if (dbSys.State != ConnectionState.Closed)
                    dbSys.Close();
            }
        }
        public ConvalidationApplication ConvalidateSerialKey(ref OdbcConnection dbSys, string Azienda, string ListaGruppi, string Utente, string Application)
        {
            ConvalidationApplication CA = new ConvalidationApplication();
            try
            {
                CA.IsValid = resultConvalidation.IsValid;
                CA.errorMessage = "";
                // A null Application throws here and ends as NoLicense through the catch below.
                if (Application.ToString().ToLower() != "pwnet")//pwnet non utilizza queste tabelle
                {
                    // A null ListaGruppi throws and ends as NoLicense; an empty string gives one
                    // empty group.
                    string[] gruppi = ListaGruppi.Split(',');
                    // One "?" per group, e.g. groups "A,B" give "?,?".
                    string segnaposti = string.Join(",", gruppi.Select(g => "?"));
                    string queryAccessi = "SELECT COUNT(*) FROM pw_accessi_mod WHERE AZIENDA=? AND PROGRAMMA=?";
                    // The same placeholder list is used twice, so the group values must be bound
                    // twice.
                    queryAccessi += " AND ((GRUPPO IN(" + segnaposti + ") AND UTENTE='')";
                    queryAccessi += " OR (GRUPPO IN(" + segnaposti + ") AND UTENTE=?))";
                    OdbcCommand cmdAccessi = new OdbcCommand(queryAccessi, dbSys);
                    // ODBC binds "?" by position and ignores these names, so the order must stay
                    // AZIENDA, PROGRAMMA, groups, groups, UTENTE.
                    cmdAccessi.Parameters.AddWithValue("@AZIENDA", Azienda ?? "");
                    cmdAccessi.Parameters.AddWithValue("@PROGRAMMA", Application);
                    foreach (string gruppo in gruppi)
                        cmdAccessi.Parameters.AddWithValue("@GRUPPO", gruppo);
                    foreach (string gruppo in gruppi)
                        cmdAccessi.Parameters.AddWithValue("@GRUPPO", gruppo);
                    cmdAccessi.Parameters.AddWithValue("@UTENTE", Utente ?? "");
                    // No matching grant row means the user is refused before the serial key is
                    // read.
                    if (Conversions.ToInteger(cmdAccessi.ExecuteScalar()) <= 0)
                    {
                        CA.IsValid = resultConvalidation.NoAuthorized;
                        CA.errorMessage = "Account not authorized for this application!";
                        return CA;
                    }
                }
                SerialKey SK = CheckSerialKey(ref dbSys, Azienda, Application);
                if (SK.isValid == false)
                {
                    // Connection-limit failures are reported separately; every other key failure
                    // becomes NoLicense.
                    if (SK.maxAllowedConnections)
                        CA.IsValid = resultConvalidation.maxAllowedConnections;
                    else
                        CA.IsValid = resultConvalidation.NoLicense;
                    CA.errorMessage = SK.errorDetails;
                    return CA;
                }

                return CA;
            }
            catch (Exception ex)
            {
                CA.IsValid = resultConvalidation.NoLicense;
                CA.errorMessage = ex.Message;
                return CA;
            }
        }
        #region cripting
        private SerialKey CheckSerialKey(ref OdbcConnection dbSys, string Azienda, string Application)
        {
            SerialKey SK = new SerialKey();
            try
            {
                // Any exception below leaves isValid false, which is how every failure is
                // signalled.
                SK.isValid = false;
                SK.errorDetails = "";

                string SerialKeyDecripted = "";
                string querySK = "SELECT SERIALKEY FROM pw_app_att WHERE AZIENDA=? AND APPLICAZIONE=?";
                OdbcCommand cmdSK = new OdbcCommand(querySK, dbSys);
                cmdSK.Parameters.AddWithValue("@AZIENDA", Azienda ?? "");
                cmdSK.Parameters.AddWithValue("@APPLICAZIONE", Application ?? "");
                object ObjSK = cmdSK.ExecuteScalar();
                // A missing row or NULL value leaves an empty string, which leads to the "not
                // registered" error.
                if (ObjSK != null && ObjSK != DBNull.Value)
                    SerialKeyDecripted = ObjSK.ToString();
                SerialKeyDecripted = deCrypta(SerialKeyDecripted);
                if (SerialKeyDecripted == null || SerialKeyDecripted.Trim() == "")
                {
                    throw new Exception("Application not registered! " + Application);
                }
                else
                {
                    // Expected layout is length|code|company|yyyyMMdd with an optional fifth
                    // connections field; fewer than four fields throw an index error that becomes
                    // errorDetails.
                    int SerialKey1 = Conversions.ToInteger(SerialKeyDecripted.Split('|')[0]);
                    string SerialKey2 = SerialKeyDecripted.Split('|')[1];
                    string SerialKeyAzienda = SerialKeyDecripted.Split('|')[2];
                    string SerialKeyExpireDate = SerialKeyDecripted.Split('|')[3];
                    // Used when the fifth field is absent or blank.
                    int SerialKeyConnections = 5;//default for pwnet
                    //Se presente il 5 parametro leggo le connessioni (per compatibilità e per non agire su n serialkey)
                    if (SerialKeyDecripted.Split('|').Count() > 4)
                    {
                        if (SerialKeyDecripted.Split('|')[4].Trim() != "")
                            SerialKeyConnections = Int32.Parse(SerialKeyDecripted.Split('|')[4]);
                    }

                    // The first field must equal the length of the second, e.g. "4|ABCD|..."
                    // passes and "5|ABCD|..." fails.
                    if (SerialKey2.Length != SerialKey1)
                    {
                        throw new Exception("The serial key is not registered for this application! " + Application);
                    }
                    else
                    {
                        // Exact, case-sensitive comparison; a null Azienda is compared as "".
                        if ((Azienda ?? "") != SerialKeyAzienda)
                        {
                            throw new Exception("The serial key is not registered for this company! " + Azienda);
                        }
                        else
                        {
                            if (IsDate(SerialKeyExpireDate) == false)
                            {
                                throw new Exception("License expired date is not valid! " + SerialKeyExpireDate);
                            }
                            else
                            {
                                // Both dates compare as yyyyMMdd numbers: 20240131 < 20240201
                                // means expired, while a key expiring today is still valid.
                                if (Conversions.ToDouble(SerialKeyExpireDate) < int.Parse(DateTime.Now.ToString("yyyyMMdd")))
                                {
                                    // The stored date is reformatted to dd/MM/yyyy only for the
                                    // message.
                                    throw new Exception("Application license expired! " + DateTime.ParseExact(SerialKeyExpireDate, "yyyyMMdd", new System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy"));
                                }
                                else
                                {
                                    //Solo per pwnet facciamo verificare le connessioni
                                    if (Application.ToLower() == "pwnet")
                                    {
                                        if (SerialKeyConnections <= 0)
                                        {
                                            // Set before throwing so the flag survives into the
                                            // catch block.
                                            SK.maxAllowedConnections = true;
                                            throw new Exception("There aren't any available connections " + SerialKeyConnections);
                                        }
                                        else
                                        {
                                            int Connections = CheckConnectionsActived(ref dbSys);
                                            // Passes when active users do not exceed the licence:
                                            // 5 allowed with 5 users passes, 6 users fails.
                                            if (SerialKeyConnections < Connections)
                                            {
                                                SK.maxAllowedConnections = true;
                                                throw new Exception("There aren't any available connections (" + Connections + "-" + SerialKeyConnections + ")");
                                            }
                                        }
                                    }

                                    // Reached only after every check above has passed.
                                    SK.isValid = true;
                                    SK.errorDetails = "";
                                    SK.Azienda = SerialKeyAzienda;
                                    SK.expireDate = int.Parse(SerialKeyExpireDate);
                                    SK.maxAllowedConnections = false;

                                    return SK;
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // isValid stays false; maxAllowedConnections keeps whatever was set before the
                // throw.
                SK.errorDetails = ex.Message;
                return SK;
            }
        }
        /// <summary>
        /// Accepts only a non-blank positive integer that parses as yyyyMMdd and formats back to
        /// the same text, so "20240230" fails because February has no 30th.
        /// </summary>
        private bool IsDate(string Data)
        {
            try
            {
                if ((Data ?? "").Trim() == "")
                {
                    return false;
                }
                if (int.Parse(Data) <= 0)
                {
                    return false;
                }

                // ParseExact throws on impossible dates or extra characters, and the catch turns
                // that into false.
                if (Data != DateTime.ParseExact(Data, "yyyyMMdd", new System.Globalization.DateTimeFormatInfo()).ToString("yyyyMMdd"))
                {
                    return false;
                }

                return true;
            }
            catch (Exception ex)
            {
                return false;
            }
        }
        private int CheckConnectionsActived(ref OdbcConnection dbSys)
        {
            try
            {
                // Counts users whose name does not contain "admin" as the active connections.
                string queryActived = "SELECT COUNT(*) FROM pw_user WHERE UTENTE NOT LIKE'%admin%'";
                return Conversions.ToInteger(new OdbcCommand(queryActived, dbSys).ExecuteScalar());
            }
            catch (Exception ex)
            {
                // On a query failure 9999 is returned, so the limit check fails unless the licence
                // allows at least that many.
                return 9999;//Forzo il massimo di connessioni come errore
            }
        }

        /// <summary>
        /// Uses the fixed built-in key; null means decryption failed.
        /// </summary>
        private string deCrypta(string value)
        {
            try
            {
                return deCrypta(value, "KEY_HERE");
            }
            catch (Exception ex)
            {
                return null;
            }
        }
        private string deCrypta(string value, string key)
        {
            //value = chiave criptografata sul db
            //key = chiave privata per decriptare
            try
            {
                // DES needs an 8-byte key, and ASCII gives one byte per character.
                if (key.Length != 8)
                {
                    throw new Exception("er_Key");
                }
                string Decriptato = "";
                DESCryptoServiceProvider deCrypto = new DESCryptoServiceProvider();
                deCrypto.Key = ASCIIEncoding.ASCII.GetBytes(key);
                // The key bytes are reused as the IV, so both must stay identical for stored keys
                // to decrypt.
                deCrypto.IV = ASCIIEncoding.ASCII.GetBytes(key);

                // The stored value must be Base64; invalid text throws and the method returns
                // null.
                MemoryStream msdDeCrypto = new MemoryStream(Convert.FromBase64String(value));
                CryptoStream csdDeCrypto = new CryptoStream(msdDeCrypto, deCrypto.CreateDecryptor(), CryptoStreamMode.Read);
                StreamReader srsDeCrypto = new StreamReader(csdDeCrypto);
                // Only the first line is read, so the decrypted key must be a single line.
                Decriptato = srsDeCrypto.ReadLine();
                srsDeCrypto.Close();
                csdDeCrypto.Close();
                msdDeCrypto.Close();

                return Decriptato;
            }
            catch (Exception ex)
            {
                // Any failure returns null, which CheckSerialKey reports as "Application not
                // registered".
                return null;
            }
        }
        #endregion cripting
    }
}
