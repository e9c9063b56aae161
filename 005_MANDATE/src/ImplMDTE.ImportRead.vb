' Reads one SEPA mandate out of an XML document ("//mandate_list/mandate") into a Hashtable of
' field values keyed by column-like names, plus a parallel Hashtable that gives each key a type
' tag of STRING, INTEGER or DATE. The same routine serves two cases, chosen by whether the value
' table already holds entries: a filled table is refreshed in place, and an empty one is built
' from scratch along with its type tags and a set of status and audit fields. The creditor (ICS)
' values come from the "key" section, or from the "data/ics" section when that node exists. The
' base class supplies SetTagValue, the current user and entity names, and the WriteStackTrace flag
' used when errors are raised.
Imports PAYMENT
Imports COMMONPAY
Imports Sage.Eb.Pdf.Form
Imports System.Web
Imports System.Collections
Imports System.Xml
Imports System.Xml.XPath
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Sage.Eb.Mandate.Sign

Partial Public Class ImplMDTE
    Inherits BASE

#Region "membre(s) privé(s)"
#End Region

#Region "membre public"
#End Region

#Region "méthode(s) d'initialisation"

#End Region

#Region "méthodes publiques"

#End Region

#Region "méthodes privées"
    ''' <summary>
    ''' Fills p_oHashMandatValue from the mandate XML. When the table is empty it also fills
    ''' p_oHashMandatType, and then it hands off to m_SetDefaultValue. The Hashtables are only
    ''' mutated and never reassigned, so callers see the changes through their own references. In
    ''' the empty case, p_oHashMandatType must not already hold any of the keys added here, because
    ''' Hashtable.Add throws ArgumentException on a duplicate key and the whole read then ends in
    ''' the Catch below.
    ''' </summary>
    Private Sub m_GetMandatValue(ByRef p_oHashMandatValue As Hashtable, ByRef p_objXmlDoc As XPath.XPathNavigator, ByRef p_oHashMandatType As Hashtable)

        Try
            ' A non-empty value table is taken as a record that is already loaded. Its existing
            ' keys are overwritten, and the type table is left untouched apart from whatever
            ' m_InitBenefFieldNotUsed does with it.
            If p_oHashMandatValue.Count > 0 Then
                ' These identifiers and fixed values are reset on each refresh, so nothing left
                ' over from an earlier mandate survives. The same keys get the same values in the
                ' empty-table branch.
                p_oHashMandatValue("IDMANDAT") = ""
                p_oHashMandatValue("IDICS") = ""
                p_oHashMandatValue("VALIDTIERS") = ""
                p_oHashMandatValue("TYPE") = "DEBIT"
                p_oHashMandatValue("BENEF_RIB_TYPE") = "IBAN"

                'clé mandat

                MyBase.SetTagValue(p_oHashMandatValue, "KEY/CREAN", "//mandate_list/mandate/key/ics/creditor", p_objXmlDoc, True)
                ' Every SetTagValue call in this branch passes True as its last argument, and
                ' every call in the empty-table branch passes False. The flag follows whether the
                ' keys are expected to exist already. The KEY/ entries hold the creditor identity
                ' as read from the mandate's key section.
                MyBase.SetTagValue(p_oHashMandatValue, "KEY/COUNTRY", "//mandate_list/mandate/key/ics/country", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "KEY/KEYCTRL", "//mandate_list/mandate/key/ics/key", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "KEY/CODE", "//mandate_list/mandate/key/ics/business_code", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "KEY/NNE", "//mandate_list/mandate/key/ics/id_beforemigration", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "KEY/IDCREAN", "//mandate_list/mandate/key/ics/id_ics", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "KEY/USEDEFAULT", "//mandate_list/mandate/key/ics/default_entity_ics", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "KEY/ICSLOGO", "//mandate_list/mandate/key/ics/logo", p_objXmlDoc, True)

                ' KEY/REFERENCE comes from key/rum, while REFERENCE comes from data/rum further
                ' down, so the two can differ when the XML carries different values in the two
                ' sections.
                MyBase.SetTagValue(p_oHashMandatValue, "KEY/REFERENCE", "//mandate_list/mandate/key/rum", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "KEY/TYPEMODIF", "//mandate_list/mandate/key/typemodif", p_objXmlDoc, True)

                'bloc ics
                If p_objXmlDoc.SelectSingleNode("//mandate_list/mandate/data/ics") Is Nothing Then
                    ' With no data/ics node, the plain creditor fields copy the KEY/ values read
                    ' just above. This only works because the KEY/ block is read first.
                    p_oHashMandatValue("CREAN") = p_oHashMandatValue("KEY/CREAN")
                    p_oHashMandatValue("COUNTRY") = p_oHashMandatValue("KEY/COUNTRY")
                    p_oHashMandatValue("KEYCTRL") = p_oHashMandatValue("KEY/KEYCTRL")
                    p_oHashMandatValue("CODE") = p_oHashMandatValue("KEY/CODE")
                    p_oHashMandatValue("NNE") = p_oHashMandatValue("KEY/NNE")
                    p_oHashMandatValue("IDCREAN") = p_oHashMandatValue("KEY/IDCREAN")
                    p_oHashMandatValue("USEDEFAULT") = p_oHashMandatValue("KEY/USEDEFAULT")
                    p_oHashMandatValue("ICSLOGO") = p_oHashMandatValue("KEY/ICSLOGO")
                Else
                    ' When data/ics is present, its children are the only source for the plain
                    ' creditor fields, and the KEY/ values are kept separately.
                    MyBase.SetTagValue(p_oHashMandatValue, "CREAN", "//mandate_list/mandate/data/ics/creditor", p_objXmlDoc, True)
                    MyBase.SetTagValue(p_oHashMandatValue, "COUNTRY", "//mandate_list/mandate/data/ics/country", p_objXmlDoc, True)
                    MyBase.SetTagValue(p_oHashMandatValue, "KEYCTRL", "//mandate_list/mandate/data/ics/key", p_objXmlDoc, True)
                    MyBase.SetTagValue(p_oHashMandatValue, "CODE", "//mandate_list/mandate/data/ics/business_code", p_objXmlDoc, True)
                    MyBase.SetTagValue(p_oHashMandatValue, "NNE", "//mandate_list/mandate/data/ics/id_beforemigration", p_objXmlDoc, True)
                    MyBase.SetTagValue(p_oHashMandatValue, "IDCREAN", "//mandate_list/mandate/data/ics/id_ics", p_objXmlDoc, True)
                    MyBase.SetTagValue(p_oHashMandatValue, "USEDEFAULT", "//mandate_list/mandate/data/ics/default_entity_ics", p_objXmlDoc, True)
                    MyBase.SetTagValue(p_oHashMandatValue, "ICSLOGO", "//mandate_list/mandate/data/ics/logo", p_objXmlDoc, True)

                End If


                'payeur
                MyBase.SetTagValue(p_oHashMandatValue, "BENEF_NAME", "//mandate_list/mandate/data/debtor/code", p_objXmlDoc, True)
                ' Both BENEF_NAME (the line above) and PAYEUR (read later) come from the same
                ' debtor/code node. BENEF_LABEL takes the debtor's name.
                MyBase.SetTagValue(p_oHashMandatValue, "BENEF_LABEL", "//mandate_list/mandate/data/debtor/name", p_objXmlDoc, True)
                ' The XPath picks the first and second address lines by position. XPath converts
                ' the quoted '1' to a number for the comparison, so this is the same as position()
                ' = 1.
                MyBase.SetTagValue(p_oHashMandatValue, "BENEF_ADDRESS1", "//mandate_list/mandate/data/debtor/address/line[position() = '1']", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "BENEF_ADDRESS2", "//mandate_list/mandate/data/debtor/address/line[position() = '2']", p_objXmlDoc, True)
                ' The combined address is the two lines joined directly, with nothing inserted
                ' between them. For example, "1 Main St" and "Floor 2" give "1 Main StFloor 2".
                p_oHashMandatValue("BENEF_ADDRESS") = p_oHashMandatValue("BENEF_ADDRESS1").ToString & p_oHashMandatValue("BENEF_ADDRESS2").ToString
                MyBase.SetTagValue(p_oHashMandatValue, "BENEF_POST_CODE", "//mandate_list/mandate/data/debtor/postalcode", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "BENEF_TOWN", "//mandate_list/mandate/data/debtor/town", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "BENEF_COUNTRY", "//mandate_list/mandate/data/debtor/country", p_objXmlDoc, True)

                'vérification du code pays
                'si BENEF_BANK_COUNTRY existe et vaut 2c on ne fait rien
                'si BENEF_BANK_COUNTRY existe et vaut + de 2c il faut le couper
                'si non renseigné, il faut le deviner à partir de l'IBAN

                MyBase.SetTagValue(p_oHashMandatValue, "BENEF_BANK_COUNTRY", "//mandate_list/mandate/data/debtor/account_IBAN", p_objXmlDoc, True)
                ' BENEF_BANK_COUNTRY is read from the IBAN itself and then cut to its first two
                ' characters. For example, "DE12ABC" gives "DE". A value shorter than two
                ' characters is kept as read.
                If p_oHashMandatValue("BENEF_BANK_COUNTRY").ToString.Length >= 2 Then
                    p_oHashMandatValue("BENEF_BANK_COUNTRY") = p_oHashMandatValue("BENEF_BANK_COUNTRY").ToString.Substring(0, 2)
                End If

                MyBase.SetTagValue(p_oHashMandatValue, "BENEF_BIC_CODE", "//mandate_list/mandate/data/debtor/bank_BIC_code", p_objXmlDoc, True)
                ' IBAN_KEY also starts as the full IBAN and is then reduced to the check digits
                ' below.
                MyBase.SetTagValue(p_oHashMandatValue, "IBAN_KEY", "//mandate_list/mandate/data/debtor/account_IBAN", p_objXmlDoc, True)
                ' Substring(2, 2) keeps the third and fourth characters, so "DE12ABC" gives "12".
                ' With fewer than four characters, the whole IBAN stays in IBAN_KEY.
                If p_oHashMandatValue("IBAN_KEY").ToString.Length >= 4 Then
                    p_oHashMandatValue("IBAN_KEY") = p_oHashMandatValue("IBAN_KEY").ToString.Substring(2, 2)
                End If

                MyBase.SetTagValue(p_oHashMandatValue, "BENEF_RIB", "//mandate_list/mandate/data/debtor/account_IBAN", p_objXmlDoc, True)
                ' BENEF_RIB drops the first four characters (country and check digits), so
                ' "DE12ABC" gives "ABC". The length test needs at least five characters, so an
                ' IBAN of exactly four characters stays whole instead of becoming empty.
                If p_oHashMandatValue("BENEF_RIB").ToString.Length >= 5 Then
                    p_oHashMandatValue("BENEF_RIB") = p_oHashMandatValue("BENEF_RIB").ToString.Substring(4)
                End If

                'champ Benef non utilisés
                m_InitBenefFieldNotUsed(p_oHashMandatValue, p_oHashMandatType, False)
                ' m_InitBenefFieldNotUsed runs just before this line, with False in this branch
                ' and True in the empty-table branch, which matches the same existing-versus-new
                ' split.
                MyBase.SetTagValue(p_oHashMandatValue, "REFERENCE", "//mandate_list/mandate/data/rum", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "REFBEFMIGR", "//mandate_list/mandate/data/refmdt_beforemigration", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "SCHEMASDD", "//mandate_list/mandate/data/scheme", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "PAYE", "//mandate_list/mandate/data/creditor", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "PAYEUR", "//mandate_list/mandate/data/debtor/code", p_objXmlDoc, True)
                ' Dates are copied as they appear in the XML. This method does not parse or
                ' convert them, even though the new-record branch tags them DATE.
                MyBase.SetTagValue(p_oHashMandatValue, "DATE_SIGN", "//mandate_list/mandate/data/caracteristics/signature/date", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "DATE_SIGN_WHERE", "//mandate_list/mandate/data/caracteristics/signature/place", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "RECURRENCE", "//mandate_list/mandate/data/caracteristics/dd_type", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "DATE_MIGR_FLAG", "//mandate_list/mandate/data/caracteristics/mandate_type", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "DATE_MIGR", "//mandate_list/mandate/data/caracteristics/migration_date", p_objXmlDoc, True)


                MyBase.SetTagValue(p_oHashMandatValue, "CNT_NUM_ID", "//mandate_list/mandate/data/contract/contract_id", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "CNT_DESC", "//mandate_list/mandate/data/contract/description", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "CNT_ID_DEB", "//mandate_list/mandate/data/contract/id_debtor", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "CNT_DEB_PAY_FOR_NAME", "//mandate_list/mandate/data/contract/payment_onbehalfof/name", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "CNT_DEB_PAY_FOR_ID", "//mandate_list/mandate/data/contract/payment_onbehalfof/id", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "CNT_CREAN_PAY_FOR_NAME", "//mandate_list/mandate/data/contract/remittance_onbehalfof/name", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "CNT_CREAN_PAY_FOR_ID", "//mandate_list/mandate/data/contract/remittance_onbehalfof/id", p_objXmlDoc, True)

                MyBase.SetTagValue(p_oHashMandatValue, "INFO_CPLT_BACK", "//mandate_list/mandate/data/additional_information/to_be_returned_to", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "INFO_CPLT_OTHER", "//mandate_list/mandate/data/additional_information/other_information", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "INFO_CPLT_LANG", "//mandate_list/mandate/data/additional_information/form_langage", p_objXmlDoc, True)

                ' URLGEN, PAYEUR_EMAIL and PAYEUR_TELEPHONE come from the urlpdf, mailpdf and
                ' telpdf nodes directly under data.
                MyBase.SetTagValue(p_oHashMandatValue, "URLGEN", "//mandate_list/mandate/data/urlpdf", p_objXmlDoc, True)

                ' Mail & tel du créancier
                MyBase.SetTagValue(p_oHashMandatValue, "PAYEUR_EMAIL", "//mandate_list/mandate/data/mailpdf", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "PAYEUR_TELEPHONE", "//mandate_list/mandate/data/telpdf", p_objXmlDoc, True)

            Else

                ' Empty value table: every key is created here. Most of them also get a type tag
                ' in p_oHashMandatType right after they are read, so a key and its tag are added
                ' as a pair.
                MyBase.SetTagValue(p_oHashMandatValue, "KEY/CREAN", "//mandate_list/mandate/key/ics/creditor", p_objXmlDoc, False)
                ' The type tags are plain strings. Hashtable.Add throws if a key is already
                ' present, so a type table reused from an earlier call makes this branch fail at
                ' the first tag.
                p_oHashMandatType.Add("KEY/CREAN", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "KEY/COUNTRY", "//mandate_list/mandate/key/ics/country", p_objXmlDoc, False)
                p_oHashMandatType.Add("KEY/COUNTRY", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "KEY/KEYCTRL", "//mandate_list/mandate/key/ics/key", p_objXmlDoc, False)
                p_oHashMandatType.Add("KEY/KEYCTRL", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "KEY/CODE", "//mandate_list/mandate/key/ics/business_code", p_objXmlDoc, False)
                p_oHashMandatType.Add("KEY/CODE", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "KEY/NNE", "//mandate_list/mandate/key/ics/id_beforemigration", p_objXmlDoc, False)
                p_oHashMandatType.Add("KEY/NNE", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "KEY/IDCREAN", "//mandate_list/mandate/key/ics/id_ics", p_objXmlDoc, False)
                p_oHashMandatType.Add("KEY/IDCREAN", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "KEY/USEDEFAULT", "//mandate_list/mandate/key/ics/default_entity_ics", p_objXmlDoc, False)
                ' USEDEFAULT is the one creditor field tagged INTEGER, both in its KEY/ form here
                ' and in its plain form below.
                p_oHashMandatType.Add("KEY/USEDEFAULT", "INTEGER")

                'logo seul du bloc ics
                MyBase.SetTagValue(p_oHashMandatValue, "KEY/ICSLOGO", "//mandate_list/mandate/key/ics/logo", p_objXmlDoc, False)
                p_oHashMandatType.Add("KEY/ICSLOGO", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "KEY/REFERENCE", "//mandate_list/mandate/key/rum", p_objXmlDoc, False)
                p_oHashMandatType.Add("KEY/REFERENCE", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "KEY/TYPEMODIF", "//mandate_list/mandate/key/typemodif", p_objXmlDoc, False)
                p_oHashMandatType.Add("KEY/TYPEMODIF", "STRING")

                'bloc ics
                If p_objXmlDoc.SelectSingleNode("//mandate_list/mandate/data/ics") Is Nothing Then
                    ' The fallback copy uses Add, not the indexer, because the plain creditor keys
                    ' do not exist yet in this branch.
                    p_oHashMandatValue.Add("CREAN", p_oHashMandatValue("KEY/CREAN"))
                    p_oHashMandatType.Add("CREAN", "STRING")

                    p_oHashMandatValue.Add("COUNTRY", p_oHashMandatValue("KEY/COUNTRY"))
                    p_oHashMandatType.Add("COUNTRY", "STRING")

                    p_oHashMandatValue.Add("KEYCTRL", p_oHashMandatValue("KEY/KEYCTRL"))
                    p_oHashMandatType.Add("KEYCTRL", "STRING")

                    p_oHashMandatValue.Add("CODE", p_oHashMandatValue("KEY/CODE"))
                    p_oHashMandatType.Add("CODE", "STRING")

                    p_oHashMandatValue.Add("NNE", p_oHashMandatValue("KEY/NNE"))
                    p_oHashMandatType.Add("NNE", "STRING")

                    p_oHashMandatValue.Add("IDCREAN", p_oHashMandatValue("KEY/IDCREAN"))
                    p_oHashMandatType.Add("IDCREAN", "STRING")

                    p_oHashMandatValue.Add("USEDEFAULT", p_oHashMandatValue("KEY/USEDEFAULT"))
                    p_oHashMandatType.Add("USEDEFAULT", "INTEGER")

                    p_oHashMandatValue.Add("ICSLOGO", p_oHashMandatValue("KEY/ICSLOGO"))
                    p_oHashMandatType.Add("ICSLOGO", "STRING")
                Else
                    ' The data/ics branch reads each creditor field and tags it with the same type
                    ' as the fallback branch, so the type table has the same shape either way.
                    MyBase.SetTagValue(p_oHashMandatValue, "CREAN", "//mandate_list/mandate/data/ics/creditor", p_objXmlDoc, False)
                    p_oHashMandatType.Add("CREAN", "STRING")

                    MyBase.SetTagValue(p_oHashMandatValue, "COUNTRY", "//mandate_list/mandate/data/ics/country", p_objXmlDoc, False)
                    p_oHashMandatType.Add("COUNTRY", "STRING")

                    MyBase.SetTagValue(p_oHashMandatValue, "KEYCTRL", "//mandate_list/mandate/data/ics/key", p_objXmlDoc, False)
                    p_oHashMandatType.Add("KEYCTRL", "STRING")

                    MyBase.SetTagValue(p_oHashMandatValue, "CODE", "//mandate_list/mandate/data/ics/business_code", p_objXmlDoc, False)
                    p_oHashMandatType.Add("CODE", "STRING")

                    MyBase.SetTagValue(p_oHashMandatValue, "NNE", "//mandate_list/mandate/data/ics/id_beforemigration", p_objXmlDoc, False)
                    p_oHashMandatType.Add("NNE", "STRING")

                    MyBase.SetTagValue(p_oHashMandatValue, "IDCREAN", "//mandate_list/mandate/data/ics/id_ics", p_objXmlDoc, False)
                    p_oHashMandatType.Add("IDCREAN", "STRING")

                    MyBase.SetTagValue(p_oHashMandatValue, "USEDEFAULT", "//mandate_list/mandate/data/ics/default_entity_ics", p_objXmlDoc, False)
                    p_oHashMandatType.Add("USEDEFAULT", "INTEGER")

                    'logo seul du bloc ics
                    MyBase.SetTagValue(p_oHashMandatValue, "ICSLOGO", "//mandate_list/mandate/data/ics/logo", p_objXmlDoc, False)
                    p_oHashMandatType.Add("ICSLOGO", "STRING")
                End If

                'payeur
                MyBase.SetTagValue(p_oHashMandatValue, "BENEF_NAME", "//mandate_list/mandate/data/debtor/code", p_objXmlDoc, False)
                p_oHashMandatType.Add("BENEF_NAME", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "BENEF_LABEL", "//mandate_list/mandate/data/debtor/name", p_objXmlDoc, False)
                p_oHashMandatType.Add("BENEF_LABEL", "STRING")

                ' TYPE is fixed to "DEBIT" rather than read from the XML, which matches the value
                ' set in the refresh branch.
                p_oHashMandatValue.Add("TYPE", "DEBIT")
                p_oHashMandatType.Add("TYPE", "INTEGER")

                ' The two address lines get values but no type tags. Only the combined
                ' BENEF_ADDRESS is tagged, so a consumer that walks the type table sees only the
                ' combined field.
                MyBase.SetTagValue(p_oHashMandatValue, "BENEF_ADDRESS1", "//mandate_list/mandate/data/debtor/address/line[position() = '1']", p_objXmlDoc, False)

                MyBase.SetTagValue(p_oHashMandatValue, "BENEF_ADDRESS2", "//mandate_list/mandate/data/debtor/address/line[position() = '2']", p_objXmlDoc, False)

                ' This concatenation uses the same rule as the refresh branch: line one followed
                ' directly by line two.
                p_oHashMandatValue.Add("BENEF_ADDRESS", p_oHashMandatValue("BENEF_ADDRESS1").ToString & p_oHashMandatValue("BENEF_ADDRESS2").ToString)

                p_oHashMandatType.Add("BENEF_ADDRESS", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "BENEF_POST_CODE", "//mandate_list/mandate/data/debtor/postalcode", p_objXmlDoc, False)
                p_oHashMandatType.Add("BENEF_POST_CODE", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "BENEF_TOWN", "//mandate_list/mandate/data/debtor/town", p_objXmlDoc, False)
                p_oHashMandatType.Add("BENEF_TOWN", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "BENEF_COUNTRY", "//mandate_list/mandate/data/debtor/country", p_objXmlDoc, False)
                p_oHashMandatType.Add("BENEF_COUNTRY", "STRING")

                'vérification du code pays
                'si BENEF_BANK_COUNTRY existe et vaut 2c on ne fait rien
                'si BENEF_BANK_COUNTRY existe et vaut + de 2c il faut le couper
                'si non renseigné, il faut le deviner à partir de l'IBAN

                MyBase.SetTagValue(p_oHashMandatValue, "BENEF_BANK_COUNTRY", "//mandate_list/mandate/data/debtor/account_IBAN", p_objXmlDoc, False)
                ' The tag is added before the trim below, which only replaces the value, so the
                ' key set is the same whatever the IBAN length.
                p_oHashMandatType.Add("BENEF_BANK_COUNTRY", "STRING")

                If p_oHashMandatValue("BENEF_BANK_COUNTRY").ToString.Length >= 2 Then
                    p_oHashMandatValue("BENEF_BANK_COUNTRY") = p_oHashMandatValue("BENEF_BANK_COUNTRY").ToString.Substring(0, 2)
                End If

                MyBase.SetTagValue(p_oHashMandatValue, "BENEF_BIC_CODE", "//mandate_list/mandate/data/debtor/bank_BIC_code", p_objXmlDoc, False)
                p_oHashMandatType.Add("BENEF_BIC_CODE", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "IBAN_KEY", "//mandate_list/mandate/data/debtor/account_IBAN", p_objXmlDoc, False)
                ' The check-digit extraction works as in the refresh branch. In this branch
                ' IBAN_KEY gets no type tag.
                If p_oHashMandatValue("IBAN_KEY").ToString.Length >= 4 Then
                    p_oHashMandatValue("IBAN_KEY") = p_oHashMandatValue("IBAN_KEY").ToString.Substring(2, 2)
                End If

                ' BENEF_RIB_TYPE is fixed to "IBAN", matching the refresh branch, because the
                ' account number below is always taken from the IBAN node.
                p_oHashMandatValue.Add("BENEF_RIB_TYPE", "IBAN")
                p_oHashMandatType.Add("BENEF_RIB_TYPE", "INTEGER")

                MyBase.SetTagValue(p_oHashMandatValue, "BENEF_RIB", "//mandate_list/mandate/data/debtor/account_IBAN", p_objXmlDoc, False)
                p_oHashMandatType.Add("BENEF_RIB", "STRING")
                If p_oHashMandatValue("BENEF_RIB").ToString.Length >= 5 Then
                    p_oHashMandatValue("BENEF_RIB") = p_oHashMandatValue("BENEF_RIB").ToString.Substring(4)
                End If

                ' These status fields exist only on new records. The user names come from the
                ' instance's User_Name and FullUser_Name, and VALIDTIERS and STATUS_ACTION start
                ' empty.
                p_oHashMandatValue.Add("VALIDTIERS", "")
                p_oHashMandatType.Add("VALIDTIERS", "INTEGER")
                p_oHashMandatValue.Add("STATUS_VUNAME", User_Name)
                p_oHashMandatType.Add("STATUS_VUNAME", "STRING")
                p_oHashMandatValue.Add("STATUS_FULLVUNAME", FullUser_Name)
                p_oHashMandatType.Add("STATUS_FULLVUNAME", "STRING")
                p_oHashMandatValue.Add("STATUS_ACTION", "")
                p_oHashMandatType.Add("STATUS_ACTION", "INTEGER")

                'champ Benef non utilisés
                m_InitBenefFieldNotUsed(p_oHashMandatValue, p_oHashMandatType, True)

                ' At this point m_InitBenefFieldNotUsed has run with True, in the same position as
                ' in the refresh branch, before the mandate's reference fields are read.
                MyBase.SetTagValue(p_oHashMandatValue, "REFERENCE", "//mandate_list/mandate/data/rum", p_objXmlDoc, False)
                p_oHashMandatType.Add("REFERENCE", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "REFBEFMIGR", "//mandate_list/mandate/data/refmdt_beforemigration", p_objXmlDoc, False)
                p_oHashMandatType.Add("REFBEFMIGR", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "SCHEMASDD", "//mandate_list/mandate/data/scheme", p_objXmlDoc, False)
                ' SCHEMASDD, RECURRENCE, DATE_MIGR_FLAG and INFO_CPLT_LANG are tagged INTEGER,
                ' while their values are whatever text SetTagValue placed in the table.
                p_oHashMandatType.Add("SCHEMASDD", "INTEGER")

                ' IDICS and IDMANDAT start empty on new records and are cleared again on refresh.
                ' Nothing in this method assigns them a real identifier.
                p_oHashMandatValue.Add("IDICS", "")
                p_oHashMandatType.Add("IDICS", "INTEGER")

                MyBase.SetTagValue(p_oHashMandatValue, "PAYE", "//mandate_list/mandate/data/creditor", p_objXmlDoc, False)
                p_oHashMandatType.Add("PAYE", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "PAYEUR", "//mandate_list/mandate/data/debtor/code", p_objXmlDoc, False)
                p_oHashMandatType.Add("PAYEUR", "STRING")


                MyBase.SetTagValue(p_oHashMandatValue, "DATE_SIGN", "//mandate_list/mandate/data/caracteristics/signature/date", p_objXmlDoc, False)
                p_oHashMandatType.Add("DATE_SIGN", "DATE")

                MyBase.SetTagValue(p_oHashMandatValue, "DATE_SIGN_WHERE", "//mandate_list/mandate/data/caracteristics/signature/place", p_objXmlDoc, False)
                p_oHashMandatType.Add("DATE_SIGN_WHERE", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "RECURRENCE", "//mandate_list/mandate/data/caracteristics/dd_type", p_objXmlDoc, False)
                p_oHashMandatType.Add("RECURRENCE", "INTEGER")

                MyBase.SetTagValue(p_oHashMandatValue, "DATE_MIGR_FLAG", "//mandate_list/mandate/data/caracteristics/mandate_type", p_objXmlDoc, False)
                p_oHashMandatType.Add("DATE_MIGR_FLAG", "INTEGER")

                MyBase.SetTagValue(p_oHashMandatValue, "DATE_MIGR", "//mandate_list/mandate/data/caracteristics/migration_date", p_objXmlDoc, False)
                p_oHashMandatType.Add("DATE_MIGR", "DATE")

                MyBase.SetTagValue(p_oHashMandatValue, "CNT_NUM_ID", "//mandate_list/mandate/data/contract/contract_id", p_objXmlDoc, False)
                p_oHashMandatType.Add("CNT_NUM_ID", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "CNT_DESC", "//mandate_list/mandate/data/contract/description", p_objXmlDoc, False)
                p_oHashMandatType.Add("CNT_DESC", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "CNT_ID_DEB", "//mandate_list/mandate/data/contract/id_debtor", p_objXmlDoc, False)
                p_oHashMandatType.Add("CNT_ID_DEB", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "CNT_DEB_PAY_FOR_NAME", "//mandate_list/mandate/data/contract/payment_onbehalfof/name", p_objXmlDoc, False)
                p_oHashMandatType.Add("CNT_DEB_PAY_FOR_NAME", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "CNT_DEB_PAY_FOR_ID", "//mandate_list/mandate/data/contract/payment_onbehalfof/id", p_objXmlDoc, False)
                p_oHashMandatType.Add("CNT_DEB_PAY_FOR_ID", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "CNT_CREAN_PAY_FOR_NAME", "//mandate_list/mandate/data/contract/remittance_onbehalfof/name", p_objXmlDoc, False)
                p_oHashMandatType.Add("CNT_CREAN_PAY_FOR_NAME", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "CNT_CREAN_PAY_FOR_ID", "//mandate_list/mandate/data/contract/remittance_onbehalfof/id", p_objXmlDoc, False)
                p_oHashMandatType.Add("CNT_CREAN_PAY_FOR_ID", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "INFO_CPLT_BACK", "//mandate_list/mandate/data/additional_information/to_be_returned_to", p_objXmlDoc, False)
                p_oHashMandatType.Add("INFO_CPLT_BACK", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "INFO_CPLT_OTHER", "//mandate_list/mandate/data/additional_information/other_information", p_objXmlDoc, False)
                p_oHashMandatType.Add("INFO_CPLT_OTHER", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "INFO_CPLT_LANG", "//mandate_list/mandate/data/additional_information/form_langage", p_objXmlDoc, False)
                p_oHashMandatType.Add("INFO_CPLT_LANG", "INTEGER")

                MyBase.SetTagValue(p_oHashMandatValue, "URLGEN", "//mandate_list/mandate/data/urlpdf", p_objXmlDoc, False)
                p_oHashMandatType.Add("URLGEN", "STRING")

                ' Mail & tel du créancier
                MyBase.SetTagValue(p_oHashMandatValue, "PAYEUR_EMAIL", "//mandate_list/mandate/data/mailpdf", p_objXmlDoc, False)
                p_oHashMandatType.Add("PAYEUR_EMAIL", "STRING")

                MyBase.SetTagValue(p_oHashMandatValue, "PAYEUR_TELEPHONE", "//mandate_list/mandate/data/telpdf", p_objXmlDoc, False)
                p_oHashMandatType.Add("PAYEUR_TELEPHONE", "STRING")

                ' From here down come fields that never come from the XML: record identity,
                ' source, status and audit data. The refresh branch leaves these values as they
                ' are.
                p_oHashMandatValue.Add("IDMANDAT", "")
                p_oHashMandatType.Add("IDMANDAT", "INTEGER")
                p_oHashMandatValue.Add("SOURCE", "1") '<pour saisie le source est a 1 car le Mandat vient du serveur 0 pour les mandats créés offline depuis la clé>
                p_oHashMandatType.Add("SOURCE", "INTEGER")
                p_oHashMandatValue.Add("STATUS", "")
                p_oHashMandatType.Add("STATUS", "INTEGER")
                p_oHashMandatValue.Add("VUNAME_LAST_ACTION", Me.User_Name)
                p_oHashMandatType.Add("VUNAME_LAST_ACTION", "STRING")
                p_oHashMandatValue.Add("FULLVUNAME_LAST_ACTION", Me.FullUser_Name)
                p_oHashMandatType.Add("FULLVUNAME_LAST_ACTION", "STRING")
                ' MOTIF_LAST_MODIF gets the fixed marker text "$SYSTEM_UPDATE$" instead of a
                ' reason entered by a user.
                p_oHashMandatValue.Add("MOTIF_LAST_MODIF", "$SYSTEM_UPDATE$")
                p_oHashMandatType.Add("MOTIF_LAST_MODIF", "STRING")
                ' The creation time is the literal ODBC escape text "{fn now()}" tagged DATE, not
                ' a DateTime value computed here. The creator name fields just below start empty.
                p_oHashMandatValue.Add("DATE_TIME_CREA", "{fn now()}")
                p_oHashMandatType.Add("DATE_TIME_CREA", "DATE")
                p_oHashMandatValue.Add("VUNAME_CREA", "")
                p_oHashMandatType.Add("VUNAME_CREA", "STRING")
                p_oHashMandatValue.Add("FULLVUNAME_CREA", "")
                p_oHashMandatType.Add("FULLVUNAME_CREA", "STRING")
                ' VPNAME ties the new record to the current Entity_Name, and RANDOM starts at "0".
                p_oHashMandatValue.Add("VPNAME", Me.Entity_Name)
                p_oHashMandatType.Add("VPNAME", "STRING")
                p_oHashMandatValue.Add("RANDOM", "0")
                p_oHashMandatType.Add("RANDOM", "INTEGER")
            End If


            'On a des valeurs par defaut à mettre ds le bloc creancier
            'si elles viennent pas du XML
            m_SetDefaultValue(p_oHashMandatValue, p_objXmlDoc)

        Catch ex As Exception
            ' Every failure is reported with the prefix [61012]. The first time WriteStackTrace is
            ' False, the stack trace goes in too, wrapped in "<!--" and "-->". The flag is then
            ' set, and nothing in this method clears it, so later failures carry only the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                ' WriteStackTrace is set before the raise so that the trace is added at most once,
                ' even if the exception raised here goes back through this class again.
                RaiseComException("[61012]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                ' Once the flag is set, only the coded message is passed on, which keeps repeated
                ' errors short.
                RaiseComException("[61012]" & ex.Message)
            End If
        End Try
    End Sub
#End Region

End Class
