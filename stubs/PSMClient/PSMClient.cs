// Stands in for PSMClient, the client library of the remote personal-signature service (a person
// receives a one-time code by SMS and signs a PDF) that Sage.Eb.Mandate.Sign.OpenTrust (002) calls.
// Only the camelCase members OpenTrust.cs uses are here. There is no remote service: the
// operations are kept as folders of a local store, so that an operation begun by one program can
// be read back by another. The store is <temp>/PSMClient/<connector host_port_path>/<workspace>,
// or the folder itself when the connector URI is a file: URI.
// The signer is played by the stand-in: the code is "sent" to the phone number (written to the
// operation's sms.txt) and the signer enters it at once, so an operation completes as soon as it
// is begun and its result hands back the document it was given as the signed PDF. An operation
// whose code cannot be sent (no phone number) ends ABORTED with the service's error in its result.
using System;
using System.IO;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using PSMClient.Interfaces;
using PSMClient.Messages;

namespace PSMClient
{
    public class ClientAccessConfiguration
    {
        public X509Certificate2 sslClientAuthenticationCertificate { get; set; }
        public X509Certificate2 requestSignatureCertificate { get; set; }
        public Uri connectorUri { get; set; }
        public string workspaceName { get; set; }
    }

    public class PsmMixedClientImpl : PsmMixedClient
    {
        private readonly string m_store;

        public PsmMixedClientImpl(ClientAccessConfiguration configuration)
        {
            if (configuration.connectorUri == null)
                throw new ArgumentNullException("connectorUri");
            string root;
            if (configuration.connectorUri.IsFile)
                root = configuration.connectorUri.LocalPath;
            else
                root = Path.Combine(Path.GetTempPath(), "PSMClient",
                    (configuration.connectorUri.Host + "_" + configuration.connectorUri.Port + configuration.connectorUri.AbsolutePath).Replace('/', '_'));
            m_store = Path.Combine(root, string.IsNullOrEmpty(configuration.workspaceName) ? "default" : configuration.workspaceName);
            m_Check(configuration.sslClientAuthenticationCertificate, "SSL client authentication");
            m_Check(configuration.requestSignatureCertificate, "request signature");
        }

        private static void m_Check(X509Certificate2 cert, string use)
        {
            if (cert == null || !cert.HasPrivateKey)
                throw new PersonalSignatureException(new ExceptionDetails("CLIENT", "CERTIFICATE", typeof(CryptographicException).FullName,
                    "The " + use + " certificate has no private key."));
            if (DateTime.Now < cert.NotBefore || DateTime.Now > cert.NotAfter)
                throw new PersonalSignatureException(new ExceptionDetails("CLIENT", "CERTIFICATE", typeof(CryptographicException).FullName,
                    "The " + use + " certificate is not valid at this date."));
        }

