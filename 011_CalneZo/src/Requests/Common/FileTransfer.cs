/*
 * Hands files to a SERVERCOMLib.File COM object for sending, receiving or preparing. Send and Prep
 * decode the base64 payload into a temp file. If a compression type is set, Decompress swaps that
 * temp file for a decompressed one. Each method then fills the COM object from the request's
 * "ConnectionString", "ComComputerName" and "Tenant" arguments plus query fields. Send and Prep
 * delete the final temp file in a finally block whether the COM call succeeds or not.
 */
using System;
using System.Web;
using System.IO;
using SERVERCOMLib;

namespace CalneZo.Requests.Common
{
    public class FileTransfer
    {
        public FileTransfer() { }

        public CommsaController.JobCommResponse Send(System.Web.Http.Controllers.HttpActionContext ActionContext, CalneZo.CommsaController.SendCommsaStandardQuery oQuery)
        {
            CommsaController.JobCommResponse oResponse = new CommsaController.JobCommResponse();

            // GetTempFileName creates an empty file with a unique name, and the decoded bytes then
            // overwrite it.
            string sTmpFileName = System.IO.Path.GetTempFileName();
            System.IO.File.WriteAllBytes(sTmpFileName, Convert.FromBase64String(oQuery.filedata));

            if (oQuery.filedatacompression != MyCompression.CompressionType.None)
            {
                // Passed by ref, so after this call sTmpFileName names the decompressed file and
                // the compressed one has already been removed.
                Decompress(oQuery.filedatacompression, ref sTmpFileName);
            }

            SERVERCOMLib.File oFile = new SERVERCOMLib.File();
            // These three values come from the action arguments rather than the query, so every
            // call made with this context targets the same database, machine and tenant.
            oFile.Dsn = ActionContext.ActionArguments["ConnectionString"] as string;
            oFile.ComputerName = ActionContext.ActionArguments["ComComputerName"] as string;
            oFile.ServerName = ActionContext.ActionArguments["Tenant"] as string;
            oFile.EntityName = oQuery.entitycode;
            oFile.ServiceName = oQuery.servicecode;
            oFile.ClientName = oQuery.clientcode;
            oFile.Protocol = (int)oQuery.protocol;
            oFile.Reference = oQuery.reference;
            oFile.LogicalFileName = oQuery.filename;
            oFile.FileName = sTmpFileName;
            oFile.OriginEntityName = "";
            oFile.CorrFileID = 0;
            oFile.Options = 0;
            // When the caller allows duplicate files, NoChkDoublon is set to 1; otherwise it is 0.
            oFile.NoChkDoublon = (oQuery.authdupfile) ? 1 : 0;
            oFile.ForceTraceMode = (int)oQuery.forcetrace;
            oFile.Envelop = (int)oQuery.envelop;
            try
            {
                oFile.Send();
                // FullRequestID is read only after Send returns, and becomes the response id.
                oResponse.id = oFile.FullRequestID;
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                // Try delete temp file
                try { System.IO.File.Delete(sTmpFileName); } catch { }
            }

            return oResponse;
        }

        public CommsaController.JobCommResponse Receive(System.Web.Http.Controllers.HttpActionContext ActionContext, CalneZo.CommsaController.RecvCommsaStandardQuery oQuery)
        {
            CommsaController.JobCommResponse oResponse = new CommsaController.JobCommResponse();

            // Receive sends no payload, so no temp file is created and there is nothing to clean
            // up.
            SERVERCOMLib.File oFile = new SERVERCOMLib.File();
            oFile.Dsn = ActionContext.ActionArguments["ConnectionString"] as string;
            oFile.ComputerName = ActionContext.ActionArguments["ComComputerName"] as string;
            oFile.ServerName = ActionContext.ActionArguments["Tenant"] as string;

            oFile.EntityName = oQuery.entitycode;
            oFile.ServiceName = oQuery.servicecode;
            oFile.ClientName = oQuery.clientcode;
            oFile.Protocol = (int)oQuery.protocol;
            oFile.Reference = oQuery.reference;
            oFile.Options = 0;
            oFile.ForceTraceMode = (int)oQuery.forcetrace;

            try
            {
                oFile.Recv();
                oResponse.id = oFile.FullRequestID;
            }
            catch (Exception)
            {
                throw;
            }

            return oResponse;
        }

        public void Prep(System.Web.Http.Controllers.HttpActionContext ActionContext, CalneZo.CommsaController.PrepCommsaStandardQuery oQuery)
        {
            // Retrieve data and save to temp
            string sTmpFileName = System.IO.Path.GetTempFileName();
            System.IO.File.WriteAllBytes(sTmpFileName, Convert.FromBase64String(oQuery.filedata));

            if (oQuery.filedatacompression != MyCompression.CompressionType.None)
            {
                Decompress(oQuery.filedatacompression, ref sTmpFileName);
            }

            SERVERCOMLib.File oFile = new SERVERCOMLib.File();
            oFile.Dsn = ActionContext.ActionArguments["ConnectionString"] as string;
            oFile.ComputerName = ActionContext.ActionArguments["ComComputerName"] as string;
            oFile.ServerName = ActionContext.ActionArguments["Tenant"] as string;
            oFile.EntityName = oQuery.entitycode;
            oFile.ServiceName = oQuery.servicecode;
            // A null client code is turned into an empty string before it is passed to the COM
            // object.
            if (!String.IsNullOrEmpty(oQuery.clientcode))
            {
                oFile.ClientName = oQuery.clientcode;
            }
            else
            {
                oFile.ClientName = String.Empty;
            }

            // Without an explicit alias, the logical file name is used as the alias.
            if (!String.IsNullOrEmpty(oQuery.alias))
            {
                oFile.Alias = oQuery.alias;
            }
            else
            {
                oFile.Alias = oQuery.filename;
            }

            oFile.FileName = sTmpFileName;
            oFile.Mode = (int)oQuery.mode;
            oFile.NoChkDoublon = (oQuery.authdupfile) ? 1 : 0;
            oFile.Envelop = (int)oQuery.envelop;
            oFile.Options = 0;
            try
            {
                oFile.Prep();
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                // Try delete temp file
                try { System.IO.File.Delete(sTmpFileName); } catch { }
            }
        }

        /// <summary>
        /// Decompresses the file at filename into a fresh temp file and, on success, points
        /// filename at the new file and deletes the old one.
        /// </summary>
        private void Decompress(MyCompression.CompressionType type, ref string filename)
        {
            // Decompress data to a new temp file
            string sTmpFileName = null;
            string sTmpFileNameToDelete = null;
            try
            {
                sTmpFileName = System.IO.Path.GetTempFileName();
                // The whole source file is read into memory before decompression.
                MyCompression.Decompress(type, System.IO.File.ReadAllBytes(filename), sTmpFileName);

                // These assignments run only after decompression succeeds. If decompression
                // throws, filename is unchanged and the original file is not deleted here, so the
                // caller's finally still removes it.
                sTmpFileNameToDelete = filename;
                filename = sTmpFileName;
            }
            finally
            {
                // Deletion errors are ignored, so a leftover compressed file does not fail the
                // request.
                try { if (sTmpFileNameToDelete != null) { System.IO.File.Delete(sTmpFileNameToDelete); } } catch { }
            }
        }
    }
}
