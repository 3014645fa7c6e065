/*
 * Feeds input to a parser and sends output calls to a writer, opening the output lazily the first
 * time something is written. Input is either held text or a file or stream read in chunks. Named
 * option requests are routed to the parser, the writer or local flags, and unmatched names fall
 * through to the base class. Parser events are passed on to an optional listener, and they are
 * dropped when there is none. ProcessAsync resets the per-run state and restarts the writer's
 * document; the constructor runs it once, synchronously.
 */
using System;
using System.IO;
using System.Text;
using System.Threading.Tasks;

namespace CloudStorage
{
	internal sealed partial class MarkupProcessor : CharsetHolder, IMarkupProcessor, IProcessingOptions
	{
		/// <summary>
		/// Receives every input chunk and answers most option queries; it is built with this
		/// instance as its host.
		/// </summary>
		private XmlTextParser parser = null;

		private OutputWriter writer = null;

		private bool overwrite = false;

		/// <summary>
		/// Reset on each run; it decides whether a declaration is written and supplies its version,
		/// standalone value and encoding.
		/// </summary>
		private FormatSettings formatSettings = new FormatSettings();

		private string inputText = "";

		private StringBuilder builder = new StringBuilder();

		private string inputFile = "";

		private string outputFile = "";

		/// <summary>
		/// Set on each read: true when the file stream was opened here, otherwise a copy of
		/// closeInputStreamAfterProcess.
		/// </summary>
		private bool closeInput = false;

		private IAuthMethod inputStream = null;

		private IAuthMethod outputStream = null;

		/// <summary>
		/// Caller-supplied input streams are closed after reading unless this is turned off through
		/// the CloseInputStreamAfterProcess option.
		/// </summary>
		private bool closeInputStreamAfterProcess = true;

		private bool closeOutputStream = true;

		/// <summary>
		/// Guards PrepareOutputAsync so output setup and the declaration happen only once per
		/// document; ProcessAsync and PrepareAsync clear it.
		/// </summary>
		private bool outputStarted = false;

		private bool includeXmlDeclaration = true;

		private IProcessingListener listener = null;

		/// <summary>
		/// The listener is kept only if it implements IProcessingListener; otherwise every Notify
		/// call does nothing.
		/// </summary>
		public MarkupProcessor(object listenerObject, object owner)
			: base(owner)
		{
			if (listenerObject is IProcessingListener)
			{
				listener = (IProcessingListener)listenerObject;
			}
			parser = new XmlTextParser(this, owner);
			writer = new OutputWriter(this, owner);
			try
			{
				// An ApiException raised by the initial reset is caught, so construction still
				// completes.
				AsyncHelper.RunSync(ProcessAsync());
			}
			catch (ApiException)
			{
			}
		}

		/// <summary>
		/// The same flag goes to the parser and the writer before the base class gets it.
		/// </summary>
		public override void Configure(bool value)
		{
			parser.Configure(value);
			writer.Configure(value);
			base.Configure(value);
		}

		public void Begin(bool value)
		{
			parser.jp(value);
		}

		public void SetInputText(string text)
		{
			inputText = text;
		}

		public string GetOutputText()
		{
			return StringUtil2.RawString(writer.GetOutput());
		}

		public int GetErrorCount()
		{
			return parser.iQ();
		}

		public ObjectList2 GetDocument()
		{
			return parser.iH();
		}

		public string GetInputName()
		{
			return parser.id();
		}

		public string GetLastToken()
		{
			return parser.iL();
		}

		public string GetIndent()
		{
			return parser.iC();
		}

		public void SetNamespace(string value)
		{
			parser.jz(value);
		}

		public string GetPrefix()
		{
			return parser.iF();
		}

		public string GetNamespace()
		{
			return parser.iX();
		}

		public async Task ProcessAsync()
		{
			inputText = "";
			builder = new StringBuilder();
			inputFile = "";
			outputFile = "";
			formatSettings.Reset();
			overwrite = false;
			closeInput = false;
			outputStarted = false;
			includeXmlDeclaration = true;
			await parser.@is();
			writer.StartDocument();
		}