        public PersonalSignatureSession beginSignatureOperation(PersonalSignatureRequest request)
        {
            DocumentData doc = request.mainSigningConfiguration?.document;
            if (doc == null || doc.content == null)
                throw new PersonalSignatureException(new ExceptionDetails("REQUEST", "NO_DOCUMENT", "", "The request holds no document to sign."));
            byte[] content;
            using (Stream s = doc.content.getContentStream())
            using (var ms = new MemoryStream())
            {
                s.CopyTo(ms);
                content = ms.ToArray();
            }
            if (doc.dataType == DataType.PDF && (content.Length < 5 || System.Text.Encoding.ASCII.GetString(content, 0, 5) != "%PDF-"))
                throw new PersonalSignatureException(new ExceptionDetails("REQUEST", "BAD_DOCUMENT", "", "The document " + doc.filename + " is not a PDF."));

            var session = new PersonalSignatureSession { operationId = Guid.NewGuid().ToString("N"), tokenId = Guid.NewGuid().ToString("N") };
            string dir = Path.Combine(m_store, session.operationId);
            Directory.CreateDirectory(dir);
            File.WriteAllBytes(Path.Combine(dir, "document.pdf"), content);
            File.WriteAllText(Path.Combine(dir, "filename.txt"), doc.filename ?? "");

            UserAuthenticationParams auth = request.userAuthenticationParams;
            string phone = auth?.otpSmsPhone;
            if (auth != null && auth.mode == UserAuthenticationMode.SMS_OTP && string.IsNullOrWhiteSpace(phone))
            {
                File.WriteAllText(Path.Combine(dir, "error.txt"), "No phone number to send the one-time code to.");
                File.WriteAllText(Path.Combine(dir, "status.txt"), OperationStatus.ABORTED.ToString());
                return session;
            }
            string code = auth?.otpExpectedCode ?? new Random().Next(0, 1000000).ToString("000000");
            File.WriteAllText(Path.Combine(dir, "sms.txt"), phone + Environment.NewLine + auth?.otpSmsText + " " + code);
            // The signer enters the code: the operation completes with the document as signed.
            File.WriteAllBytes(Path.Combine(dir, "signed.pdf"), content);
            File.WriteAllText(Path.Combine(dir, "status.txt"), OperationStatus.COMPLETED.ToString());
            return session;
        }

        private string m_Dir(string operationId)
        {
            string dir = Path.Combine(m_store, operationId ?? "");
            if (string.IsNullOrEmpty(operationId) || operationId.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0
                || operationId.Contains("..") || !File.Exists(Path.Combine(dir, "status.txt")))
                throw new PersonalSignatureException(new ExceptionDetails("SERVICE", "UNKNOWN_OPERATION", "", "Unknown operation " + operationId + "."));
            return dir;
        }

        public SignatureOperationInfo getSignatureOperationInfo(string operationId)
        {
            string dir = m_Dir(operationId);
            return new SignatureOperationInfo
            {
                operationId = operationId,
                status = (OperationStatus)Enum.Parse(typeof(OperationStatus), File.ReadAllText(Path.Combine(dir, "status.txt")).Trim())
            };
        }

        public PersonalSignatureResult getSignatureOperationResult(string operationId)
        {
            string dir = m_Dir(operationId);
            var result = new PersonalSignatureResult();
            string error = Path.Combine(dir, "error.txt");
            if (File.Exists(error))
                result.exception = new ExceptionResult { exception = new ExceptionDetails("SIGNER", "AUTHENTICATION", "", File.ReadAllText(error)) };
            string signed = Path.Combine(dir, "signed.pdf");
            if (File.Exists(signed))
                result.mainDocument = new DocumentData(DataType.PDF)
                {
                    filename = File.ReadAllText(Path.Combine(dir, "filename.txt")),
                    content = new FileDocumentContent(signed)
                };
            return result;
        }
    }

    public class PersonalSignatureException : Exception
    {
        public PersonalSignatureException(ExceptionDetails details) : base(details.errorMessage)
        {
            this.details = details;
        }

        public ExceptionDetails details { get; }
    }
}

namespace PSMClient.Interfaces
{
    public interface PsmMixedClient
    {
        PersonalSignatureSession beginSignatureOperation(PersonalSignatureRequest request);
        SignatureOperationInfo getSignatureOperationInfo(string operationId);
        PersonalSignatureResult getSignatureOperationResult(string operationId);
    }
}

namespace PSMClient.MethodExtensions
{
    public static class StreamExtensions
    {
        /// <summary>Copies the rest of the stream into another.</summary>
        public static void PipeTo(this Stream source, Stream target)
        {
            source.CopyTo(target);
        }
    }
}

namespace PSMClient.Messages
{
    public enum OperationStatus { STARTED, PENDING, COMPLETED, ABORTED }
    public enum DataType { PDF, XML, BINARY }
    public enum UserAuthenticationMode { NONE, SMS_OTP }
    public enum PdfCertificationLevel { NO_CERTIFICATION, FORM_FILLING, FORM_FILLING_AND_ANNOTATIONS, NO_CHANGES_ALLOWED }

