/*
 * Builds an outgoing DataPDU whose header holds a single Message, entirely from named values in a
 * SwiftPNP2Params, and serializes it to indented XML. The constructor does all the work: it fills
 * the message's plain fields, then calls one builder each for interface, sender and receiver
 * address, network and security information. GetNetwork resolves the network name for both the
 * network and the security builders, so the two blocks agree on the network. For the swiftnet
 * network the security block also hashes the file at originalFilename. GetXml can then be called
 * to get the text.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using System.Security.Cryptography;


namespace Sage.Eb.SwiftPNP2
{
	public class SwiftPNP2ContentWriter
	{
		private DataPDU _xmlV2;

		public SwiftPNP2ContentWriter(SwiftNetServiceType messageType, SwiftNetProfilType profilType, SwiftPNP2Params paramList, string originalFilename, string fileactName)
		{
			_xmlV2 = new DataPDU();
			
			_xmlV2.Revision = paramList.GetValue("Revision");
			_xmlV2.Header = new Header();

			Message message = new Message();
			// For FileAct the body holds the file name passed in, not file content; an empty
			// FileLogicalName parameter falls back to that same name.
			if (messageType == SwiftNetServiceType.FileAct)
			{
                string fileLogicalName = paramList.GetValue("FileLogicalName");
                _xmlV2.Body = fileactName;
                if (String.IsNullOrEmpty(fileLogicalName))
                    message.FileLogicalName = fileactName;
                else
                    message.FileLogicalName = fileLogicalName;
			}
			message.SenderReference = paramList.GetValue("SenderReference");
			message.MessageIdentifier = paramList.GetValue("MessageIdentifier");
			message.Format = paramList.GetValue("Format");
			// Each XxxSpecified flag follows the XmlSerializer convention that the value-typed
			// member is written only when its flag is true; here the flag is true when the
			// parameter or its default is non-empty.
			message.SubFormatSpecified = paramList.IsValueSpecified("SubFormat");
			if (message.SubFormatSpecified)
			{
				// Case-insensitive: only "input" gives Input, and any other non-empty text,
				// including a misspelling, gives Output.
				message.SubFormat = (paramList.GetValue("SubFormat").ToLower() == "input") ? SubFormat.Input : SubFormat.Output;
			}
			message.InterfaceInfo = this.BuildInterfaceInfo(paramList);
			message.Sender = this.BuildAddressInfo(messageType, profilType, paramList, true);
			message.Receiver = this.BuildAddressInfo(messageType, profilType, paramList, false);
			message.NetworkInfo = this.BuildNetworkInfo(messageType, profilType, paramList);
			message.SecurityInfo = this.BuildSecurityInfo(messageType, profilType, paramList, originalFilename);
			_xmlV2.Header.Item = message;

		}

		private InterfaceInfo BuildInterfaceInfo(SwiftPNP2Params paramList)
		{
			InterfaceInfo interfaceInfo = new InterfaceInfo();

			interfaceInfo.UserReference = paramList.GetValue("UserReference");;
			
            Product product = new Product();
            // Product information is fixed in code and not read from the parameters.
            product.ProductName = "SBE";
            product.ProductVersion = "12.4";
            product.VendorName = "Sage";
            interfaceInfo.ProductInfo = new Product[1];
            interfaceInfo.ProductInfo[0] = product;

			interfaceInfo.MessageContextSpecified = paramList.IsValueSpecified("MessageContext");
            if (interfaceInfo.MessageContextSpecified)
            {
				string messageContext = paramList.GetValue("MessageContext");
				// Text that is not Copy or Report falls back to Original, so "copy" and "REPORT"
				// map to their values and "xyz" becomes Original.
				if (messageContext.Equals(MessageContext.Copy.ToString(), StringComparison.InvariantCultureIgnoreCase))
					interfaceInfo.MessageContext = MessageContext.Copy;
				else if (messageContext.Equals(MessageContext.Report.ToString(), StringComparison.InvariantCultureIgnoreCase))
					interfaceInfo.MessageContext = MessageContext.Report;
				else
					interfaceInfo.MessageContext = MessageContext.Original;
			}
			interfaceInfo.MessageNatureSpecified = paramList.IsValueSpecified("MessageNature");
            if (interfaceInfo.MessageNatureSpecified)
            {
				string messageNature = paramList.GetValue("MessageNature");
				// Same matching as above; anything not naming Network, Security, Service or Text
				// becomes Financial.
				if (messageNature.Equals(MessageNature.Network.ToString(), StringComparison.InvariantCultureIgnoreCase))
					interfaceInfo.MessageNature = MessageNature.Network;
				else if (messageNature.Equals(MessageNature.Security.ToString(), StringComparison.InvariantCultureIgnoreCase))
					interfaceInfo.MessageNature = MessageNature.Security;
				else if (messageNature.Equals(MessageNature.Service.ToString(), StringComparison.InvariantCultureIgnoreCase))
					interfaceInfo.MessageNature = MessageNature.Service;
				else if (messageNature.Equals(MessageNature.Text.ToString(), StringComparison.InvariantCultureIgnoreCase))
					interfaceInfo.MessageNature = MessageNature.Text;
				else
					interfaceInfo.MessageNature = MessageNature.Financial;
			}
			return(interfaceInfo);
		}

		private string GetNetwork(SwiftNetServiceType messageType, SwiftPNP2Params paramList)
		{
			// An explicit Network parameter wins after lower-casing and trimming, so " SwiftNet "
			// becomes "swiftnet"; without it FileAct defaults to swiftnet and every other service
			// type to fin.
			string network = "";
			if (paramList.IsValueSpecified("Network"))
			{
                network = paramList.GetValue("Network").ToLower().Trim();
			}
			else
			{
				if (messageType == SwiftNetServiceType.FileAct)
					network = "swiftnet";
				else
					network = "fin";
			}
			return(network);
		}

		private NetworkInfo BuildNetworkInfo(SwiftNetServiceType messageType, SwiftNetProfilType profilType, SwiftPNP2Params paramList)
		{
			NetworkInfo networkInfo = new NetworkInfo();
			networkInfo.PrioritySpecified = paramList.IsValueSpecified("Priority");
			if (networkInfo.PrioritySpecified)
			{
				// "normal" and "urgent" match case-insensitively; any other text sets System
				// priority.
				switch(paramList.GetValue("Priority").ToLower())
				{
					case "normal":networkInfo.Priority = Priority.Normal;
						break;
					case "urgent":networkInfo.Priority = Priority.Urgent;
						break;
					default:networkInfo.Priority = Priority.System;
						break;
				}
			}
			networkInfo.IsNotificationRequestedSpecified = paramList.IsValueSpecified("IsNotificationRequested");
            if (networkInfo.IsNotificationRequestedSpecified)
				networkInfo.IsNotificationRequested = paramList.GetValueBoolean("IsNotificationRequested");
			networkInfo.IsPossibleDuplicateSpecified = paramList.IsValueSpecified("IsPossibleDuplicate");
            if (networkInfo.IsPossibleDuplicateSpecified)
				networkInfo.IsPossibleDuplicate = paramList.GetValueBoolean("IsPossibleDuplicate");
			// GetValueInteger yields 0 for text that does not parse, while the flag is still true
			// because the text is non-empty, so a SessionNr of "abc" is written as 0.
			networkInfo.SessionNrSpecified = paramList.IsValueSpecified("SessionNr");
            if (networkInfo.SessionNrSpecified)
				networkInfo.SessionNr = paramList.GetValueInteger("SessionNr");
            networkInfo.SeqNrSpecified = paramList.IsValueSpecified("SeqNr");
            if (networkInfo.SeqNrSpecified)
				networkInfo.SeqNr = paramList.GetValueInteger("SeqNr");
            networkInfo.Service = paramList.GetValue("Service");

			string network = this.GetNetwork(messageType, paramList);
			// The flag is set before the network is matched, so a network string other than the
			// four handled leaves Network at its default value while still marked as specified.
			networkInfo.NetworkSpecified = true;
			if (network == "swiftnet")
			{
				networkInfo.Network = Network.SWIFTNet;
                // Only the swiftnet network gets this extra block, filled from seven parameters,
                // each of which may be null.
                SWIFTNetNetworkInfo SWIFTnetNetworkInfo = new SWIFTNetNetworkInfo();
				SWIFTnetNetworkInfo.FileDescription = paramList.GetValue("FileDescription");
				SWIFTnetNetworkInfo.RequestType = paramList.GetValue("RequestType");
				SWIFTnetNetworkInfo.FileInfo = paramList.GetValue("FileInfo");
				SWIFTnetNetworkInfo.NotificationResponderDN = paramList.GetValue("NotificationResponderDN");
				SWIFTnetNetworkInfo.NotificationRequestType = paramList.GetValue("NotificationRequestType");
				SWIFTnetNetworkInfo.TransferDescription = paramList.GetValue("TransferDescription");
				SWIFTnetNetworkInfo.TransferInfo = paramList.GetValue("TransferInfo");
				networkInfo.Item = SWIFTnetNetworkInfo;
			}
			else if(network == "application")
			{
				networkInfo.Network = Network.Application;
			}
			else if(network == "fin")
			{
				networkInfo.Network = Network.FIN;
			}
			else if(network == "other")
			{
				networkInfo.Network = Network.Other;
			}
			return(networkInfo);
		}

		private AddressInfo BuildAddressInfo(SwiftNetServiceType messageType, SwiftNetProfilType profilType, SwiftPNP2Params paramList, bool isSender)
		{
			AddressInfo addressInfo = new AddressInfo();
			// Parameter keys are built from this prefix: a sender on a Fin service reads
			// "SenderBIC12", a receiver on any other service reads "ReceiverDN".
			string prefix = (isSender) ? "Sender" : "Receiver";
			if (messageType == SwiftNetServiceType.Fin)
			{
				addressInfo.ItemElementName = ItemChoiceType.BIC12;
				addressInfo.Item = paramList.GetValue(prefix + "BIC12");
			}
			else
			{
				addressInfo.ItemElementName = ItemChoiceType.DN;
				addressInfo.Item = paramList.GetValue(prefix + "DN");
			}
			// Only this profile adds a full name; its X1 takes the SenderBIC or ReceiverBIC
			// parameter, which is where the content reader later looks for the BIC.
			if (profilType == SwiftNetProfilType.EuroInformation)
			{
				AddressFullName fullName = new AddressFullName();
				fullName.BranchInformation = paramList.GetValue(prefix + "BranchInformation");
				fullName.CityName = paramList.GetValue(prefix + "CityName");
				fullName.CountryCode = paramList.GetValue(prefix + "CountryCode");
				fullName.FinancialInstitution = paramList.GetValue(prefix + "FinancialInstitution");
				fullName.Location = paramList.GetValue(prefix + "Location");
				fullName.X1 = paramList.GetValue(prefix + "BIC");
				fullName.X2 = paramList.GetValue(prefix + "X2");
				fullName.X3 = paramList.GetValue(prefix + "X3");
				fullName.X4 = paramList.GetValue(prefix + "X4");
				addressInfo.FullName = fullName;
			}
			return(addressInfo);
		}

		private string GetBase64Digest(string srcFile)
		{
			string base64Digest = null;
			// Hashes the whole file as a stream, and the 32-byte SHA-256 result becomes a
			// 44-character Base64 string; a missing file makes this throw out of the constructor.
			using (var sha256 = new SHA256Managed())
			{
				using (FileStream srcFileStream = new FileStream(srcFile, FileMode.Open, FileAccess.Read, FileShare.Read))
				{
					base64Digest = Convert.ToBase64String(sha256.ComputeHash(srcFileStream));
				}
			}
			return (base64Digest);
		}

		private SecurityInfo BuildSecurityInfo(SwiftNetServiceType messageType, SwiftNetProfilType profilType, SwiftPNP2Params paramList, string originalFilename)
		{
			SecurityInfo securityInfo = new SecurityInfo();
			string network = this.GetNetwork(messageType, paramList);
			// Security information is built only for the swiftnet network; other networks get
			// null, so Message.SecurityInfo is left null.
			if (network == "swiftnet")
			{
                SWIFTNetSecurityInfo SWIFTNetSecurityInfo = new SWIFTNetSecurityInfo();
				SWIFTNetSecurityInfo.SignerDN = paramList.GetValue("SignerDN");
				SWIFTNetSecurityInfo.IsNRRequestedSpecified = paramList.IsValueSpecified("IsNRRequested");
                if (SWIFTNetSecurityInfo.IsNRRequestedSpecified)
					SWIFTNetSecurityInfo.IsNRRequested = paramList.GetValueBoolean("IsNRRequested");
                SWIFTNetSecurityInfo.NRTypeSpecified = paramList.IsValueSpecified("NRType");
                if (SWIFTNetSecurityInfo.NRTypeSpecified)
                {
					// Only SvcMand, matched case-insensitively, is recognised; any other non-empty
					// value becomes SvcOpt.
					if (paramList.GetValue("NRType").Equals(NRType.SvcMand.ToString(), StringComparison.InvariantCultureIgnoreCase))
						SWIFTNetSecurityInfo.NRType = NRType.SvcMand;
					else
						SWIFTNetSecurityInfo.NRType = NRType.SvcOpt;
				}
				SWIFTNetSecurityInfo.FileDigestAlgorithmSpecified = true;
				SWIFTNetSecurityInfo.FileDigestAlgorithm = FileDigestAlgorithm.SHA256;
                // The digest covers originalFilename, which may differ from the FileAct name
                // placed in the body.
                SWIFTNetSecurityInfo.FileDigestValue = GetBase64Digest(originalFilename);
				securityInfo.Item = SWIFTNetSecurityInfo;
				return(securityInfo);
			}
			return(null);
		}

		public string GetXml()
		{
			XmlSerializer mySerializer = new XmlSerializer(typeof(DataPDU));
		 	StringWriter myWriter = new StringWriter();
			XmlWriterSettings ws = new XmlWriterSettings();
			ws.Indent = true;
			// The writer's own declaration is suppressed because over a StringWriter it would
			// announce utf-16; a utf-8 declaration is prepended by hand instead.
			ws.OmitXmlDeclaration = true;
			// Puts each attribute on its own indented line.
			ws.NewLineOnAttributes = true;
			XmlWriter ww = XmlWriter.Create(myWriter, ws);
			mySerializer.Serialize(ww , _xmlV2);
			return "<?xml version=\"1.0\" encoding=\"utf-8\"?>\r\n" + myWriter.ToString();
		}
	}
}