		public async Task ReadInputAsync()
		{
			TextReader reader;
			char[] buffer;
			int size;
			string text;
			// With no stream and no file name, the held text goes to the parser in one call, and
			// parser.@is() is not called first, unlike the file and stream path.
			if (inputStream == null && GetLength(inputFile) <= 0)
			{
				await parser.jM(inputText);
				return;
			}
			try
			{
				await parser.@is();
				// A file name takes precedence over a stream set through SetSourceAsync, and a
				// file opened here is always closed afterwards.
				if (GetLength(inputFile) > 0)
				{
					inputStream = new FileUploadStream(inputFile);
					closeInput = true;
				}
				else
				{
					closeInput = closeInputStreamAfterProcess;
				}
				reader = CollectionUtil.OpenReader(inputStream, awn.GetCharset());
				// The buffer holds 131072 characters, and each read passes only the filled part.
				// For example, a 200000-character input arrives as chunks of 131072 and 68928.
				buffer = new char[131072];
				while ((size = await reader.ReadAsync(buffer, 0, buffer.Length)) > 0)
				{
					text = new string(buffer, 0, size);
					await parser.jM(text);
				}
			}
			catch (IOException ex)
			{
				// Read failures become error 305 naming the file; the name is empty when the input
				// was a stream.
				throw new ApiException(305, "Can't read file \"" + inputFile + "\": " + ApiException.ErrorMessage(ex));
			}
			finally
			{
				// Errors from closing are ignored. Clearing inputStream means a later read with no
				// file and no new stream falls back to inputText.
				if (closeInput && inputStream != null)
				{
					try
					{
						inputStream.CloseStream();
					}
					catch (IOException)
					{
					}
					inputStream = null;
				}
			}
		}

		/// <summary>
		/// Ends the writer's document and clears outputStarted, so the next write sets up the
		/// output again and may write another declaration.
		/// </summary>
		public async Task PrepareAsync()
		{
			await writer.EndDocument();
			outputStarted = false;
		}

		/// <summary>
		/// Each write method calls PrepareOutputAsync first, so whichever write runs first triggers
		/// output setup.
		/// </summary>
		public async Task CopyFileAsync(string sourcePath, string destinationPath)
		{
			await PrepareOutputAsync();
			await writer.StartElement(sourcePath, destinationPath);
		}

		public async Task FinishAsync()
		{
			await PrepareOutputAsync();
			await writer.EndElement();
		}

		public async Task WriteValueAsync(string name, string value, string extra)
		{
			await PrepareOutputAsync();
			await writer.WriteElement(name, value, extra);
		}

		public async Task AppendTextAsync(string text)
		{
			await PrepareOutputAsync();
			await writer.WriteText(text);
		}

		public async Task ProcessTextAsync(string name)
		{
			await PrepareOutputAsync();
			await writer.WriteCData(name);
		}

		public async Task ProcessFileAsync(string name, string value, string option)
		{
			await PrepareOutputAsync();
			await writer.WriteAttribute(name, value, option);
		}

		public async Task ParseAsync(string name)
		{
			await PrepareOutputAsync();
			await writer.WriteComment(name);
		}

		public async Task LoadAsync(string name)
		{
			await PrepareOutputAsync();
			await writer.WriteRaw(name);
		}

		public async Task ExportAsync(string name)
		{
			throw new ApiException(702, "Not yet implemented.");
		}

		public async Task EnableAsync()
		{
			parser.jf(true);
		}

		public async Task DisableAsync()
		{
			parser.jf(false);
		}

		public async Task ConvertAsync(string text)
		{
			throw new ApiException(702, "Not yet implemented.");
		}

		public async Task ApplyAsync(string name)
		{
			await parser.jy(name);
		}

		public async Task QueryAsync(string name)
		{
			await parser.jC(name);
		}

		/// <summary>
		/// Used by ReadInputAsync only when no input file name is set.
		/// </summary>
		public async Task SetSourceAsync(IAuthMethod source)
		{
			inputStream = source;
		}

		/// <summary>
		/// Applied to the writer at the next output setup.
		/// </summary>
		public async Task SetPendingSourceAsync(IAuthMethod source)
		{
			outputStream = source;
		}

		public async Task<bool> IsValidAsync(string name)
		{
			return parser.jn(name);
		}

		public async Task<bool> IsOptionAsync(string name)
		{
			return parser.jd(name);
		}

		public async Task<string> GetOptionAsync(string name)
		{
			return parser.jR(name);
		}

		public async Task FlushAsync()
		{
			await parser.it();
		}

