/*
 * Holds the settings for a personal signature request sent through a PSM connector, and either
 * starts a signing operation or fetches its finished result. Send builds a client and a request
 * from the properties, begins the operation, stores the returned token and operation ids, and
 * returns the current status as an integer. GetResult takes an operation id, reads its status, and
 * saves the signed document to a file only once the operation has ended. Every call builds a new
 * client, so the certificate paths, passwords, connector URL and workspace must be set before
 * either method runs. SDK errors are rethrown as ApplicationException carrying realm, code, class
 * and message.
 */
using PSMClient;
using PSMClient.Interfaces;
using PSMClient.Messages;
using PSMClient.MethodExtensions;
using System;
using System.IO;
using System.Security.Cryptography.X509Certificates;

namespace Sage.Eb.Mandate.Sign
{
    public class OpenTrust
    {
        /// <summary>
        /// Chemin de la clé d'authentification (Authentification SSL)
        /// </summary>
        public string P12_AUTHENT_PATH { get; set; }

        /// <summary>
        /// Mot de passe de la clé d'authentification
        /// </summary>
        public string P12_AUTHENT_PWD { get; set; }

        /// <summary>
        /// Chemin de la clé de signature
        /// </summary>
        public string P12_SIGN_PATH { get; set; }

        /// <summary>
        /// Mot de passe de la clé de signature
        /// </summary>
        public string P12_SIGN_PWD { get; set; }

        /// <summary>
        /// Url de la plateforme de signature personnelle
        /// </summary>
        public string APPROVAL_URL_ROOT { get; set; }

        /// <summary>
        /// Url du connecteur métier assurant l'interface avec la plateforme de signature
        /// </summary>
        public string PSM_CONNECTOR_URL { get; set; }

        /// <summary>
        /// Nom de l'espace de travail
        /// </summary>
        public string WORKSPACE { get; set; }

        /// <summary>
        /// AppId
        /// </summary>
        public string APPID { get; set; }
        /// <summary>
        /// ServId
        /// </summary>
        public string SERVID { get; set; }
        /// <summary>
        /// SpareId
        /// </summary>
        public string SPAREID { get; set; }

        /// <summary>
        /// Only m_GenerateRequest reads these two; they set the phone number and message for the
        /// SMS one-time code that authenticates the signer.
        /// </summary>
        public string OTP_SMS_PHONE { get; set; }
        public string OTP_SMS_TEXT { get; set; }

        /// <summary>
        /// Used as the PDF document's file name in the request, while SIGN_FILE_PATH below is the
        /// file whose content is actually sent.
        /// </summary>
        public string SIGN_FILE_NAME { get; set; }

        public string SIGN_FILE_PATH { get; set; }

        public string SIGN_FILE_DESC { get; set; }

        /// <summary>
        /// Send writes both after the operation begins; GetResult does not read them, so the caller
        /// must pass SESSION_OPERATIONID in itself.
        /// </summary>
        public string SESSION_TOKENID { get; set; }
        public string SESSION_OPERATIONID { get; set; }

        public string RETURN_URL { get; set; }



        /// <summary>
        /// RA_NAME, USER_EMAIL and USER_NAME are copied unchanged into the request, and
        /// USER_LOCALISATION becomes the signature's location property.
        /// </summary>
        public string RA_NAME { get; set; }

        public string USER_EMAIL { get; set; }

        public string USER_NAME { get; set; }

        public string USER_LOCALISATION { get; set; }

        /// <summary>
        /// These four values form the visible signature rectangle on page 1: origin (SIGN_X,
        /// SIGN_Y) and size SIGN_W by SIGN_H, in whatever units the SDK applies.
        /// </summary>
        public int SIGN_X { get; set; }
        public int SIGN_Y { get; set; }
        public int SIGN_W { get; set; }
        public int SIGN_H { get; set; }



        /// <summary>
        /// The returned integer is the OperationStatus enum value cast to int, so its meaning
        /// follows that enum's declared values.
        /// </summary>
        public int Send()
        {

            try
            {
                PsmMixedClient sdkClient = m_GetPsmMixedClient();

                PersonalSignatureRequest request = m_GenerateRequest();
                // The request is built before this call, so every request property has to be set
                // before Send is called.
                PersonalSignatureSession session = sdkClient.beginSignatureOperation(request);

                // These ids are kept on the instance so the caller can later pass
                // SESSION_OPERATIONID to GetResult.
                SESSION_TOKENID = session.tokenId;
                SESSION_OPERATIONID = session.operationId;

                // The status is read straight after starting, so it reflects the operation's
                // initial state, not a finished signature.
                SignatureOperationInfo info = sdkClient.getSignatureOperationInfo(SESSION_OPERATIONID);

                return (int)info.status;
            }
            catch (PersonalSignatureException e)
            {
                // SDK failures are flattened into one message string, so the caller only sees text
                // and not the structured details.
                ExceptionDetails details = e.details;
                throw new ApplicationException("PS Exception : " +
                                                  "// Realm = " + details.errorRealm +
                                                  " // Code = " + details.errorCode +
                                                  " // Exception = " + details.exceptionClassName +
                                                  " // Message = " + details.errorMessage) { };
            }
            catch (Exception e)
            {
                throw e;
            }

        }

