using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using MailContentHelper;

// Does the caller's part of 009: writes a welcome mail from a JSON template (recipients, placeholders,
// attachments from a file and from base64, the template's image as a linked resource) and, when a
// signing certificate is given, the same mail S/MIME-signed; the signer is picked in a certificate
// store by its SHA-1 hash, as the caller passes it ("subject;hash=thumbprint").
// Usage: MailContentExample.exe <out folder> [signer.pfx password]
class Program
{
    static int Main(string[] args)
    {
        string outDir = Path.GetFullPath(args.Length > 0 ? args[0] : "mails");
        string templates = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "templates");
        Directory.CreateDirectory(outDir);
        string attachment = Path.Combine(outDir, "conditions.txt");
        File.WriteAllText(attachment, "Conditions générales d'utilisation.\r\n");

        Write(null, Path.Combine(templates, "welcome.json"), attachment, Path.Combine(outDir, "unsigned.eml"));
        Console.WriteLine("written " + Path.Combine(outDir, "unsigned.eml"));

        if (args.Length > 2)
        {
            // The caller's certificate store: here the PFX imported into a collection (PFXImportCertStore).
            var store = new X509Certificate2Collection();
            store.Import(args[1], args[2], X509KeyStorageFlags.Exportable);
            X509Certificate2 signer = store[0];
            GCHandle handle = GCHandle.Alloc(store);
            try
            {
                var mail = new MailContent();
                mail.AddCmsSigner((ulong)GCHandle.ToIntPtr(handle).ToInt64(), signer.GetNameInfo(X509NameType.SimpleName, false) + ";hash=" + signer.Thumbprint);
                Write(mail, Path.Combine(templates, "welcome.html"), attachment, Path.Combine(outDir, "signed.eml"));
            }
            finally
            {
                handle.Free();
            }
            Console.WriteLine("written " + Path.Combine(outDir, "signed.eml") + " signed by " + signer.Subject);
        }
        return 0;
    }

    static void Write(MailContent mail, string template, string attachment, string file)
    {
        mail = mail ?? new MailContent();
        mail.AddTo("Jeanne Martin <jeanne.martin@example.com>");
        mail.AddCC("agence@example.com");
        mail.AddBcc("archive@example.com");
        mail.AddMetaData("name", "Jeanne Martin");
        mail.AddMetaData("login", "JMARTIN");
        if (Path.GetExtension(template) == ".html")
        {
            mail.AddMetaData("product", "Back end");
            mail.AddMetaData("support", "support@example.com");
        }
        mail.AddAttachment(attachment, "conditions.txt");
        mail.AddAttachmentFromBase64tring(Convert.ToBase64String(Encoding.UTF8.GetBytes("login;JMARTIN\r\n")), "access.csv");
        mail.CreateHtmlFormattedBody(template, "Back end <noreply@example.com>", "Bienvenue", file);
    }
}