		/// <summary>
		/// For matched names, a query returns the current value through string concatenation, so a
		/// bool gives "True" or "False", and a set returns an empty string. The first six names are
		/// handled by the parser's own option routine.
		/// </summary>
		protected internal override async Task<string> ProcessOptionAsync(CommandRequest request)
		{
			string text;
			if (request.Matches("HTMLComments") || request.Matches("ErrorOnEmptyAttr") || request.Matches("CheckPendingException") || request.Matches("CurrentElementOffset") || request.Matches("ValidateLessThanSign") || request.Matches("AllowReservedCharacters"))
			{
				text = await parser.ProcessOptionAsync(request);
				return text;
			}
			if (request.Matches("IgnoreBadAttributePrefixes"))
			{
				if (request.IsQuery())
				{
					return "" + parser.W();
				}
				parser.jx(request.GetBool());
				return "";
			}
			if (request.Matches("IgnoreBadElementPrefixes"))
			{
				if (request.IsQuery())
				{
					return "" + parser.a();
				}
				parser.jj(request.GetBool());
				return "";
			}
			if (request.Matches("CacheContent"))
			{
				if (request.IsQuery())
				{
					return "" + parser.iK();
				}
				parser.jK(request.GetBool());
				return "";
			}
			if (request.Matches("ResolveXPathOnSet"))
			{
				if (request.IsQuery())
				{
					return "" + parser.g();
				}
				parser.S(request.GetBool());
				return "";
			}
			// A query always returns an empty string here.
			if (request.Matches("CustomNamespace"))
			{
				if (request.IsQuery())
				{
					return "";
				}
				parser.n(request.GetValue());
				return "";
			}
			if (request.Matches("PreserveWhitespace"))
			{
				if (request.IsQuery())
				{
					return "" + parser.v();
				}
				parser.H(request.GetBool());
				return "";
			}
			// Only a set is matched: the value is passed to parser.jn and its result is returned.
			if (request.Matches("HasXPath") && !request.IsQuery())
			{
				return "" + parser.jn(request.GetValue());
			}
			if (request.Matches("AllowLeadingDigit"))
			{
				if (request.IsQuery())
				{
					return "" + parser.iu();
				}
				parser.jL(request.GetBool());
				return "";
			}
			if (request.Matches("FlushOnEOL"))
			{
				if (request.IsQuery())
				{
					return "" + parser.iB();
				}
				parser.ju(request.GetBool());
				return "";
			}
			// XContents and RawText answer queries only; a set falls through to the base class.
			if (request.Matches("XContents") && request.IsQuery())
			{
				return parser.ij();
			}
			if (request.Matches("CloseInputStreamAfterProcess"))
			{
				if (request.IsQuery())
				{
					return "" + closeInputStreamAfterProcess;
				}
				closeInputStreamAfterProcess = request.GetBool();
				return "";
			}
			if (request.Matches("CloseStream") || request.Matches("CloseOutputStreamAfterProcess"))
			{
				if (request.IsQuery())
				{
					return "" + closeOutputStream;
				}
				closeOutputStream = request.GetBool();
				return "";
			}
			if (request.Matches("QuoteChar"))
			{
				if (request.IsQuery())
				{
					return "" + writer.GetQuote();
				}
				// Only the first character of the value is used, so an empty value throws
				// IndexOutOfRangeException.
				writer.SetQuote(request.GetValue()[0]);
				return "";
			}
			if (request.Matches("EOL"))
			{
				if (request.IsQuery())
				{
					return "" + writer.GetEol();
				}
				writer.SetEol(request.GetValue());
				return "";
			}
			if (request.Matches("IncludeXMLDeclaration"))
			{
				if (request.IsQuery())
				{
					return "" + includeXmlDeclaration;
				}
				includeXmlDeclaration = request.GetBool();
				return "";
			}
			if (request.Matches("Indent"))
			{
				if (request.IsQuery())
				{
					return "" + writer.GetIndent();
				}
				writer.SetIndent(request.GetValue());
				return "";
			}
			if (request.Matches("ExtraSpaceChars"))
			{
				if (request.IsQuery())
				{
					return "" + parser.ig();
				}
				parser.jB(request.GetValue());
				return "";
			}
			if (request.Matches("ExtraNameChars"))
			{
				if (request.IsQuery())
				{
					return "" + parser.im();
				}
				parser.ja(request.GetValue());
				return "";
			}
			// A set does nothing beyond returning an empty string.
			if (request.Matches("Offset"))
			{
				if (request.IsQuery())
				{
					return "" + parser.iW();
				}
				return "";
			}
			if (request.Matches("IncludeElementPrefix"))
			{
				if (request.IsQuery())
				{
					return "" + parser.p();
				}
				parser.K(request.GetBool());
				return "";
			}
			if (request.Matches("DisableEvalEntityEvent"))
			{
				if (request.IsQuery())
				{
					return "" + parser.K();
				}
				parser.a(request.GetBool());
				return "";
			}
			if (request.Matches("FireAttributeEvent"))
			{
				if (request.IsQuery())
				{
					return "" + parser.e();
				}
				parser.p(request.GetBool());
				return "";
			}
			if (request.Matches("StringProcessingOptions"))
			{
				if (request.IsQuery())
				{
					return "" + parser.H();
				}
				// Unlike the boolean options, this one takes an integer.
				parser.T(request.GetInt());
				return "";
			}
			if (request.Matches("RawText") && request.IsQuery())
			{
				return parser.F();
			}
			text = await base.ProcessOptionAsync(request);
			return text;
		}

