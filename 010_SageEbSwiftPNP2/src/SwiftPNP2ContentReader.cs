/*
 * Deserializes an XML file into a DataPDU and flattens its header item into a few string and flag
 * properties. LoadXml must run first: it reads the whole file, then calls GetProperties, which
 * checks the runtime type of the header item and copies fields specific to that type into private
 * fields read back through the properties. SenderReference and UserReference are settable, so a
 * caller may overwrite what GetProperties filled in.
 */
using System;
using System.IO;
using System.Xml.Serialization;

namespace Sage.Eb.SwiftPNP2
{
	public class SwiftPNP2ContentReader
	{
		private DataPDU _xmlV2 = null;
		private string _nature;
		private bool _isTransmissionReport = false;
		private string _fileFormat;
		private string _senderBIC;
		private string _receiverBIC;
		private string _status;

        public SwiftPNP2ContentReader() 
		{
		}

		public void LoadXml(string xmlFilename)
		{
			try
			{
				// Lecture du contenu de xmlFilename
				XmlSerializer mySerializer = new XmlSerializer(typeof(DataPDU));
				using (FileStream myFileStream = new FileStream(xmlFilename, FileMode.Open, FileAccess.Read, FileShare.Read))
				{
					TextReader myReader = new StreamReader(myFileStream);
					_xmlV2 = (DataPDU)mySerializer.Deserialize(myReader);
				}
				this.GetProperties();
			}
			catch (Exception exc)
			{
				// XmlSerializer reports parse errors as an exception whose inner exception holds
				// the detail, so both messages are joined into one plain Exception; errors without
				// an inner exception are rethrown unchanged.
				if (exc.InnerException != null) throw new Exception(exc.Message + "\r\n" + exc.InnerException.Message);
				else throw;
			}
		}

		public void GetProperties()
		{
			// Only this flag is reset on each call; fields that a branch does not assign keep
			// their values from any earlier load, and an item of none of the four types changes
			// nothing else.
			_isTransmissionReport = false;
			if (_xmlV2 != null)
			{
				// Compares exact runtime types, so a subclass of one of these types matches no
				// branch; the header and its item must be present.
				Type t = _xmlV2.Header.Item.GetType();
				if (t == typeof(TransmissionReport))
				{
					_nature = "TR";
					_isTransmissionReport = true;
                    TransmissionReport myTransmissionReport = _xmlV2.Header.Item as TransmissionReport;
					_fileFormat = myTransmissionReport.Message.MessageIdentifier;
					// X1 of the full name is read as the BIC, which is where the content writer
					// stores the SenderBIC or ReceiverBIC parameter; without a full name the BIC
					// is null.
					_receiverBIC = myTransmissionReport.Message.Receiver.FullName != null ? myTransmissionReport.Message.Receiver.FullName.X1 : null;
					_senderBIC = myTransmissionReport.Message.Sender.FullName != null ? myTransmissionReport.Message.Sender.FullName.X1 : null;
					this.SenderReference = myTransmissionReport.SenderReference;
					_status = myTransmissionReport.NetworkDeliveryStatus.ToString();
				}
				else if (t == typeof(DeliveryNotification))
				{
					_nature = "DN";
                    DeliveryNotification myDeliveryNotification = _xmlV2.Header.Item as DeliveryNotification;
					_fileFormat = myDeliveryNotification.MessageIdentifier;
					_receiverBIC = myDeliveryNotification.Receiver.FullName != null ? myDeliveryNotification.Receiver.FullName.X1 : null;
					// A delivery notification is given no sender here, so SenderBIC is empty
					// rather than null.
					_senderBIC = "";
					_status = myDeliveryNotification.ReceiverDeliveryStatus.ToString();
					this.UserReference = myDeliveryNotification.InterfaceInfo.UserReference;
				}
				else if (t == typeof(DeliveryReport))
				{
					_nature = "DR";
                    DeliveryReport myDeliveryReport = _xmlV2.Header.Item as DeliveryReport;
					_fileFormat = myDeliveryReport.Message.MessageIdentifier;
					_senderBIC = myDeliveryReport.Message.Sender.FullName != null ? myDeliveryReport.Message.Sender.FullName.X1 : null;
					_receiverBIC = myDeliveryReport.Message.Receiver.FullName != null ? myDeliveryReport.Message.Receiver.FullName.X1 : null;
					_status = myDeliveryReport.ReceiverDeliveryStatus.ToString();
					this.SenderReference = myDeliveryReport.SenderReference;
					this.UserReference = myDeliveryReport.Message.InterfaceInfo.UserReference;
				}
				else if (t == typeof(Message))
				{
					_nature = "ME";
                    Message myMessage = _xmlV2.Header.Item as Message;
					_fileFormat = myMessage.MessageIdentifier;
					_senderBIC = myMessage.Sender.FullName != null ? myMessage.Sender.FullName.X1 : null;
					_receiverBIC = myMessage.Receiver.FullName != null ? myMessage.Receiver.FullName.X1 : null;
					this.SenderReference = myMessage.SenderReference;
					this.UserReference = myMessage.InterfaceInfo.UserReference;
				}
			}
		}

		#region PROPERTIES
		public string Nature
		{
			get { 
				return _nature; 
			}
		}
		public bool IsTransmissionReport
		{
			get { 
				return _isTransmissionReport; 
			}
		}
		public string FileFormat
		{
			get { 
				return _fileFormat; 
			}
		}
		public string SenderBIC
		{
			get { 
				return _senderBIC; 
			}
		}
		public string ReceiverBIC
		{
			get { 
				return _receiverBIC; 
			}
		}
		public string SenderReference { get; set; }
		public string UserReference { get; set; }
		public string Status
		{
			get { 
				return _status; 
			}
		}
		#endregion
	}
}
