/*
 * Appends timestamped trace text and hex dumps to a file, in one of two file-handling modes. In
 * WriteAndStayOpen mode the Activate setter opens the file once and keeps the stream in _file; in
 * WriteAndClose mode each private write opens, flushes and closes the file itself. The public
 * WriteLine overloads build a header and pass text to _writeInFile, or to _writeBlockInFile for
 * lines too long for one block. Failures inside the two private writers are swallowed, so a failed
 * write does not reach the caller.
 */
using System;
using System.IO;
using System.Text;

namespace Sage.Eb.SwiftPNP2
{
	/// <summary>
	/// Gestion du fichier de trace.
	/// </summary>
	public class Traces
	{
		private string _fileName;
		private FileAccessWrite _typeAccess;
		private FileStream _file;
		private bool _activateTrace;
		/// <summary>
		/// Lines longer than this many characters are written in chunks of this size.
		/// </summary>
		private const int _blockSize = 2048;
		private byte[] _blockBuffer;
		private byte[] _bufferCRLF;

		public bool Activate
		{
			get { return _activateTrace;}
			set
			{
				// Only the stay-open mode touches the stream here; if opening fails the trace
				// stays inactive instead of throwing.
				if (_typeAccess == FileAccessWrite.WriteAndStayOpen)
				{
					if (value == true)
					{
						try
						{
							_file = new FileStream(_fileName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite);
						}
						catch (Exception)
						{
							value = false;
						}
					}
					else
					{
						if (_file != null)
						{
							_file.Close();
							_file.Dispose();
						}
					}
				}
				_activateTrace = value;
			}
		}

		/// <summary>
		/// Constructeur
		/// </summary>
		/// <param name="fileName"></param>
		/// <param name="typeAccess"></param>
		public Traces(string fileName, FileAccessWrite typeAccess)
		{
			_fileName = fileName;
			_typeAccess  = typeAccess;
			// Sized for the worst-case UTF-8 encoding of a full block, so any 2048 characters fit.
			_blockBuffer = new byte[Encoding.UTF8.GetMaxByteCount(_blockSize)];
			_bufferCRLF = new byte[2];
			_bufferCRLF = Encoding.UTF8.GetBytes("\r\n");
			if (!String.IsNullOrEmpty(fileName))
			{
				this.Activate = true;
			}
		}
		/// <summary>
		/// Propriété
		/// </summary>
		public string FileName
		{
			get{ return (_fileName);}
			set{ _fileName = value;}
		}
		/// <summary>
		/// On ecrit le message dans le fichier de trace
		/// </summary>
		/// <param name="message"></param>
		private void _writeInFile(string message, params object[] args)
		{
			try
			{
				// In WriteAndClose mode the file is opened and closed around every write, so
				// other processes can read or rotate it between writes.
				if (_typeAccess == FileAccessWrite.WriteAndClose)
				{
					_file = new FileStream(_fileName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite);
				}
				// Without an open stream the message is dropped silently.
				if(_file==null)return ;

				// Arguments are applied only when given, so text containing braces is written as
				// is when no arguments are passed.
				string echo = (args == null || args.Length == 0) ? message : String.Format(message, args);

				Byte[] info = Encoding.UTF8.GetBytes(echo);
				_file.Write(info, 0, info.Length);
				/// On force le vidage du tampon ...
				_file.Flush();
				if (_typeAccess == FileAccessWrite.WriteAndClose)
				{
					_file.Close(); _file.Dispose(); _file = null;
				}
			}
			catch
			{
			}
		}
		/// <summary>
		/// On ecrit le bloc trace lineBuffer dans le fichier de trace
		/// </summary>
		/// <param name="strTrace"></param>
		private void _writeBlockInFile(string strTrace)
		{
			try
			{
				if (_typeAccess == FileAccessWrite.WriteAndClose)
				{
					_file = new FileStream(_fileName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite);
				}
				if(_file==null)return ;

				int strLen = strTrace.Length;
				int Start = 0;
				while (Start < strLen)
				{
					// Takes at most _blockSize characters per pass: a 5000-character line becomes
					// chunks of 2048, 2048 and 904, each followed by CRLF.
					int count = _blockSize > strLen-Start ? strLen-Start : _blockSize;
					int nbBytes = Encoding.UTF8.GetBytes(strTrace, Start, count, _blockBuffer, 0);
					_file.Write(_blockBuffer, 0, nbBytes);
					_file.Write(_bufferCRLF, 0, _bufferCRLF.Length);
					_file.Flush();
					Start += count;
				}
				if (_typeAccess == FileAccessWrite.WriteAndClose)
				{
					_file.Close(); _file.Dispose(); _file = null;
				}
			}
			catch
			{
			}
		}

