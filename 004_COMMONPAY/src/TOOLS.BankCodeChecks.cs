/*
 * Provides bank and code checks for the payment tooling. A BIC is found from an IBAN through two
 * SQL queries run on an ADODB command, which is either supplied by the caller or opened from a DSN
 * and released again. The first query reads where the national identifier sits in that country's
 * IBAN, and the second uses that slice to find the bank row. The currency, country and IBAN checks
 * hand off to SERVEROBRLib COM objects, and the invoice type check compares against a fixed list.
 * Only the country check keeps state, in the m_objCountry field, and no method depends on another
 * having been called first.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using ADODB;

namespace COMMONPAY
{
    public partial class TOOLS
    {
        /// <summary>
        /// Returns the trimmed BIC, or an empty string when either input is null or empty, when the
        /// country has no structure row, when its position or length is null or empty, or when no
        /// bank row matches. When p_oCmd is null the method opens its own connection and releases
        /// it before returning. A supplied command is reused and its connection is never closed
        /// here.
        /// </summary>
        public string DeduireBic(string p_strDsn, string p_strCountryCode, string p_strCpteIban, [Optional, DefaultParameterValue(null)] ref ADODB.Command p_oCmd)
        {
            //---------------------------------------------------------------------------
            // Fonction :		DeduireBic
            // Objet :			Calcul du bic a partir d'un compte IBAN
            // Paramétres :	p_strDsn
            // Paramétres :	p_strCountryCode
            // Paramétres :	p_strCpteIban
            //                  p_oCmd	[optionnel - ouverture connexion si non fourni]
            // Valeur renvoyée :		BIC déduit du compte IBAN
            //
            //---------------------------------------------------------------------------
            string l_strBic = "";
            // Created on every call, but only opened and closed when l_blnCreateCmd is set,
            // meaning this call owns the command.
            Connection l_oConn = new Connection();
            Recordset l_oReqWrk;
            // One buffer builds both queries, so it has to be emptied between them.
            StringBuilder l_oStr = new StringBuilder("", 256);
            string l_strValBic;
            int l_intIndex;
            int l_intLgNID;
            bool l_blnCreateCmd;

            // Records whether this call created the command and connection, so each exit path
            // knows whether to close and drop them.
            l_blnCreateCmd = false;
            // With either input empty the whole lookup is skipped, and the method falls through to
            // return the trim of an empty string.
            if (!string.IsNullOrEmpty(p_strCountryCode) & !string.IsNullOrEmpty(p_strCpteIban))
            {
                if (p_oCmd == null)
                {
                    l_blnCreateCmd = true;

                    //Création de l'objet ADODB.Command
                    //Creates an instance of the Command class
                    p_oCmd = new ADODB.Command();

                    //Ouverture connexion
                    l_oConn.CursorLocation = ADODB.CursorLocationEnum.adUseClient;
                    // A client-side cursor is set before Open. After opening, if the provider's
                    // DBMS Name starts with "M", isolation is lowered to read uncommitted, so the
                    // lookups can see rows that other transactions have not yet committed.
                    l_oConn.Open(p_strDsn, "", "", -1);

                    //Positionnement de la connexion sur l'objet p_oCmd
                    if (string.Compare(l_oConn.Properties["DBMS Name"].Value.ToString().Substring(0, 1), "M") == 0)
                    {
                        //MS SQLSERVER 2008
                        //adXactReadUncommitted isolation permits reading values that are modified in an incomplete transaction by other transactions.
                        l_oConn.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted;
                    }
                    // Binds the new command to the connection opened above, so both queries below
                    // run on it.
                    p_oCmd.ActiveConnection = l_oConn;
                }
                //----------- Test si Bic n'existe pas-------------------//
                l_oStr.Append("SELECT BANK_IDENTIFIER_POSITION,IBAN_NATIONAL_ID_LENGTH FROM IBANSTRUCTINFO WHERE IBAN_COUNTRY_CODE = '");
                // Single quotes in the country code are doubled so the value stays inside the SQL
                // string literal; the IBAN slice below is handled the same way.
                l_oStr.Append(p_strCountryCode.Replace("'", "''"));
                l_oStr.Append("'");
                p_oCmd.CommandText = l_oStr.ToString();
                // Empties the buffer so the BIC query is not appended to the first query's text.
                l_oStr.Remove(0, l_oStr.Length);
                object recordsAffected = Type.Missing;
                object parameters = Type.Missing;
                // Both arguments are Type.Missing because the query text has no parameters and the
                // affected-row count is not used.
                l_oReqWrk = p_oCmd.Execute(out recordsAffected, ref parameters, (int)CommandTypeEnum.adCmdUnspecified);
                // Only the first IBANSTRUCTINFO row is read. If there is none, no BIC query runs
                // and the result stays empty.
                if (!l_oReqWrk.EOF)
                {
                    if (l_oReqWrk.Fields["BANK_IDENTIFIER_POSITION"].Value != System.DBNull.Value && !string.IsNullOrEmpty(l_oReqWrk.Fields["BANK_IDENTIFIER_POSITION"].Value.ToString()))
                    {
                        // BANK_IDENTIFIER_POSITION is a 1-based start index into the IBAN string;
                        // the Substring call below converts it.
                        l_intIndex = Conversions.ToInteger(l_oReqWrk.Fields["BANK_IDENTIFIER_POSITION"].Value);
                    }
                    else
                    {
                        // Early exit: closes the recordset and, only if this call opened the
                        // connection, closes that too before returning an empty BIC.
                        l_oReqWrk.Close();
                        l_oReqWrk = null;
                        if (l_blnCreateCmd)
                        {
                            p_oCmd = null;
                            l_oConn.Close();
                            l_oConn = null;
                        }
                        l_strValBic = "";
                        return l_strValBic;
                    }
                    if (l_oReqWrk.Fields["IBAN_NATIONAL_ID_LENGTH"].Value != System.DBNull.Value && !string.IsNullOrEmpty(l_oReqWrk.Fields["IBAN_NATIONAL_ID_LENGTH"].Value.ToString()))
                    {
                        // IBAN_NATIONAL_ID_LENGTH gives how many characters to take from the IBAN,
                        // starting at the position above.
                        l_intLgNID = Conversions.ToInteger(l_oReqWrk.Fields["IBAN_NATIONAL_ID_LENGTH"].Value);
                    }
                    else
                    {
                        l_oReqWrk.Close();
                        l_oReqWrk = null;
                        if (l_blnCreateCmd)
                        {
                            p_oCmd = null;
                            l_oConn.Close();
                            l_oConn = null;
                        }
                        l_strValBic = "";
                        return l_strValBic;
                    }
                    // The first recordset is closed before the same command is executed again with
                    // new text.
                    l_oReqWrk.Close();
                    l_oReqWrk = null;

                    l_oStr.Append("SELECT IBAN_BIC_CODE,IBAN_BRANCH_CODE FROM BIC WHERE IBAN_COUNTRY_CODE = '");
                    l_oStr.Append(p_strCountryCode.Replace("'", "''"));
                    l_oStr.Append("' AND UNIQUE_IBAN_NATIONAL_ID = '");
                    // Turns the 1-based position into a 0-based start. For example, position 5
                    // with length 10 takes the 5th to 14th characters of the IBAN. If the IBAN is
                    // shorter than position plus length minus one, Substring throws
                    // ArgumentOutOfRangeException.
                    l_oStr.Append(p_strCpteIban.Substring(l_intIndex - 1, l_intLgNID).Replace("'", "''"));
                    l_oStr.Append("'");
                    p_oCmd.CommandText = l_oStr.ToString();

                    object bicRecordsAffected = Type.Missing;
                    object bicParameters = Type.Missing;
                    l_oReqWrk = p_oCmd.Execute(out bicRecordsAffected, ref bicParameters, (int)CommandTypeEnum.adCmdUnspecified);
                    if (!l_oReqWrk.EOF)
                    {
                        l_strBic = l_oReqWrk.Fields["IBAN_BIC_CODE"].Value.ToString();
                        // Binary, case-sensitive comparison. A branch code of exactly "XXX" is
                        // dropped, and any other value is appended, so an 8-character bank code
                        // with branch "ABC" gives 11 characters.
                        if (Operators.CompareString(l_oReqWrk.Fields["IBAN_BRANCH_CODE"].Value.ToString(), "XXX", false) != 0)
                        {
                            l_strBic = l_strBic + l_oReqWrk.Fields["IBAN_BRANCH_CODE"].Value.ToString();
                        }
                    }
                    // Only the first matching BIC row is used, even if several rows share the
                    // national identifier.
                    l_oReqWrk.Close();
                    l_oReqWrk = null;
                }
                else
                {
                    l_oReqWrk = null;
                }
                //-----------------------------------------------------------------------//
                if (l_blnCreateCmd)
                {
                    // Closes only a connection this call opened; a caller's command keeps its
                    // connection open for further use.
                    l_oConn.Close();
                }
            }

            if (l_blnCreateCmd)
            {
                // Resets the ref parameter, so a caller that passed null still holds null
                // afterwards rather than the internal command.
                p_oCmd = null;
                l_oConn = null;
                l_oStr = null;
            }
            // Trim removes surrounding whitespace from the code built above; on every path that
            // found nothing this yields an empty string.
            l_strValBic = l_strBic.Trim();

            return l_strValBic;
        }
        /// <summary>
        /// Creates a new SERVEROBRLib.currencyClass on each call and passes the code with the
        /// thread locale, cast to uint. The COM result is turned into a bool with
        /// Conversions.ToBoolean.
        /// </summary>
        public bool IsCurrencyCode(string p_strCurrencyCode)
        {
            //---------------------------------------------------------------------------
            // Fonction :		IsCurrencyCode
            // Objet :			fonction renvoyant True si le code passé en paramètre
            //                  correspond à un code ISO 4217
            // Paramétres :	p_strCurrencyCode
            // Valeur renvoyée :		True si code ISO OK
            //                          ou false sinon
            //---------------------------------------------------------------------------
            bool l_IsCurrencyCode = false;
            SERVEROBRLib.currencyClass l_objCurrency;

            l_objCurrency = new SERVEROBRLib.currencyClass();
            int intThreadLocale;
            intThreadLocale = GetThreadLocale();

            l_IsCurrencyCode = Conversions.ToBoolean(l_objCurrency.ExistIsoCode(p_strCurrencyCode, (uint)intThreadLocale));
            return l_IsCurrencyCode;
        }
        /// <summary>
        /// Works like IsCurrencyCode, but the COM object is kept in m_objCountry. It is created on
        /// first use and reused by later calls on the same TOOLS instance.
        /// </summary>
        public bool IsCountryCode(string p_strCountry)
        {
            //---------------------------------------------------------------------------
            // Fonction :		IsCountryCode
            // Objet :			Vérifie si un code de pays existe aux normes ISO ...
            // Paramétres :	p_strCountry
            // Valeur renvoyée :		True si le code existe
            //---------------------------------------------------------------------------
            if (m_objCountry == null)
            {
                m_objCountry = new SERVEROBRLib.Country();
            }

            int intThreadLocale;
            intThreadLocale = GetThreadLocale();
            return Conversions.ToBoolean(m_objCountry.ExistIsoCode(p_strCountry, (uint)intThreadLocale));
        }

        /// <summary>
        /// The nine codes listed first are validated with "FR" passed as the country. Any other
        /// value, null included, is passed through unchanged, and the BIC and key are forwarded as
        /// given.
        /// </summary>
        public bool IsValidIBANAccount(string p_strAccount, string p_strCountry, string p_strBIC, string p_strKey)
        {
            //---------------------------------------------------------------------------
            // Fonction :		IsValidIBANAccount
            // Objet :			Vérifie la validité d'un compte IBAN, 
            //					suivant les clés contrôles par pays définies par le SWIFT
            // Paramètres :	p_strAccount	:	Compte BBAN
            //					p_strCountry	:	Code pays du compte
            //					p_strBIC		:	BIC de la banque
            //					p_strKey		:	Clé de contrôle fournies par le SWIFT
            // Valeur renvoyée :		Vrai si le compte est valide
            //---------------------------------------------------------------------------
            var objClass = new SERVEROBRLib.Account();
            bool blnReturn = default;
            switch (p_strCountry)
            {
                case "GF":
                case "GP":
                case "MQ":
                case "RE":
                case "YT":
                case "PM":
                case "NC":
                case "WF":
                case "PF":
                    {
                        blnReturn = Conversions.ToBoolean(objClass.IsValidIBANAccount(p_strAccount, "FR", p_strBIC, p_strKey));
                        break;
                    }

                default:
                    {
                        blnReturn = Conversions.ToBoolean(objClass.IsValidIBANAccount(p_strAccount, p_strCountry, p_strBIC, p_strKey));
                        break;
                    }
            }
            objClass = null;

            return blnReturn;
        }

        /// <summary>
        /// Uses the same country mapping as IsValidIBANAccount, so key computation and validation
        /// apply the same country rules to the nine listed codes. The COM result is converted with
        /// Conversions.ToString.
        /// </summary>
        public string GetIBANKeyAccount(string p_strAccount, string p_strCountry, string p_strBIC)
        {
            var objClass = new SERVEROBRLib.Account();
            string strReturn = default;
            switch (p_strCountry)
            {
                case "GF":
                case "GP":
                case "MQ":
                case "RE":
                case "YT":
                case "PM":
                case "NC":
                case "WF":
                case "PF":
                    {
                        strReturn = Conversions.ToString(objClass.GetIBANKeyAccount(p_strAccount, "FR", p_strBIC));
                        break;
                    }

                default:
                    {
                        strReturn = Conversions.ToString(objClass.GetIBANKeyAccount(p_strAccount, p_strCountry, p_strBIC));
                        break;
                    }
            }
            objClass = null;

            return strReturn;
        }

        /// <summary>
        /// Exact string match against a fixed list. Padded or zero-prefixed input such as " 380" or
        /// "0380" returns false, and null matches no case, so it falls to default and returns
        /// false.
        /// </summary>
        public bool IsInvoiceType(string p_strInvoiceType)
        {
            //-----------------------------------------------------------------
            // Fonction :		IsInvoiceType
            // Objet :			Fonction renvoyant True si le code type de
            //                  facture passé en paramètre est OK
            // 03/07/2014 Migration v4 ==> ajout nouveau code 447
            // 11/07/2016 Ajout nouveau code 575
            // 02/04/2018 Ajout nouveau code 623
            // 15/06/2018 Ajout nouveau code 395
            // 06/12/2018 Ajout nouveau code 780
            // 06/12/2018 Ajout nouveau code 870
            // Paramètres :	p_strInvoiceType
            // Valeur renvoyée :		True si code OK ou false sinon
            //-----------------------------------------------------------------
            bool l_IsInvoiceType;

            // This initial value never reaches the return, because both switch branches assign the
            // variable.
            l_IsInvoiceType = true;
            switch (p_strInvoiceType)
            {
                case "9":
                case "105":
                case "220":
                case "221":
                case "222":
                case "223":
                case "224":
                case "225":
                case "226":
                case "227":
                case "228":
                case "229":
                case "230":
                case "231":
                case "232":
                case "233":
                case "270":
                case "310":
                case "315":
                case "320":
                case "325":
                case "326":
                case "350":
                case "351":
                case "380":
                case "381":
                case "382":
                case "383":
                case "384":
                case "385":
                case "386":
                case "387":
                case "388":
                case "389":
                case "390":
                case "393":
                case "394":
                case "395":
                case "447":
                case "575":
                case "623":
                case "780":
                case "870":
                    {
                        l_IsInvoiceType = true;
                        break;
                    }

                default:
                    {
                        l_IsInvoiceType = false;
                        break;
                    }
            }
            return l_IsInvoiceType;
        }
    }
}