		private async Task PrepareOutputAsync()
		{
			if (!outputStarted)
			{
				// If Overwrite is false and fileInfo.Y() holds, setup stops with error 304 before
				// anything is written.
				if (GetLength(outputFile) > 0)
				{
					FileInfo fileInfo = new FileInfo(outputFile);
					if (!overwrite && fileInfo.Y())
					{
						throw new ApiException(304, "OutputFile already exists and Overwrite is False.");
					}
				}
				// The file, stream and close flag are pushed to the writer on every setup, so
				// changes made between documents take effect on the next one.
				writer.SetOutputFile(outputFile);
				writer.SetOutputStream(outputStream);
				writer.SetCloseStream(closeOutputStream);
				// The declaration is written only when the settings are not omitted and
				// IncludeXMLDeclaration is true. The standalone flag is true when the standalone
				// string is non-empty.
				if (!formatSettings.IsOmitted() && includeXmlDeclaration)
				{
					await writer.WriteDeclaration(formatSettings.GetVersion(), !StringUtil2.IsNullOrEmpty(formatSettings.GetStandalone()), formatSettings.GetEncoding());
				}
				// Set last, so after an error 304 the flag stays false and the next write tries
				// setup again.
				outputStarted = true;
			}
		}

		/// <summary>
		/// Each Notify method passes its arguments to the listener when one exists.
		/// </summary>
		public void NotifyStarted(string name)
		{
			if (listener != null)
			{
				listener.S(name);
			}
		}

		public void NotifyAttribute(string name, string value)
		{
			if (listener != null)
			{
				listener.c(name, value);
			}
		}

		public void NotifyComment(string text)
		{
			if (listener != null)
			{
				listener.b(text);
			}
		}

		public void NotifyText(string text)
		{
			if (listener != null)
			{
				listener.q(text);
			}
		}

		public void NotifyList(string name, string[] values)
		{
			if (listener != null)
			{
				listener.p(name, values);
			}
		}

		public void NotifyElement(string name, string prefix, string uri, bool flag)
		{
			if (listener != null)
			{
				listener.i(name, prefix, uri, flag);
			}
		}

		public void NotifyDeclaration(string name, string prefix, string uri, bool flag)
		{
			if (listener != null)
			{
				listener.v(name, prefix, uri, flag);
			}
		}

		public void NotifyCdata(string text)
		{
			if (listener != null)
			{
				listener.K(text);
			}
		}

		public void NotifyProcessingInstruction(string text)
		{
			if (listener != null)
			{
				listener.o(text);
			}
		}

		public void NotifyPrefixed(string prefix, string uri)
		{
			if (listener != null)
			{
				listener.v(prefix, uri);
			}
		}

		public void NotifyEntityReference(string name)
		{
			if (listener != null)
			{
				listener.m(name);
			}
		}

		/// <summary>
		/// Without a listener, errors reported here are dropped.
		/// </summary>
		public override void FireError(int code, string description)
		{
			if (listener != null)
			{
				listener.m(code, description);
			}
		}

		public void NotifyWarning(string text)
		{
			if (listener != null)
			{
				listener.j(text);
			}
		}
	}
}