		#region Methodes d'acces publiques ...

		/// <summary>
		/// WriteLineWithoutHead
		/// </summary>
		/// <param name="label"></param>
		public void WriteLineWithoutHead(string label, string donnee, params object[] args)
		{
			if (!_activateTrace)return ;

				// The label is not written; only the formatted data goes to the file, with no
				// timestamp or line break.
				this._writeInFile(donnee, args);
		}
		/// <summary>
		/// WriteLine
		/// </summary>
		/// <param name="label"></param>
		public void WriteLine(string label, params object[] args)
		{

			if (!_activateTrace)return ;

			string strLabel = (args == null || args.Length == 0) ? label : String.Format(label, args);

			// The header is two line breaks then [HH:mm:ss.fff][Information][][label], e.g.
			// [14:05:09.123] for the time part.
			string messageLog = DateTime.Now.ToString("\r\n\r\n[HH:mm:ss.fff]")
				+ "[" + "Information"
				+ "]" + "[" + ""
				+ "]" + "[" + strLabel
				+ "]\r\n";
			this._writeInFile(messageLog);
		}
		/// <summary>
		/// WriteLine
		/// </summary>
		/// <param name="label"></param>
		public void WriteLine(string label, string donnee, params object[] args)
		{
			if (!_activateTrace)return ;

			if (String.IsNullOrEmpty(donnee)) return ;
			
			// The length bracket counts the unformatted data, before any arguments are applied.
			string messageLog = DateTime.Now.ToString("\r\n\r\n[HH:mm:ss.fff]")
				+ "[" + "Information"
				+ "]" + "[" + donnee.Length.ToString()
				+ "]" + "[" + label
				+ "]\r\n";
			// Ajout des parametres
			messageLog += (args == null || args.Length == 0) ? donnee : String.Format(donnee, args);
			// Split ligne à ligne (séparateur "\r\n")
			String [] blockTrace = messageLog.Split(new char[]{'\r','\n'},StringSplitOptions.RemoveEmptyEntries);
			// Splitting on CR and LF with empty entries removed drops blank lines, including the
			// two that start the header, and each remaining line is written with its own CRLF.
			foreach (string strBlock in blockTrace)
			{
				if (strBlock.Length > _blockSize)
				{
					this._writeBlockInFile(strBlock);
				}
				else
				{
					this._writeInFile(strBlock + "\r\n");
				}
			}
		}
		/// <summary>
		/// WriteLine
		/// </summary>
		/// <param name="label"></param>
		public void WriteLine(string label, byte[] tabDonnee)
		{

			char car;
			string messageLog = "";
			if (!_activateTrace)return ;

			messageLog = DateTime.Now.ToString("\r\n\r\n[HH:mm:ss.fff]")
				+ "[" + "Information"
				+ "]" + "[" + tabDonnee.Length.ToString()
				+ "]" + "[" + label
				+ "]\r\n";

			int tailleBuff = tabDonnee.Length;

			string donneeHexa	= "";
			string donneeTexte	= "";
			byte unChar;


			// Only the first 20000 bytes are dumped, while the header still shows the full length.
			tailleBuff = tailleBuff > 20000 ? 20000 : tailleBuff; 


			for(int i=0;i<tailleBuff;i++)
			{
				unChar = tabDonnee[i];
				car=Convert.ToChar(unChar);

				donneeHexa += " "+ unChar.ToString("X2");
				// Control bytes, 0x85 and characters that char.IsSymbol reports are shown as dots
				// in the text column.
				if(char.IsSymbol(car) || unChar < 32 || unChar == 0x85)
				{
					donneeTexte +=".";
				}
				else
				{
					donneeTexte +=car.ToString();
				}

				// A row is closed every 16 bytes: 16 entries of " XX" make 48 hex characters,
				// followed by a space and the text column.
				if(i%16==15)
				{
					messageLog+=donneeHexa+" "+donneeTexte+"\r\n";
					donneeHexa	= "";
					donneeTexte	= "";
				}
			}
			// The last partial row is padded to at least 30 characters before its text column.
			donneeHexa=donneeHexa.PadRight(30);  
			messageLog+=donneeHexa+" "+donneeTexte+"\r\n";

			this._writeInFile(messageLog);
		}
		#endregion
	}
}