    public class ExceptionDetails
    {
        public ExceptionDetails(string errorRealm, string errorCode, string exceptionClassName, string errorMessage)
        {
            this.errorRealm = errorRealm;
            this.errorCode = errorCode;
            this.exceptionClassName = exceptionClassName;
            this.errorMessage = errorMessage;
        }

        public string errorRealm { get; }
        public string errorCode { get; }
        public string exceptionClassName { get; }
        public string errorMessage { get; }
    }

    public class ExceptionResult
    {
        public ExceptionDetails exception { get; set; }
    }

    public class PersonalSignatureSession
    {
        public string tokenId { get; set; }
        public string operationId { get; set; }
    }

    public class SignatureOperationInfo
    {
        public string operationId { get; set; }
        public OperationStatus status { get; set; }
    }

    public class PersonalSignatureResult
    {
        public ExceptionResult exception { get; set; }
        public DocumentData mainDocument { get; set; }
    }

    public abstract class DocumentContent
    {
        public abstract Stream getContentStream();
    }

    public class FileDocumentContent : DocumentContent
    {
        private readonly string m_path;

        public FileDocumentContent(string path)
        {
            m_path = path;
        }

        public override Stream getContentStream()
        {
            return File.OpenRead(m_path);
        }
    }

    public class DocumentData
    {
        public DocumentData(DataType dataType)
        {
            this.dataType = dataType;
        }

        public DataType dataType { get; }
        public string filename { get; set; }
        public string description { get; set; }
        public DocumentContent content { get; set; }
    }

    public class RectOrigin
    {
        public int x { get; set; }
        public int y { get; set; }
    }

    public class RectSize
    {
        public int width { get; set; }
        public int height { get; set; }
    }

    public class SignatureRect
    {
        public RectOrigin origin { get; set; }
        public RectSize size { get; set; }
    }

    public class PdfSignatureFieldPlacement
    {
        public int visibleSignaturePage { get; set; }
        public SignatureRect visibleSignatureRect { get; set; }
    }

    public class PdfSignatureProperties
    {
        public PdfCertificationLevel certificationLevel { get; set; }
        public string location { get; set; }
        public string visibleSignatureText { get; set; }
    }

    public class PdfSignatureGeneration
    {
        public PdfSignatureGeneration(string fieldName)
        {
            this.fieldName = fieldName;
        }

        public string fieldName { get; }
        public PdfSignatureFieldPlacement fieldCreationPlacement { get; set; }
        public PdfSignatureProperties signatureProperties { get; set; }
    }

    public class PdfDocumentSigningOptions
    {
        public bool flattenApprovalEnabled { get; set; }
        public PdfSignatureGeneration[] organizationSignatureGenerations { get; set; }
    }

    public class DocumentSigningConfiguration
    {
        public DocumentData document { get; set; }
        public PdfDocumentSigningOptions pdfSigningOptions { get; set; }
    }

    public class UserAuthenticationParams
    {
        public UserAuthenticationParams(UserAuthenticationMode mode)
        {
            this.mode = mode;
        }

        public UserAuthenticationMode mode { get; }
        public string otpExpectedCode { get; set; }
        public string otpSmsPhone { get; set; }
        public string otpSmsText { get; set; }
    }

    public class PersonalSignatureRequest
    {
        public PersonalSignatureRequest(string appId, string servId, string spareId)
        {
            this.appId = appId;
            this.servId = servId;
            this.spareId = spareId;
        }

        public string appId { get; }
        public string servId { get; }
        public string spareId { get; }
        public string returnUrl { get; set; }
        public string userEmail { get; set; }
        public string userName { get; set; }
        public string raName { get; set; }
        public bool finalOperation { get; set; }
        public DocumentSigningConfiguration mainSigningConfiguration { get; set; }
        public UserAuthenticationParams userAuthenticationParams { get; set; }
    }
}