        /// <summary>
        /// Because p_strStatus is passed by ref, the caller sees the status assigned below even if
        /// an exception is thrown later in the method.
        /// </summary>
        public void GetResult(string p_strPdfFile, string p_strOpeId, ref string p_strStatus, ref string p_strDateSign)
        {
            try
            {
                PsmMixedClient sdkClient = m_GetPsmMixedClient();

                SignatureOperationInfo info = sdkClient.getSignatureOperationInfo(p_strOpeId);

                p_strStatus = info.status.ToString();

                // Only the two terminal statuses lead to fetching a result; for any other status
                // the method returns with just the status set and no file written.
                if (info.status == OperationStatus.COMPLETED || info.status == OperationStatus.ABORTED)
                {
                    PersonalSignatureResult result = sdkClient.getSignatureOperationResult(p_strOpeId);

                    ExceptionResult exception = result.exception;

                    // An operation that ended with an error carries an exception result; throwing
                    // here happens before File.Create, so no output file is created.
                    if (exception != null)
                    {
                        ExceptionDetails details = exception.exception;
                        throw new ApplicationException("Error realm = " + details.errorRealm + " // Error code = " + details.errorCode +
                        " // Error Class = " + details.exceptionClassName + " // Operation was not successful, reason: " + exception.exception.errorMessage) { };
                    }

                    // The signed content is read from the result's main document, which is the PDF
                    // supplied as mainSigningConfiguration in the request.
                    Stream stream = result.mainDocument.content.getContentStream();

                    // File.Create replaces any existing file at p_strPdfFile, and the using block
                    // closes it after copying.
                    using (var fstream = File.Create(p_strPdfFile))
                    {
                        stream.PipeTo(fstream);
                    }
                }
            }
            catch (PersonalSignatureException e)
            {
                ExceptionDetails details = e.details;
                throw new ApplicationException("PS Exception : " +
                                      "// Realm = " + details.errorRealm +
                                      " // Code = " + details.errorCode +
                                      " // Exception = " + details.exceptionClassName +
                                      " // Message = " + details.errorMessage) { };
            }
            catch (Exception e)
            {
                throw e;
            }
        }




        /// <summary>
        /// Both PKCS#12 files are loaded on each call; a wrong path or password throws from the
        /// X509Certificate2 constructor, and Send and GetResult rethrow that unchanged.
        /// </summary>
        private PsmMixedClientImpl m_GetPsmMixedClient()
        {
            //Certificats X509
            var clientAuthenticationCertificate = new X509Certificate2(P12_AUTHENT_PATH, P12_AUTHENT_PWD);
            var requestSignatureCertificate = new X509Certificate2(P12_SIGN_PATH, P12_SIGN_PWD);

            // The authentication certificate secures the TLS connection and the second certificate
            // signs requests; new Uri throws if PSM_CONNECTOR_URL is null or malformed.
            return new PsmMixedClientImpl(new ClientAccessConfiguration
            {
                sslClientAuthenticationCertificate = clientAuthenticationCertificate,
                requestSignatureCertificate = requestSignatureCertificate,
                connectorUri = new Uri(PSM_CONNECTOR_URL),
                workspaceName = WORKSPACE
            });
        }
        private PersonalSignatureRequest m_GenerateRequest()
        {
            // The three ids are passed to the constructor, and finalOperation is set to true on
            // the same request.
            var signatureRequest = new PersonalSignatureRequest(APPID, SERVID, SPAREID)
            {
                returnUrl = RETURN_URL,
                userEmail = USER_EMAIL,
                userName = USER_NAME,
                raName = RA_NAME,
                finalOperation = true,
                mainSigningConfiguration = new DocumentSigningConfiguration()
                {
                    document = new DocumentData(DataType.PDF)
                    {
                        filename = SIGN_FILE_NAME,
                        description = SIGN_FILE_DESC,
                        content = new FileDocumentContent(SIGN_FILE_PATH)
                    },
                    pdfSigningOptions = new PdfDocumentSigningOptions
                    {
                        flattenApprovalEnabled = false,
                        organizationSignatureGenerations = new[] {
                            new PdfSignatureGeneration("Signature")
                            {
                                // The signature field is created on page 1 at the rectangle from
                                // the SIGN_* properties, with an empty visible text and no
                                // certification level.
                                fieldCreationPlacement = new PdfSignatureFieldPlacement
                                {
                                    visibleSignaturePage = 1,
                                    visibleSignatureRect = new SignatureRect
                                    {
                                        origin = new RectOrigin
                                        {
                                            x = SIGN_X,
                                            y = SIGN_Y
                                        },
                                        size = new RectSize
                                        {
                                            width = SIGN_W,
                                            height = SIGN_H
                                        }
                                    }
                                },
                                signatureProperties = new PdfSignatureProperties
                                {
                                    certificationLevel = PdfCertificationLevel.NO_CERTIFICATION,
                                    location = USER_LOCALISATION,
                                    visibleSignatureText = ""
                                }
                            }
                        }
                    }
                }
            };
            // SMS OTP authentication is set after the object initializer, and otpExpectedCode is
            // left null.
            signatureRequest.userAuthenticationParams = new UserAuthenticationParams(UserAuthenticationMode.SMS_OTP)
            {
                otpExpectedCode = null,
                otpSmsPhone = OTP_SMS_PHONE,
                otpSmsText = OTP_SMS_TEXT
            };

            return signatureRequest;
        }
    }
}
