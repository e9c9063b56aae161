/*
 * Drives the EBICS key life cycle through CommaaController and CommeaController. Three keys are
 * generated and come back as certificate ids, and a subscriber row is seeded in EBICSUSERS_DEM.
 * The keys are then assigned to that subscriber and initialised, and its printed letter is checked
 * against the hashes the key vault holds. The steps build on one another: the subscriber exists
 * before its keys change, and the vault links are read only after the letter is made. Unique,
 * Scalar, Ok and Controller come in through the static import.
 */
using System;
using System.Text;
using Xunit;
using static CalneZo.Tests.TransferRulesTests;

namespace CalneZo.Tests
{
    /// <summary>The EBICS key life cycle under Commaa/Commea on the SERVERCOMLib stand-in: keys made from a
    /// template go to the key vault, a subscriber takes only keys the vault holds, and its letter prints them.</summary>
    public class EbicsKeyRulesTests
    {
        /// <summary>
        /// Seeds a subscriber of the entity in state 0 with alias ID1, host HOST1 and partner
        /// PART1. It returns the fresh user id, which the change, initialisation and edition
        /// requests name.
        /// </summary>
        static string Subscriber(string entity)
        {
            string user = Unique("U");
            Scalar("INSERT INTO EBICSUSERS_DEM (VPNAME,ALIAS,USERID,HOSTID,PARTNERID,STATE) VALUES (?,?,?,?,?,0)", entity, "ID1", user, "HOST1", "PART1");
            return user;
        }

        /// <summary>
        /// Generates one key of the given model, valid for two periods, and keeps only the
        /// certificate id the response gives.
        /// </summary>
        static string Key(CommaaController.EbicKeyModel model) => Ok<CommaaController.EbicsKeyCreationResponse>(
            Controller<CommaaController>().ebicsgeneratekey(new CommaaController.EbicsKeyGenerationOptions
                { cn = "Test " + model, o = "Bank", countrycode = "FR", validityperiod = 2, keymodel = model })).certid;

        [Fact]
        public void ASubscriberTakesVaultKeysAndItsLetterPrintsTheirHashes()
        {
            string entity = Unique("ZE"), user = Subscriber(entity);
            string sig = Key(CommaaController.EbicKeyModel.EBICS_FR_SIG), aut = Key(CommaaController.EbicKeyModel.EBICS_FR_AUT),
                enc = Key(CommaaController.EbicKeyModel.EBICS_FR_ENC);
            // A newly generated signature key must already be listed among the X.509 certificates
            // of the signature model.
            Assert.Contains(sig, Ok<CommaaController.EbicsX509CertificatesListResponse>(Controller<CommaaController>().ebicsgetx509list(
                new CommaaController.EbicsX509CertificatesListtandardQuery { keymodel = CommaaController.EbicKeySelectModel.EBICS_FR_SIG })).certid);

            Ok<CommeaController.EbicsChangeKeysComeaResponse>(Controller<CommeaController>().EbicschangeKeys(new CommeaController.EbicsChangeKeysCommeaRequest
                { entitycode = entity, servicecode = "EBICS", clientcode = "CLI", identitycode = "ID1", userid = user,
                  signaturecertificate = sig, authenticationcertificate = aut, ciphercertificate = enc }));
            Ok<CommeaController.EbicsInitialisationKeysComeaResponse>(Controller<CommeaController>().EbicsinitialisationKeys(new CommeaController.EbicsInitialisationKeysCommeaRequest
                { entitycode = entity, servicecode = "EBICS", clientcode = "CLI", identitycode = "ID1", userid = user }));
            // The seeded state 0 must have moved to 3 once the keys were changed and initialised.
            Assert.Equal(3, Convert.ToInt32(Scalar("SELECT STATE FROM EBICSUSERS_DEM WHERE VPNAME=? AND USERID=?", entity, user)));

            var letter = Ok<CommeaController.EbicsEditionKeysComeaResponse>(Controller<CommeaController>().EbicseditionKeys(new CommeaController.EbicsEditionKeysCommeaRequest
                { entitycode = entity, servicecode = "EBICS", clientcode = "CLI", hostid = "HOST1", partnerid = "PART1", userid = user,
                  signaturecertificate = sig, authenticationcertificate = aut, ciphercertificate = enc }));
            // The letter comes back Base64-encoded; reading it as ASCII is enough here because
            // only plain hash text is searched for.
            string pdf = Encoding.ASCII.GetString(Convert.FromBase64String(letter.filedata));
            foreach (var cert in new[] { sig, aut, enc })
            {
                // Each vault link reads PFX:<certid>;hash=<value>. The LIKE pattern picks the link
                // of one certificate, and the text after hash= (its start plus five characters)
                // must appear in the letter.
                string link = (string)Scalar("SELECT LINK FROM KEYVAULT WHERE LINK LIKE ?", "PFX:" + cert + ";hash=%");
                Assert.Contains(link.Substring(link.IndexOf("hash=") + 5), pdf);
            }
        }
    }
}
