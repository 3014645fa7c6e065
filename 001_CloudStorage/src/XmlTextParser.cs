/*
 * Parses XML or HTML-like markup incrementally, and can build a DOM tree of it. Each append adds
 * text to the Chars buffer, and then Scan or ScanAsync runs a character-driven state machine from
 * `position` to the new end of the buffer. When input runs out in the middle of a token, the
 * machine returns and keeps its state, so the next append carries on from there. Finished tokens
 * go out as events to an optional IMarkupProcessor handler. When buildDom is set, XmlNode objects
 * are also linked under Root and Current, and FindNode and SelectXPath later walk that tree.
 * Strict mode tracks open elements in ElementStack, nameStack and namespaceScope, so end tags must
 * match and prefixes must resolve. Finish checks the end state, and Reset clears everything for
 * reuse.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
namespace CloudStorage {
  internal sealed partial class XmlTextParser : CharsetHolder {
    /// <summary>
    /// Holds one level of namespace declarations per open element. StartElementName pushes a level
    /// and EndElement pops it, but only in strict mode. Lookups here decide the URIs for element
    /// and attribute prefixes.
    /// </summary>
    private NamespaceScope namespaceScope;
    private string extraNameChars;
    private string extraWhitespaceChars;
    /// <summary>
    /// One-entry cache for FindNode, keyed by the path text. Appending text, RemoveNode and Reset
    /// clear the key. StartElement also clears it when the cached path had found nothing, so the
    /// new node can still be found.
    /// </summary>
    private XmlNode cachedXPathNode;
    private string cachedXPath;
    /// <summary>
    /// rawStart/rawEnd mark the span of raw input that has been consumed. After each emitted
    /// construct, rawStart moves up to rawEnd. Compact treats everything before rawStart as
    /// disposable.
    /// </summary>
    private int rawStart;
    private int rawEnd;
    /// <summary>
    /// Number of characters Compact has removed from the front of Chars. Adding it to a buffer
    /// index gives an offset into the whole input.
    /// </summary>
    private int bufferOffset;
    /// <summary>
    /// Span of pending character data that FlushText has not yet reported. All these offsets index
    /// into Chars, so Compact must rebase them whenever it trims the buffer.
    /// </summary>
    private int textStart;
    private int textEnd;
    /// <summary>
    /// Span of the current name, attribute value, comment, declaration or end-tag name.
    /// </summary>
    private int tokenStart;
    private int tokenEnd;
    /// <summary>
    /// Span of an entity name between '&amp;' and the character that ends it.
    /// </summary>
    private int entityStart;
    private int entityEnd;
    /// <summary>
    /// Index of the '&lt;' that opened the current tag. It becomes the node's start offset, and for
    /// an end tag it marks where the element's content ends.
    /// </summary>
    private int elementStart;
    /// <summary>
    /// Interns names sliced from the buffer. ResetState replaces it with a fresh instance.
    /// </summary>
    private NameAtomizer nameAtomizer = null;
    private string elementName = null;
    private string attributeName = null;
    /// <summary>
    /// Input buffer that every offset field indexes. With cacheContent on it keeps the whole
    /// document; otherwise its consumed prefix is trimmed before each append.
    /// </summary>
    protected internal StringBuilder Chars = null;
    /// <summary>
    /// Turns on tag balancing, namespace resolution and stricter character checks, unless
    /// allowReservedCharacters relaxes the checks. SetBuildDom(true) turns it on.
    /// </summary>
    private bool strict = false;
    private bool buildDom = false;
    /// <summary>
    /// When false, Compact trims Chars before each append. Node offsets then no longer point into
    /// the buffer, so GetElementXml and GetContentXml return "".
    /// </summary>
    private bool cacheContent = true;
    private bool validateLessThanSign = true;
    private bool allowReservedCharacters = false;
    /// <summary>
    /// In state 31, lets extra dashes and whitespace follow "--" inside a comment.
    /// </summary>
    private bool htmlComments = false;
    /// <summary>
    /// Names of open elements, used only in strict mode. EndElement requires the closing name to
    /// equal the top entry, and Finish requires the stack to be empty.
    /// </summary>
    protected internal ObjectList2 ElementStack = null;
    /// <summary>
    /// Namespace declarations gathered for the tag being parsed. The list is handed to the XmlNode,
    /// and SelectXPath points it at the selected node's list.
    /// </summary>
    protected internal ObjectList2 Namespaces = null;
    private bool collectNamespaces = true;
    private string currentXPath = "";
    /// <summary>
    /// When true, SelectXPath stores the path that the node reports for itself, not the text the
    /// caller passed.
    /// </summary>
    private bool resolveXPathOnSet = true;
    /// <summary>
    /// Attributes of the tag being parsed. Scan gives it a new list at every '&lt;' (unless
    /// attributes are streamed), because the previous list may now belong to a DOM node.
    /// SelectXPath points it at a node's list, and GetAttribute reads it.
    /// </summary>
    protected internal ObjectList2 Attributes = null;
    protected internal XmlNode Root = null;
    protected internal XmlNode Current = null;
    /// <summary>
    /// Bit 1 ignores unknown attribute prefixes and bit 2 ignores unknown element prefixes, so the
    /// default of 3 enables both. When a bit is set, an unknown prefix is reported through
    /// FireError and parsing continues; when clear, the parser throws.
    /// </summary>
    private int prefixFlags = 3;
    /// <summary>
    /// In text state, each '\n' flushes the text ahead of it with FlushText(3). Character data is
    /// then delivered line by line and does not wait for the next tag.
    /// </summary>
    private bool flushOnNewLine = true;
    /// <summary>
    /// Set by an opening SCRIPT tag, compared without regard to case. While it is set, state 1
    /// rescans any '&lt;' followed by a name as plain text, until a matching end tag clears it.
    /// </summary>
    private bool inScript = false;
    private bool preserveWhitespace = false;
    /// <summary>
    /// Makes GetAttribute throw error 107 for a missing name; otherwise it returns "".
    /// </summary>
    private bool errorOnEmptyAttr = false;
    /// <summary>
    /// Index in Chars of the next character to scan. Between appends it sits at the end of the
    /// buffer, so position plus the appended length is the new scan limit.
    /// </summary>
    private int position = 0;
    /// <summary>
    /// Collects the pieces of an attribute value that contains entities: the raw runs between
    /// entities plus each resolved entity. GetAttributeValue appends the final raw run.
    /// </summary>
    private TextBuilder attributeValue = new TextBuilder();
    private bool attributeValueBuffered = false;
    private IMarkupProcessor handler = null;
    /// <summary>
    /// Current state of the scanner. 0 is text, 8 is whitespace after markup, 14 is an entity in
    /// text, 2 is just after '&lt;', 1 is a tag name, 3 is between attributes, 4 is an attribute
    /// name, 5 follows a name, 6 follows '=', 7 is an unquoted value, 11 and 12 are single- and
    /// double-quoted values, and 15 to 17 are entities inside them. 13, 29 and 18 cover end tags,
    /// 21 processing instructions, 22 "&lt;!", 19, 20, 30 and 31 comments, 23 with 26 to 28
    /// declarations, and 25 and 24 sections.
    /// </summary>
    private int state = 0;
    private bool checkPendingException = true;
    /// <summary>
    /// When set, SetAllowLeadingDigit marks the digits as name-start characters in this instance's
    /// class table.
    /// </summary>
    private bool allowLeadingDigit = false;
    /// <summary>
    /// When true, '&amp;' in text and in quoted attribute values stays literal and does not start
    /// an entity.
    /// </summary>
    private bool treatEntityAsText = false;
    /// <summary>
    /// When false, element names outside strict mode lose their "prefix:" before they reach the
    /// handler.
    /// </summary>
    protected internal bool KeepPrefixes = true;
    private bool disableEvalEntityEvent = false;
    /// <summary>
    /// When true, EndAttribute and EmitProcessingInstruction pass attributes to OnAttribute and do
    /// not store them in Attributes. Scan then also keeps one Attributes list and does not replace
    /// it at each '&lt;'.
    /// </summary>
    private bool streamAttributes = false;
    /// <summary>
    /// A value of 1 makes ResolveEntity decode entities even when no DOM is being built.
    /// </summary>
    private int stringProcessingOptions = 0;
    /// <summary>
    /// Filled by DetectEncodingAsync from a byte-order mark or the first bytes, and later by an
    /// encoding pseudo-attribute in a processing instruction.
    /// </summary>
    private string detectedEncoding = "";
    /// <summary>
    /// Qualified names of the open elements, pushed only in strict mode. It lets an end tag reuse
    /// the name its start tag resolved, and AddCustomNamespace fills in missing URIs here.
    /// </summary>
    private Stack<QualifiedName> nameStack = new Stack<QualifiedName>();
    /// <summary>
    /// Serializes AppendCharsAsync calls, so two concurrent chunks cannot interleave their scans
    /// over the shared offsets.
    /// </summary>
    private SemaphoreSlim parseLock = new SemaphoreSlim(1, 1);
    /// <summary>
    /// Keeps the handler only if it implements IMarkupProcessor; otherwise events have nowhere to
    /// go. Initialize must run before any parsing, because it creates the lists that ResetState
    /// clears.
    /// </summary>
    public XmlTextParser(object handler, object owner) : base(owner) {
      if (handler is IMarkupProcessor) {
        this.handler = (IMarkupProcessor)handler;
      }
      Initialize();
    }
    /// <summary>
    /// Drops the parser's references to its buffer, tree and collection objects, then lets the base
    /// class finish.
    /// </summary>
    public override void u(bool disposing) {
      ElementStack = null;
      namespaceScope = null;
      Attributes = null;
      Namespaces = null;
      nameAtomizer = null;
      Root = null;
      Current = null;
      Chars = null;
      base.u(disposing);
    }
    public void SetRoot(XmlNode root) {
      Root = root;
    }
    /// <summary>
    /// Reads or writes a setting by name. A query returns the current value as text, and a set
    /// applies the request's value and returns "". A name not handled here, or a request form a
    /// branch does not answer, falls through to the base implementation.
    /// </summary>
    protected internal override async Task<string> G(CommandRequest request) {
      if (request.Matches("IgnoreBadAttributePrefixes")) {
        if (request.IsQuery()) {
          return GetIgnoreBadAttributePrefixes().ToString() ?? "";
        }
        else {
          SetIgnoreBadAttributePrefixes(request.GetBool());
          return "";
        }
      }
      if (request.Matches("IgnoreBadElementPrefixes")) {
        if (request.IsQuery()) {
          return GetIgnoreBadElementPrefixes().ToString() ?? "";
        }
        else {
          SetIgnoreBadElementPrefixes(request.GetBool());
          return "";
        }
      }
      if (request.Matches("CacheContent")) {
        if (request.IsQuery()) {
          return GetCacheContent().ToString() ?? "";
        }
        else {
          SetCacheContent(request.GetBool());
          return "";
        }
      }
      if (request.Matches("DisableEvalEntityEvent")) {
        if (request.IsQuery()) {
          return GetDisableEvalEntityEvent().ToString() ?? "";
        }
        else {
          SetDisableEvalEntityEvent(request.GetBool());
          return "";
        }
      }
      if (request.Matches("HTMLComments")) {
        if (request.IsQuery()) {
          return htmlComments.ToString() ?? "";
        }
        else {
          htmlComments = request.GetBool();
          return "";
        }
      }
      if (request.Matches("ResolveXPathOnSet")) {
        if (request.IsQuery()) {
          return resolveXPathOnSet.ToString() ?? "";
        }
        else {
          resolveXPathOnSet = request.GetBool();
          return "";
        }
      }
      if (request.Matches("CustomNamespace")) {
        if (request.IsQuery()) {
          return "";
        }
        else {
          AddCustomNamespace(request.GetValue());
          return "";
        }
      }
      if (request.Matches("PreserveWhitespace")) {
        if (request.IsQuery()) {
          return preserveWhitespace.ToString() ?? "";
        }
        else {
          preserveWhitespace = request.GetBool();
          return "";
        }
      }
      if (request.Matches("ErrorOnEmptyAttr")) {
        if (request.IsQuery()) {
          return errorOnEmptyAttr.ToString() ?? "";
        }
        else {
          errorOnEmptyAttr = request.GetBool();
          return "";
        }
      }
      // Only a request that carries a path is answered here. A query form falls through to the
      // later checks and then to the base class.
      if (request.Matches("HasXPath")) {
        if (!request.IsQuery()) {
          return HasXPath(request.GetValue()).ToString() ?? "";
        }
      }
      if (request.Matches("CheckPendingException")) {
        if (request.IsQuery()) {
          return checkPendingException.ToString() ?? "";
        }
        else {
          checkPendingException = request.GetBool();
          return "";
        }
      }
      if (request.Matches("AllowLeadingDigit")) {
        if (request.IsQuery()) {
          return GetAllowLeadingDigit().ToString() ?? "";
        }
        else {
          SetAllowLeadingDigit(request.GetBool());
          return "";
        }
      }
      if (request.Matches("XContents")) {
        if (request.IsQuery()) {
          return GetContentXml();
        }
      }
      if (request.Matches("RawText")) {
        if (request.IsQuery()) {
          return GetRawText();
        }
      }
      if (request.Matches("StringProcessingOptions")) {
        if (request.IsQuery()) {
          return GetStringProcessingOptions().ToString() ?? "";
        }
        else {
          SetStringProcessingOptions(request.GetInt());
          return "";
        }
      }
      if (request.Matches("CurrentElementOffset")) {
        if (request.IsQuery()) {
          // With caching off, Compact has removed bufferOffset characters from the front, so the
          // buffer index is converted back into an input offset. For example, 4000 removed
          // characters plus elementStart 12 gives 4012.
          if (!cacheContent) return (bufferOffset + elementStart).ToString() ?? "";
          else return elementStart.ToString() ?? "";
        }
      }
      if (request.Matches("ValidateLessThanSign")) {
        if (request.IsQuery()) {
          return validateLessThanSign.ToString() ?? "";
        }
        else {
          validateLessThanSign = request.GetBool();
          return "";
        }
      }
      if (request.Matches("AllowReservedCharacters")) {
        if (request.IsQuery()) {
          if (allowReservedCharacters) return "True";
          else return "False";
        }
        else {
          allowReservedCharacters = request.GetBool();
          return "";
        }
      }
      if (request.Matches("TreatEntityAsText")) {
        if (request.IsQuery()) {
          return GetTreatEntityAsText().ToString() ?? "";
        }
        else {
          SetTreatEntityAsText(request.GetBool());
          return "";
        }
      }
      return await base.G(request);
    }
    protected internal bool GetPreserveWhitespace() {
      return preserveWhitespace;
    }
    protected internal void SetPreserveWhitespace(bool value) {
      preserveWhitespace = value;
    }
    protected internal bool GetTreatEntityAsText() {
      return treatEntityAsText;
    }
    protected internal void SetTreatEntityAsText(bool value) {
      treatEntityAsText = value;
    }
    protected internal bool GetKeepPrefixes() {
      return KeepPrefixes;
    }
    protected internal void SetKeepPrefixes(bool value) {
      KeepPrefixes = value;
    }
    protected internal bool GetDisableEvalEntityEvent() {
      return disableEvalEntityEvent;
    }
    protected internal void SetDisableEvalEntityEvent(bool value) {
      disableEvalEntityEvent = value;
    }
    protected internal bool GetStreamAttributes() {
      return streamAttributes;
    }
    protected internal void SetStreamAttributes(bool value) {
      streamAttributes = value;
    }

    protected internal int GetStringProcessingOptions() {
      return stringProcessingOptions;
    }
    protected internal void SetStringProcessingOptions(int value) {
      stringProcessingOptions = value;
    }

    /// <summary>
    /// Expects "prefix:uri" and splits at the first colon, so "a:urn:b" gives prefix "a" and URI
    /// "urn:b". A value with no colon is ignored. While elements are open, the declaration only
    /// fills in the empty URIs of open names that have this prefix. With none open, it goes into
    /// namespaceScope, where later elements can resolve it.
    /// </summary>
    public void AddCustomNamespace(string value) {
      int colon = value.IndexOf(":", StringComparison.Ordinal);
      if (colon > -1) {
        string prefix = StringUtil2.Substring(value, 0, colon);
        string uri = StringUtil2.SubstringFrom(value, colon + 1);
        NamespaceDeclaration declaration = new NamespaceDeclaration(uri, prefix);
        if (collectNamespaces) Namespaces.Add(declaration);
        int depth = nameStack.Count;
        if (depth > 0) {
          foreach (QualifiedName name in nameStack) {
            if (name.Prefix.Equals(prefix) && name.NamespaceUri.Equals("")) name.NamespaceUri = uri;
          }
        }
        else {
          namespaceScope.Declare(declaration);
        }
      }
    }
    public bool GetResolveXPathOnSet() {
      return resolveXPathOnSet;
    }
    public void SetResolveXPathOnSet(bool value) {
      resolveXPathOnSet = value;
    }

    public void SetIgnoreBadAttributePrefixes(bool value) {
      // -2 and -3 are masks that clear bit 1 and bit 2. Starting from 3, turning attribute
      // prefixes off gives 3 & -2 = 2.
      prefixFlags = value ? prefixFlags | 1 : prefixFlags & (-2);
    }
    public bool GetIgnoreBadAttributePrefixes() {
      return (prefixFlags & 1) != 0;
    }
    public void SetIgnoreBadElementPrefixes(bool value) {
      prefixFlags = value ? prefixFlags | 2 : prefixFlags & (-3);
    }
    public bool GetIgnoreBadElementPrefixes() {
      return (prefixFlags & 2) != 0;
    }

    /// <summary>
    /// These span readers slice Chars directly, so they are valid only while the buffer still holds
    /// the span. Compact may already have trimmed it away.
    /// </summary>
    public string GetRawText() {
      return Chars.ToString(rawStart, rawEnd - rawStart);
    }
    public string GetText() {
      return Chars.ToString(textStart, textEnd - textStart);
    }
    public string GetToken() {
      return Chars.ToString(tokenStart, tokenEnd - tokenStart);
    }
    /// <summary>
    /// Once a value has contained an entity, its earlier pieces are already in attributeValue, and
    /// only the raw run after the last entity is appended here. For example, "x&amp;amp;y" has
    /// already buffered "x" and "&amp;", so this call adds "y" and returns "x&amp;y".
    /// </summary>
    public string GetAttributeValue() {
      if (attributeValueBuffered) {
        if (tokenStart < tokenEnd) attributeValue.Append(Chars.ToString(tokenStart, tokenEnd - tokenStart));
        return attributeValue.GetText();
      }
      else {
        return (tokenEnd > tokenStart) ? Chars.ToString(tokenStart, tokenEnd - tokenStart) : "";
      }
    }
    public string Substring(int start, int end) {
      return Chars.ToString(start, end - start);
    }
    /// <summary>
    /// Creates the collections that ResetState later clears. They have to exist before ResetState
    /// runs.
    /// </summary>
    private void Initialize() {
      ElementStack = new ObjectList2();
      namespaceScope = new NamespaceScope();
      Attributes = new ObjectList2();
      Namespaces = new ObjectList2();
      ResetState();
    }
    /// <summary>
    /// Puts the scanner back in text state with every offset at zero, empties all trees and lists,
    /// and starts a fresh buffer and name atomizer. Settings fields keep their values.
    /// </summary>
    private void ResetState() {
      state = 0;
      inScript = false;
      elementName = "";
      attributeName = "";
      position = 0;
      elementStart = 0;
      rawStart = 0;
      rawEnd = 0;
      bufferOffset = 0;
      textStart = 0;
      textEnd = 0;
      tokenStart = 0;
      tokenEnd = 0;
      entityStart = 0;
      entityEnd = 0;
      ElementStack.Clear();
      namespaceScope.Reset();
      Root = null;
      Current = null;
      Attributes.Clear();
      Namespaces.Clear();
      nameAtomizer = new NameAtomizer();
      Chars = new StringBuilder();
      e("utf-8");
    }

    /// <summary>
    /// Searches the current attribute list in order and matches on local name only, so the first
    /// attribute with that local name wins whatever its prefix.
    /// </summary>
    internal string GetAttribute(string name) {
      for (int index = 0; index < Attributes.Count; index++) {
        XmlAttribute attribute = (XmlAttribute)Attributes[index];
        if (attribute.LocalName().Equals(name)) {
          return attribute.Value();
        }
      }
      if (errorOnEmptyAttr) throw new ApiException(107, "Attribute does not exist.");
      return "";
    }

    /// <summary>
    /// Requires a built DOM and a selected node. Removing the root clears Current, while removing
    /// any other node detaches it and selects its parent. The XPath cache is cleared because the
    /// cached node may no longer be in the tree.
    /// </summary>
    public void RemoveNode(bool removeSelf) {
      if (!buildDom || Current == null) throw new ApiException(210, "BuildDOM must have been enabled when parsing the file");
      if (removeSelf) {
        if (Current.Parent() == null) Current = null;
        else {
          XmlNode parent = Current.Parent();
          parent.RemoveChild(Current);
          Current = parent;
        }
      }
      else {
        Current.ClearChildren();
      }
      cachedXPathNode = null;
      cachedXPath = "";
    }

    public string Attr(string name) {
      return GetAttribute(name);
    }

    /// <summary>
    /// Calls the synchronous Finish(true), so it validates the end state and requires that a DOM
    /// exists when one is being built.
    /// </summary>
    public async Task FlushAsync() {
      Finish(true);
    }
    public void Flush() {
      Finish(true);
    }
    public async Task InputAsync(string text) {
      await AppendTextAsync(text);
    }
    public void Input(string text) {
      AppendText(text);
    }
    public async Task InputCharsAsync(char[] chars, int offset, int count) {
      await AppendCharsAsync(chars, offset, count);
    }

    /// <summary>
    /// Sniffs the encoding from the first bytes of the stream. A UTF-8 or UTF-32 byte-order mark is
    /// consumed and nothing more is read. Otherwise the bytes already read are kept (except a
    /// UTF-16 mark), and bytes are read up to the first '&gt;'. These are decoded with the detected
    /// charset and fed to the scanner as text, so the rest of the stream can be read with the right
    /// decoder.
    /// </summary>
    private async Task DetectEncodingAsync(IAuthMethod stream) {
      detectedEncoding = "";
      bool isUtf16 = false;
      ByteBuffer3 header = new ByteBuffer3();
      int b0 = stream.ReadByte() & 0xFF;
      int b1 = stream.ReadByte() & 0xFF;
      int b2 = stream.ReadByte() & 0xFF;
      if ((b0 == 0xEF && b1 == 0xBB && b2 == 0xBF)) {
        detectedEncoding = "UTF-8";
      }
      else {
        int b3 = stream.ReadByte() & 0xFF;
        if ((b0 == 0 && b1 == 0 && b2 == 0xFE && b3 == 0xFF)) {
          detectedEncoding = "UTF-32BE";
        }
        else if ((b0 == 0xFF && b1 == 0xFE && b2 == 0 && b3 == 0)) {
          detectedEncoding = "UTF-32LE";
        }
        else if ((b0 == 0xFE && b1 == 0xFF)) {
          detectedEncoding = "UTF-16BE";
          isUtf16 = true;
        }
        else if ((b0 == 0xFF && b1 == 0xFE)) {
          detectedEncoding = "UTF-16LE";
          isUtf16 = true;
        }
        // Only the UTF-16 marks reach this branch with a name already set. For those, the two
        // bytes after the mark already belong to the text.
        if (!StringUtil2.IsNullOrEmpty(detectedEncoding)) {
          if (!isUtf16) return;
          header.Put(new byte[] { (byte)b2, (byte)b3 });
        }
        else {
          // With no mark, "<?" encoded as UTF-16 shows the byte order through where its zero bytes
          // fall. Anything else defaults to UTF-8.
          if ((b0 == 0 && b1 == 0x3C && b2 == 0 && b3 == 0x3F)) {
            detectedEncoding = "UTF-16BE";
          }
          else if ((b0 == 0x3C && b1 == 0 && b2 == 0x3F && b3 == 0)) {
            detectedEncoding = "UTF-16LE";
          }
          else {
            detectedEncoding = "UTF-8";
          }
          header.Put(new byte[] { (byte)b0, (byte)b1, (byte)b2, (byte)b3 });
        }
        byte current = 0;
        do {
          current = (byte)(stream.ReadByte() & 0xFF);
          header.AppendByte(current);
        } while (current != 0x3E && stream.uB() > 0);
        string declaration = StringUtil2.CharsetText(header.ToArray(), detectedEncoding);
        // A UTF-16LE '>' is the byte 0x3E followed by 0x00, so the first loop stops one byte
        // early. The decoded text is then extended until it really ends with '>'.
        while (!declaration.EndsWith(">", StringComparison.Ordinal) && stream.uB() > 0) {
          header.AppendByte((byte)(stream.ReadByte() & 0xFF));
          declaration = StringUtil2.CharsetText(header.ToArray(), detectedEncoding);
        }
        await AppendTextAsync(declaration);
      }
    }

    /// <summary>
    /// Runs the sniffed header through the scanner, then reads the rest of the same stream in
    /// 4096-character chunks and appends each one. It does not call Finish, so the caller must call
    /// Flush or FlushAsync to check the end state.
    /// </summary>
    public async Task ParseStreamAsync(IAuthMethod stream) {
      try {
        await DetectEncodingAsync(stream);
        e(detectedEncoding);
        System.IO.StreamReader reader = new System.IO.StreamReader(stream, Encoding.GetEncoding(base.C()));
        char[] chunk = new char[4096];
        int count = 0;
        while ((count = await reader.ReadAsync(chunk, 0, chunk.Length)) > 0) {
          await AppendCharsAsync(chunk, 0, count);
        }
      }
      catch (System.IO.IOException ex) {
        throw new ApiException(ex, 305, ApiException.ErrorMessage(ex));
      }
    }
    /// <summary>
    /// Like ParseStreamAsync but for a file. It reads 10000-character chunks and appends them
    /// directly, compacting first when caching is off, and it does not take parseLock. It also does
    /// not call Finish. If a tree was built, the root is selected at the end.
    /// </summary>
    public async Task ParseFileAsync(string path) {
      IAuthMethod file = null;
      System.IO.TextReader reader = null;
      cachedXPath = "";
      try {
        try {
          file = new FileUploadStream(path);
          await DetectEncodingAsync(file);
          e(detectedEncoding);
          reader = CollectionUtil.OpenReader((IAuthMethod)(System.IO.Stream)new StreamAdapter(file), base.C());
          char[] chunk = new char[10000];
          int count = 0;
          while ((count = await reader.ReadAsync(chunk, 0, chunk.Length)) > 0) {
            if (cacheContent) {
              Chars.Append(chunk, 0, count);
            }
            else {
              Compact();
              Chars.Append(chunk, 0, count);
            }
            await ProcessAsync(position + count);
            if (checkPendingException) base.v();
          }
          if (Root != null) SetXPath("/");
        }
        catch (System.IO.IOException ex) {
          throw new ApiException(ex, 303, "Could not parse XML file: " + ApiException.ErrorMessage(ex));
        }
      }
      finally {
        // Closing the reader is expected to close the underlying file. The file is closed directly
        // only when no reader was ever created. Errors while closing are ignored.
        if (reader != null) {
          try {
            reader.Close();
          }
          catch (System.IO.IOException) { }
        }
        if (reader == null && file != null) {
          try {
            file.CloseStream();
          }
          catch (Exception) { }
        }
      }
    }
    public async Task ResetAsync() {
      Reset();
    }
    public void Clear() {
      Reset();
    }
    public async Task LoadResourceAsync(string path) {
      ResourceLoader loader = new ResourceLoader();
      await loader.LoadFileAsync(this, path);
    }
    public async Task LoadResourceStreamAsync(IAuthMethod stream) {
      ResourceLoader loader = new ResourceLoader();
      await loader.LoadStreamAsync(this, stream, false);
    }
    /// <summary>
    /// Unlike SelectXPath, returns false and does not throw when there is no tree.
    /// </summary>
    public bool TrySetXPath(string xpath) {
      if (xpath == null || xpath.Equals("") || xpath.Equals(".")) {
        return false;
      }
      else if (Root == null) {
        return false;
      }
      else return SelectXPath(xpath);
    }
    public async Task LoadDtdAsync(string path) {
      if (!buildDom || Root == null) {
        throw new ApiException(210, "BuildDOM must have been enabled when parsing the file");
      }
      DtdLoader loader = new DtdLoader();
      await loader.ApplyDtdAsync(this, path);
    }
    /// <summary>
    /// Set this before parsing. Turning it off partway leaves node offsets that refer to text
    /// already trimmed from the buffer.
    /// </summary>
    public void SetCacheContent(bool value) {
      cacheContent = value;
    }
    public bool GetCacheContent() {
      return cacheContent;
    }
    public ObjectList2 GetAttributes() {
      return Attributes;
    }
    internal void AddAttribute(string localName, string namespaceUri, string prefix, string value) {
      Attributes.Add(new XmlAttribute(localName, namespaceUri, prefix, value));
    }
    public ObjectList2 GetNamespaces() {
      // With nothing selected, returns a new empty list and not the shared Namespaces field.
      if (Current == null) return new ObjectList2();
      else return Current.NamespacesInScope();
    }
    public string GetExtraNameChars() {
      return (extraNameChars == null) ? "" : extraNameChars;
    }
    /// <summary>
    /// Adds the characters as name-start and name characters (bits 2 and 4) in this instance's own
    /// copy of the table. Null or empty input is ignored, and characters added earlier stay marked.
    /// </summary>
    public void SetExtraNameChars(string chars) {
      if (chars == null || chars.Length == 0) return;
      EnsureOwnCharClasses();
      for (int index = 0; index < chars.Length; index++) {
        charClasses[chars[index]] |= (4 + 2);
      }
      extraNameChars = chars;
    }
    public string GetExtraWhitespaceChars() {
      return (extraWhitespaceChars == null) ? "" : extraWhitespaceChars;
    }
    /// <summary>
    /// Adds the characters to the whitespace class (bit 1) in this instance's table, copying it
    /// first if it is still the shared static one.
    /// </summary>
    public void SetExtraWhitespaceChars(string chars) {
      if (chars == null || chars.Length == 0) return;
      EnsureOwnCharClasses();
      for (int index = 0; index < chars.Length; index++) {
        charClasses[chars[index]] |= (1);
      }
      extraWhitespaceChars = chars;
    }
    public bool GetAllowLeadingDigit() {
      return allowLeadingDigit;
    }
    /// <summary>
    /// Passing true marks '0' to '9' as name-start characters in this instance's table. Passing
    /// false only records the flag; the table is left as it is.
    /// </summary>
    public void SetAllowLeadingDigit(bool value) {
      if (value) {
        EnsureOwnCharClasses();
        for (int index = 48; index < 58; index++) {
          charClasses[index] |= (2);
        }
      }
      allowLeadingDigit = value;
    }
    public bool GetFlushOnNewLine() {
      return flushOnNewLine;
    }
    public void SetFlushOnNewLine(bool value) {
      flushOnNewLine = value;
    }
    /// <summary>
    /// Building a DOM needs strict mode, for balanced tags and resolved names, and the full buffer,
    /// for node offsets. Turning the DOM off also turns caching off but leaves strict as it is.
    /// </summary>
    public void SetBuildDom(bool value) {
      buildDom = value;
      if (value) {
        strict = true;
        cacheContent = true;
      }
      else {
        cacheContent = false;
      }
    }
    public int GetPosition() {
      return position;
    }
    public async Task ParseStringAsync(string text, bool requireDom) {
      await ParseStringAsync(text, requireDom, true);
    }
    /// <summary>
    /// Parses a complete string into a DOM. It optionally resets, forces DOM mode, scans
    /// everything, validates with Finish and then selects the root. Pass reset = false to continue
    /// parsing into an existing state.
    /// </summary>
    public async Task ParseStringAsync(string text, bool requireDom, bool reset) {
      if (reset) Reset();
      SetBuildDom(true);
      await AppendTextAsync(text);
      Finish(requireDom);
      SetXPath("/");
    }
    /// <summary>
    /// Appends the text, compacting the buffer first when caching is off, and scans from the
    /// current position to the new end. An XPath cached before the append may now be stale, so the
    /// cache is cleared.
    /// </summary>
    public async Task AppendTextAsync(string text) {
      cachedXPath = "";
      if (cacheContent) {
        Chars.Append(text);
      }
      else {
        Compact();
        Chars.Append(text);
      }
      int length = text.Length;
      await ProcessAsync(position + length);
    }
    /// <summary>
    /// Chunks are processed one at a time under parseLock. Null arrays and negative offsets are
    /// ignored. A count past the end of the array is clamped, so with length 10, offset 4 and count
    /// 8 only 6 characters are taken.
    /// </summary>
    public async Task AppendCharsAsync(char[] chars, int offset, int count) {
      await parseLock.WaitAsync();
      try {
        if (chars != null && offset >= 0) {
          cachedXPath = "";
          if (offset + count > chars.Length) {
            count = chars.Length - offset;
          }
          if (cacheContent) {
            Chars.Append(chars, offset, count);
          }
          else {
            Compact();
            Chars.Append(chars, offset, count);
          }
          cachedXPath = "";
          await ProcessAsync(position + count);
        }
      }
      finally {
        parseLock.Release();
      }
    }
    /// <summary>
    /// Synchronous counterpart to AppendCharsAsync. It is guarded by a lock on the base's awr
    /// object and applies the same null, offset and count rules.
    /// </summary>
    public void AppendChars(char[] chars, int offset, int count) {
      lock (awr) {
        if (chars == null || offset < 0) {
          return;
        }
        cachedXPath = "";
        if (offset + count > chars.Length) {
          count = chars.Length - offset;
        }
        if (cacheContent) {
          Chars.Append(chars, offset, count);
        }
        else {
          Compact();
          Chars.Append(chars, offset, count);
        }
        cachedXPath = "";
        Process(position + count);
      }
    }
    public void AppendText(string text) {
      cachedXPath = "";
      if (cacheContent) {
        Chars.Append(text);
      }
      else {
        Compact();
        Chars.Append(text);
      }
      int length = text.Length;
      Process(position + length);
    }
    public void Reset() {
      // If no text span is pending but the scanner is in a text state, the span is extended to the
      // current position so that trailing text is still reported. For example, "abc" with nothing
      // flushed yet produces OnText("abc") before the state is cleared.
      if (textStart >= textEnd && (state == 8 || state == 0 || state == 14)) textEnd = position;
      FlushText(0);
      ResetState();
      currentXPath = "";
      cachedXPath = "";
      cachedXPathNode = null;
      SetPendingError(null);
    }
    /// <summary>
    /// Ends the input. Pending text is flushed in mode 2, so trailing whitespace becomes ignorable
    /// unless preserveWhitespace is set. Strict mode then rejects elements left open (206). A DOM
    /// parse that requires a tree rejects input with no markup (210). Any state other than text or
    /// whitespace, such as input ending inside "&lt;a" or an entity, gives 205.
    /// </summary>
    internal void Finish(bool requireDom) {
      rawEnd = position;
      if (textStart >= textEnd && (state == 8 || state == 0 || state == 14)) textEnd = position;
      FlushText(2);
      if (strict) {
        if (ElementStack.Count > 0) {
          throw new ApiException(206, "Document contains unbalanced elements.");
        }
      }
      if (buildDom) {
        if (requireDom && Current == null) {
          throw new ApiException(210, "DOM tree unavailable: no XML markup was found in input text.");
        }
      }
      if (state != 0 && state != 8) {
        throw new ApiException(205, "Invalid end state for parser.");
      }
    }
    /// <summary>
    /// Node offsets index the buffer, so this works only with caching on. It returns the node's
    /// markup from the start tag to the end tag inclusive.
    /// </summary>
    public string GetElementXml() {
      if (Current == null || !cacheContent) {
        return "";
      }
      else return GetRange(Current.Start, Current.End);
    }
    /// <summary>
    /// Returns only the inner content of the selected node, between its start tag and its end tag.
    /// </summary>
    public string GetContentXml() {
      if (Current == null || !cacheContent) {
        return "";
      }
      else return GetRange(Current.ContentStart, Current.ContentEnd);
    }
    public string GetRange(int start, int end) {
      return Chars.ToString(start, end - start);
    }
    public string GetCurrentName() {
      if (Current == null) {
        return "";
      }
      else return Current.FullName();
    }

    public string GetParentName() {
      if (Current == null || Current.Parent() == null) {
        return "";
      }
      else return Current.Parent().FullName();
    }
    public int GetChildCount() {
      if (Current == null) {
        return 0;
      }
      else return Current.ChildCount();
    }
    public string GetCurrentText() {
      if (Current == null) {
        return "";
      }
      else return Current.Text.ToString();
    }
    public string GetCurrentXPath() {
      return currentXPath;
    }

    public bool HasXPath(string xpath) {
      if (xpath == null || xpath.Equals("") || xpath.Equals(".")) {
        return false;
      }
      else if (Root == null) {
        return false;
      }
      else return (FindNode(xpath) != null);
    }

    /// <summary>
    /// An exact repeat of the last absolute path is answered from the cache. A relative path is
    /// always evaluated again, because Current may have moved. An absolute path loses its leading
    /// "/" and starts at Root; a relative one starts at Current, or at Root when nothing is
    /// selected. A null result is cached as well.
    /// </summary>
    public XmlNode FindNode(string xpath) {
      if ((xpath.Equals(cachedXPath) && cachedXPath.StartsWith("/", StringComparison.Ordinal))) {
        return cachedXPathNode;
      }
      else {
        cachedXPath = xpath;
        bool absolute = false;
        if (xpath.StartsWith("/", StringComparison.Ordinal)) {
          absolute = true;
          xpath = StringUtil2.SubstringFrom(xpath, 1);
        }
        XmlNode node = null;
        if ((absolute || Current == null)) {
          node = Root;
        }
        else {
          node = Current;
        }
        PathSteps steps = new PathSteps(xpath, "/");
        if (steps.HasNext() && node != null) {
          node = node.Follow(steps, absolute);
        }
        cachedXPathNode = node;
        return node;
      }
    }

    /// <summary>
    /// Ignores null, "" and "." without error, but throws 207 when a real path matches nothing.
    /// </summary>
    public void SetXPath(string xpath) {
      if (xpath != null && !xpath.Equals("") && !xpath.Equals(".") && !SelectXPath(xpath)) {
        throw new ApiException(207, "Invalid XPath.");
      }
    }

    /// <summary>
    /// On success, makes the found node current and points Attributes and Namespaces at that node's
    /// own lists, so GetAttribute then reads its attributes. Throws 210 when no tree was built.
    /// </summary>
    public bool SelectXPath(string xpath) {
      if (xpath == null || xpath.Equals("") || xpath.Equals(".")) {
        return false;
      }
      else {
        if (Root == null) {
          throw new ApiException(210, "DOM tree unavailable (set BuildDOM to true and reparse).");
        }
        XmlNode node = FindNode(xpath);
        if (node != null) {
          Current = node;
          Attributes = Current.Attributes;
          Namespaces = Current.Namespaces;
          if (resolveXPathOnSet) {
            xpath = node.GetPath();
          }
          currentXPath = xpath;
        }
        return node != null;
      }
    }

    /// <summary>
    /// Strict character checks apply only when strict is on and allowReservedCharacters is off.
    /// </summary>
    private bool IsLenient() {
      return !strict || allowReservedCharacters;
    }

    /// <summary>
    /// Sends resolved entity text to the handler and the DOM. It then moves textStart and rawStart
    /// past the entity, so FlushText will not report the reference again. Empty text changes
    /// nothing.
    /// </summary>
    private void EmitEntityText(string text) {
      if (text.Length > 0) {
        OnText(text);
        if (buildDom && Current != null)
          Current.Text += text;

        rawStart = rawEnd;
        textStart = textEnd;
      }
    }
    /// <summary>
    /// Reports the pending text span. Mode 0 sends all of it as text, mode 1 sends it as ignorable
    /// whitespace, and mode 2 splits trailing whitespace off as ignorable unless it is preserved.
    /// Mode 3 always trims and leaves the trailing whitespace pending, so it can join the next
    /// line. For example, "ab  \n" in mode 2 gives OnText("ab") and OnIgnorableWhitespace("  \n").
    /// With no pending text, the next span starts at the current position.
    /// </summary>
    private void FlushText(int mode) {
      if (textStart < textEnd) {
        string text = null;
        switch (mode) {
          case 0:
            text = GetText();
            OnText(text);
            if (buildDom && Current != null)
              Current.Text += text;
            break;
          case 1:
            OnIgnorableWhitespace(GetText());
            break;
          case 2:
            int cut = textEnd;
            if (!preserveWhitespace) {
              while (cut > textStart && (charClasses[Chars[cut - 1]] & 1) != 0) {
                cut--;
              }
            }
            if (cut > textStart) {
              text = Chars.ToString(textStart, cut - textStart);
              OnText(text);
              if (buildDom && Current != null) {
                Current.Text += text;
              }
            }
            if (cut < textEnd) OnIgnorableWhitespace(Chars.ToString(cut, textEnd - cut));
            break;
          case 3:
            cut = textEnd;
            while (cut > textStart && (charClasses[Chars[cut - 1]] & 1) != 0) {
              cut--;
            }
            if (cut > textStart) {
              text = Chars.ToString(textStart, cut - textStart);
              OnText(text);
              rawStart = rawEnd;
              if (buildDom && Current != null) {
                Current.Text += text;
              }
            }
            // Only the trimmed whitespace stays pending. textEnd is not reset, so the next flush
            // still covers it.
            textStart = cut;
            return;
        }
        rawStart = rawEnd;
        textStart = textEnd;
      }
      else if (preserveWhitespace || state != 8) {
        textStart = position;
      }
    }
    /// <summary>
    /// Writes the character for the five predefined entities and for decimal "#NNN" or hex "#xHH"
    /// references. Anything else, or a number that fails to parse, writes nothing. The caller takes
    /// empty output to mean "keep the reference literally".
    /// </summary>
    private void DecodeEntity(StringBuilder source, int start, int stop, TextBuilder output) {
      int length = stop - start;
      if ((length == 2 && source[start] == 'l' && source[start + 1] == 't'))
        output.Append('<');
      else if ((length == 2 && source[start] == 'g' && source[start + 1] == 't'))
        output.Append('>');
      else if ((length == 3 && source[start] == 'a' && source[start + 1] == 'm' && source[start + 2] == 'p'))
        output.Append('&');
      else if ((length == 4 && source[start] == 'a' && source[start + 1] == 'p' && source[start + 2] == 'o' && source[start + 3] == 's'))
        output.Append('\'');
      else if ((length == 4 && source[start] == 'q' && source[start + 1] == 'u' && source[start + 2] == 'o' && source[start + 3] == 't'))
        output.Append('\"');
      else if (length > 0 && source[start] == '#') {
        try {
          if (source[start + 1] == 'x')
            output.Append((char)StringUtil2.ParseHexInt(source.ToString(start + 2, stop - (start + 2))));
          else
            output.Append((char)int.Parse(source.ToString(start + 1, stop - (start + 1))));
        }
        catch (Exception) { }
      }
    }

    /// <summary>
    /// Decodes only when a DOM is built or stringProcessingOptions is 1; otherwise the reference is
    /// rebuilt as text. For example, "&amp;foo;" stays "&amp;foo;", and "&amp;foo " becomes
    /// "&amp;foo" while the space is rescanned. The handler may then replace the value through
    /// OnEvalEntity, keyed by the raw name.
    /// </summary>
    private string ResolveEntity(char terminator) {
      TextBuilder result = new TextBuilder(16);
      if (buildDom || stringProcessingOptions == 1) {
        DecodeEntity(Chars, entityStart, entityEnd, result);
      }
      if (result.GetLength() == 0) {
        string entityName = Substring(entityStart, entityEnd);
        // An '&' followed at once by a character that cannot be part of a name, such as "a & b",
        // is an error in strict, non-lenient mode. The message shows the character before
        // entityStart, which is the '&'.
        if (!IsLenient() && StringUtil2.IsNullOrEmpty(entityName)) throw new ApiException(204, "Unescaped character " + Chars[entityStart - 1] + " in the XML");
        result.Append('&');
        result.Append(entityName);
        if (terminator == ';')
          result.Append(terminator);
      }
      if (!disableEvalEntityEvent) {
        string entityKey = Substring(entityStart, entityEnd);
        OnEvalEntity(entityKey, result);
      }
      return result.GetText();
    }
    /// <summary>
    /// The namespace level is pushed before the attributes are scanned, so xmlns attributes on this
    /// same tag declare into the element's own scope.
    /// </summary>
    private void StartElementName() {
      elementName = nameAtomizer.Intern(Chars, tokenStart, tokenEnd);
      tokenStart = position;
      attributeName = "";
      if (strict) {
        namespaceScope.Push();
        ElementStack.Push(elementName);
      }
    }
    private void EndAttributeName() {
      attributeName = nameAtomizer.Intern(Chars, tokenStart, tokenEnd);
      tokenStart = position;
    }
    /// <summary>
    /// In strict mode, an attribute named "xmlns" or "xmlns:p" is a declaration: the prefix is the
    /// text after the colon, or "" for the default. It is declared in the current level and
    /// reported. Attributes already collected with that prefix get the URI filled in, because a
    /// declaration may follow the attribute that uses it. Any other attribute is streamed or stored
    /// with its resolved name. If resolution throws, it is stored under its raw name.
    /// </summary>
    private void EndAttribute() {
      if (strict && attributeName.StartsWith("xmlns", StringComparison.Ordinal)) {
        string prefix = "";
        int colon = attributeName.IndexOf(":", StringComparison.Ordinal);
        if (colon > 0) prefix = StringUtil2.SubstringFrom(attributeName, colon + 1);
        string uri = GetToken();
        NamespaceDeclaration declaration = new NamespaceDeclaration(uri, prefix);
        if (collectNamespaces) {
          Namespaces.Add(declaration);
        }
        namespaceScope.Declare(declaration);
        for (int index = 0; index < Attributes.Count; index++) {
          XmlAttribute attribute = (XmlAttribute)Attributes[index];
          if (attribute != null && prefix.Equals(attribute.Prefix())) {
            attribute.SetUri(uri);
          }
        }
        OnNamespace(prefix, uri);
      }
      else {
        if (streamAttributes) {
          OnAttribute(attributeName, GetAttributeValue());
        }
        else {
          QualifiedName qualified;
          try {
            qualified = QualifyAttribute(attributeName);
          }
          catch (ApiException) {
            qualified = new QualifiedName(attributeName);
          }
          AddAttribute(qualified.LocalName, qualified.NamespaceUri, qualified.Prefix, GetAttributeValue());
        }
      }
      // Resets the per-attribute state, so the next attribute starts with an empty name and an
      // unbuffered value.
      attributeName = "";
      tokenStart = position;
      attributeValueBuffered = false;
    }
    /// <summary>
    /// A self-closing tag produces a start event and an end event, in that order, with selfClosing
    /// set on both.
    /// </summary>
    private void EmptyElement() {
      StartElement(true);
      EndElement(true);
    }
    private async Task EmptyElementAsync() {
      StartElement(true);
      await EndElementAsync(true);
    }
    /// <summary>
    /// Reports the start tag. In DOM or strict mode the name is resolved into a QualifiedName
    /// first. With a DOM, a node is created that takes the current Attributes and Namespaces lists
    /// and the span from '&lt;' to the current position. The first node becomes Root; later ones
    /// are added to the node that was current.
    /// </summary>
    private void StartElement(bool selfClosing) {
      if (elementName.Length == 6 && StringUtil2.EqualsIgnoreCase("SCRIPT", elementName)) {
        inScript = true;
      }
      if (buildDom || strict) {
        QualifiedName qualified;
        if (strict) {
          qualified = ResolveElementName(elementName, true);
        }
        else {
          qualified = new QualifiedName(KeepPrefixes ? elementName : StripPrefix(elementName));
        }
        OnStartElement(qualified.NamespaceUri, qualified.LocalName, elementName, selfClosing);
        if (buildDom) {
          Current = new XmlNode(Current, qualified, Attributes, Namespaces, elementStart, position);
          if (Current.Parent() == null) Root = Current;
          else Current.Parent().AddChild(Current);
          if (cachedXPathNode == null && cachedXPath != null && cachedXPath.Length > 0) cachedXPath = "";
        }
      }
      else {
        OnStartElement("", KeepPrefixes ? elementName : StripPrefix(elementName), elementName, selfClosing);
      }
      rawStart = rawEnd;
    }
    /// <summary>
    /// Reports an end tag or the end half of a self-closing tag, after flushing its pending text
    /// into the element. With a DOM it records the node's end offsets and then makes the parent
    /// current. The root stays current, because it has no parent. In strict mode the name must
    /// match the innermost open element (201), and the prefixes declared at that level are ended
    /// before the level is popped.
    /// </summary>
    private void EndElement(bool selfClosing) {
      FlushText(0);
      string name = selfClosing ? elementName : nameAtomizer.Intern(Chars, tokenStart, tokenEnd);
      if (inScript && StringUtil2.EqualsIgnoreCase(name, "SCRIPT")) {
        inScript = false;
      }
      if (buildDom || strict) {
        QualifiedName qualified;
        if (strict) {
          qualified = ResolveElementName(name, false);
        }
        else {
          qualified = new QualifiedName(KeepPrefixes ? name : StripPrefix(name));
        }
        XmlNode parent;
        if (buildDom && Current != null) {
          Current.End = position;
          if (selfClosing) {
            Current.ContentEnd = Current.ContentStart;
          }
          else {
            // For a real end tag, elementStart is that tag's '<', so the content ends just before
            // it.
            Current.ContentEnd = elementStart;
          }
          // With preserveWhitespace, whitespace between tags went out as ignorable and was never
          // added to Text. An element whose content is only whitespace receives it here.
          if (preserveWhitespace && Current.GetText().Length == 0) {
            if (Current.ContentEnd > Current.ContentStart) {
              bool allWhitespace = true;
              for (int index = Current.ContentStart; allWhitespace && index < Current.ContentEnd; index++) {
                if ((charClasses[Chars[index]] & 1) == 0) allWhitespace = false;
              }
              string content = GetRange(Current.ContentStart, Current.ContentEnd);
              if (allWhitespace) Current.SetText(content);
            }
          }
        }
        // The parent is read before the handler runs, so the DOM step afterwards does not depend
        // on anything the handler changes.
        parent = Current == null ? null : Current.Parent();
        OnEndElement(qualified.NamespaceUri, qualified.LocalName, name, selfClosing);
        if (buildDom && parent != null) Current = parent;
        if (strict) {
          if (ElementStack.IsEmpty() || !name.Equals(ElementStack.Peek())) {
            throw new ApiException(201, "Unbalanced element tag: " + name);
          }
          ElementStack.RemoveAt(ElementStack.Count - 1);
          IList<NamespaceDeclaration> declarations = namespaceScope.Innermost();
          if (declarations != null) {
            for (int index = 0; index < declarations.Count; index++) {
              OnEndPrefixMapping(declarations[index].Prefix());
            }
          }
          namespaceScope.Pop();
        }
      }
      else {
        OnEndElement("", KeepPrefixes ? name : StripPrefix(name), name, selfClosing);
      }
      tokenStart = position;
      rawStart = rawEnd;
    }
    /// <summary>
    /// Same steps as EndElement, except that the end event goes through OnEndElementAsync and is
    /// awaited.
    /// </summary>
    private async Task EndElementAsync(bool selfClosing) {
      FlushText(0);
      string name = selfClosing ? elementName : nameAtomizer.Intern(Chars, tokenStart, tokenEnd);
      if (inScript && StringUtil2.EqualsIgnoreCase(name, "SCRIPT")) {
        inScript = false;
      }
      if (buildDom || strict) {
        QualifiedName qualified;
        if (strict) {
          qualified = ResolveElementName(name, false);
        }
        else {
          qualified = new QualifiedName(KeepPrefixes ? name : StripPrefix(name));
        }
        if (buildDom && Current != null) {
          Current.End = position;
          if (selfClosing) {
            Current.ContentEnd = Current.ContentStart;
          }
          else {
            Current.ContentEnd = elementStart;
          }
          if (preserveWhitespace && Current.GetText().Length == 0) {
            if (Current.ContentEnd > Current.ContentStart) {
              bool allWhitespace = true;
              for (int index = Current.ContentStart; allWhitespace && index < Current.ContentEnd; index++) {
                if ((charClasses[Chars[index]] & 1) == 0) allWhitespace = false;
              }
              string content = GetRange(Current.ContentStart, Current.ContentEnd);
              if (allWhitespace) Current.SetText(content);
            }
          }
        }
        XmlNode parent = Current == null ? null : Current.Parent();
        await OnEndElementAsync(qualified.NamespaceUri, qualified.LocalName, name, selfClosing);
        if (buildDom && parent != null) Current = parent;
        if (strict) {
          if (ElementStack.IsEmpty() || !name.Equals(ElementStack.Peek())) {
            throw new ApiException(201, "Unbalanced element tag: " + name);
          }
          ElementStack.RemoveAt(ElementStack.Count - 1);
          IList<NamespaceDeclaration> declarations = namespaceScope.Innermost();
          if (declarations != null) {
            for (int index = 0; index < declarations.Count; index++) {
              OnEndPrefixMapping(declarations[index].Prefix());
            }
          }
          namespaceScope.Pop();
        }
      }
      else {
        await OnEndElementAsync("", KeepPrefixes ? name : StripPrefix(name), name, selfClosing);
      }
      tokenStart = position;
      rawStart = rawEnd;
    }

    /// <summary>
    /// tokenStart to tokenEnd spans the comment body between "&lt;!--" and "--&gt;".
    /// </summary>
    private void EmitComment() {
      FlushText(0);
      OnComment(GetToken());
      rawStart = rawEnd;
    }
    /// <summary>
    /// Takes the text between "&lt;?" and "?&gt;". Everything after the first space is scanned for
    /// name=value pairs, and an "encoding" pair, matched without regard to case, updates
    /// detectedEncoding. For example, `xml version="1.0" encoding="UTF-16"` yields two pairs and
    /// sets "UTF-16". Collected pairs are cleared after the event so they do not stay in
    /// Attributes.
    /// </summary>
    private void EmitProcessingInstruction() {
      FlushText(0);
      string text;
      if (tokenStart < tokenEnd) text = Substring(tokenStart, tokenEnd); else text = "";
      int space = text.IndexOf(" ", StringComparison.Ordinal);
      if (space > -1) {
        string rest = StringUtil2.SubstringFrom(text, space + 1);
        RegexMatch match = AttributePattern.Match(rest);
        if (match.Success()) {
          do {
            string name = match.Group(1);
            string value = match.Group(3);
            if (StringUtil2.EqualsIgnoreCase(name, "encoding")) {
              detectedEncoding = value;
            }
            if (streamAttributes) {
              OnAttribute(name, value);
            }
            else {
              Attributes.Add(new XmlAttribute(name, "", "", value));
            }
          } while (match.NextMatch());
        }
      }
      OnProcessingInstruction(text);
      if (!streamAttributes) Attributes.Clear();
      rawStart = rawEnd;
      tokenStart = position;
    }
    /// <summary>
    /// tokenStart to tokenEnd spans everything after "&lt;!" up to the closing '&gt;', quotes and
    /// brackets included.
    /// </summary>
    private void EmitDeclaration() {
      FlushText(0);
      OnDeclaration(GetToken());
      rawStart = rawEnd;
    }
    /// <summary>
    /// The token is the section keyword between "&lt;![" and the next '[' (for example "CDATA"),
    /// and the text span is its body. Only a CDATA body is added to the DOM text. All spans then
    /// restart after the closing "]]&gt;".
    /// </summary>
    private void EmitSection() {
      string name = GetToken();
      string content = "";
      if (textEnd > textStart) content = GetText();
      OnSection(name.Trim(), content);
      if (buildDom && name.Equals("CDATA") && Current != null) {
        Current.Text += content;
      }
      rawStart = rawEnd;
      textStart = position;
      tokenStart = position;
    }
    /// <summary>
    /// An opening tag resolves its name and pushes it. A closing tag reuses the top of nameStack
    /// when the full names match, and pops it. Otherwise it resolves the name again without
    /// popping. An empty stack makes Peek throw, which becomes error 201.
    /// </summary>
    private QualifiedName ResolveElementName(string name, bool opening) {
      QualifiedName qualified = null;
      if (opening) {
        qualified = QualifyElement(name);
        nameStack.Push(qualified);
      }
      else {
        try {
          qualified = nameStack.Peek();
        }
        catch (Exception) {
          throw new ApiException(201, "Unbalanced element tag: " + name);
        }
        if (qualified.FullName.Equals(name)) {
          nameStack.Pop();
        }
        else {
          qualified = QualifyElement(name);
        }
      }
      return qualified;
    }
    /// <summary>
    /// Splits at the first colon only when it is not the first character, so "soap:Body" gives
    /// prefix "soap" and local name "Body", while ":x" stays whole. An unprefixed name looks up the
    /// "" prefix, so it goes through the same missing-namespace handling.
    /// </summary>
    private QualifiedName QualifyElement(string name) {
      string qualifiedName = name;
      int colon = qualifiedName.IndexOf(':');
      string localName, prefix;
      if (colon > 0) {
        localName = StringUtil2.SubstringFrom(qualifiedName, colon + 1);
        prefix = StringUtil2.Substring(qualifiedName, 0, colon);
      }
      else {
        localName = qualifiedName;
        prefix = "";
      }
      string uri = ResolveElementNamespace(prefix);
      return new QualifiedName(prefix, localName, uri, name);
    }

    /// <summary>
    /// An unknown prefix throws 202, unless the element-prefix flag is set; then it is reported
    /// through FireError and the name gets no namespace.
    /// </summary>
    private string ResolveElementNamespace(string prefix) {
      NamespaceDeclaration declaration = namespaceScope.Lookup(prefix);
      if (declaration == null) {
        string message = "Unknown element prefix (can't find namespace).";
        if (!GetIgnoreBadElementPrefixes()) {
          throw new ApiException(202, message);
        }
        FireError(202, message);
        return "";
      }
      else return declaration.Uri();
    }
    /// <summary>
    /// Unprefixed attributes skip the lookup and get no namespace. An unknown prefix throws 203, or
    /// is reported and replaced by "" when the attribute-prefix flag is set.
    /// </summary>
    private string ResolveAttributeNamespace(string prefix) {
      if (prefix == null || prefix.Length == 0) {
        return "";
      }
      else {
        NamespaceDeclaration declaration = namespaceScope.Lookup(prefix);
        if (declaration == null) {
          string message = "Unknown attribute prefix (can't find namespace).";
          if (!GetIgnoreBadAttributePrefixes()) {
            throw new ApiException(203, message);
          }
          FireError(203, message);
          return "";
        }
        else return declaration.Uri();
      }
    }

    private string StripPrefix(string name) {
      int colon = name.IndexOf(':');
      if (colon > 0) {
        return StringUtil2.SubstringFrom(name, colon + 1);
      }
      else {
        return name;
      }
    }
    /// <summary>
    /// Drops the consumed front of the buffer and shifts every offset down by the same amount,
    /// clamping offsets that fell inside the removed part to 0. In text state with text pending
    /// before rawStart, only the part before textStart is removed, so the pending text survives.
    /// For example, rawStart 100, tokenStart 104 and position 120 become 0, 4 and 20, and
    /// bufferOffset grows by 100.
    /// </summary>
    private void Compact() {
      if (state == 0 && textStart < rawStart) {
        Chars.Remove(0, textStart);
        rawStart = textStart;
        bufferOffset += textStart;
      }
      else if (rawStart > 0) {
        int count = rawStart < Chars.Length ? rawStart : Chars.Length;
        Chars.Remove(0, count);
        bufferOffset += count;
      }
      if (rawStart > 0) {
        tokenStart = tokenStart < rawStart ? 0 : tokenStart - rawStart;
        tokenEnd = tokenEnd < rawStart ? 0 : tokenEnd - rawStart;
        textStart = textStart < rawStart ? 0 : textStart - rawStart;
        textEnd = textEnd < rawStart ? 0 : textEnd - rawStart;
        rawEnd = rawEnd < rawStart ? 0 : rawEnd - rawStart;
        position = position < rawStart ? 0 : position - rawStart;
        elementStart = elementStart < rawStart ? 0 : elementStart - rawStart;
        entityStart = entityStart < rawStart ? 0 : entityStart - rawStart;
        entityEnd = entityEnd < rawStart ? 0 : entityEnd - rawStart;
        // With preserveWhitespace, EndElement rereads the open node's content range from the
        // buffer, so its start has to move down with the other offsets.
        if (preserveWhitespace && buildDom && Current != null && Current.ContentEnd == 0 && Current.ContentStart >= rawStart) {
          Current.ContentStart -= rawStart;
        }
        rawStart = 0;
      }
    }

    /// <summary>
    /// Splits at the first colon when it is not the first character, then resolves the prefix with
    /// ResolveAttributeNamespace, which may throw 203. EndAttribute catches that.
    /// </summary>
    private QualifiedName QualifyAttribute(string name) {
      string localName = name;
      string uri = "";
      string prefix = "";
      int colon = name.IndexOf(':');
      if (colon > 0) {
        prefix = StringUtil2.Substring(name, 0, colon);
        if (prefix.Equals("xml")) {
          uri = "http://www.w3.org/XML/1998/namespace";
        }
        localName = StringUtil2.SubstringFrom(name, colon + 1);
      }
      uri = ResolveAttributeNamespace(prefix);
      return new QualifiedName(prefix, localName, uri, name);
    }

    private void Process(int end) {
      Scan(end);
      if (checkPendingException) base.v();
    }
    private async Task ProcessAsync(int end) {
      await ScanAsync(end);
      if (checkPendingException) {
        base.v();
      }
    }
    /// <summary>
    /// Runs the state machine until position reaches end. The outer loop takes one character at a
    /// time. Setting `again` hands the same character to the next state (8→0, 2→1, 13→29). Many
    /// states read further characters themselves and simply return when the input runs out, keeping
    /// state and offsets so the next append resumes. Chars must already hold everything up to end.
    /// </summary>
    private void Scan(int end) {
      while (position != end) {
        char ch = Chars[position];
        position++;
        bool again = true;
        while (again) {
          again = false;
          switch (state) {
            case 8:
              // State 8: skips the whitespace that follows markup. At the first other character,
              // the run goes out as ignorable whitespace, unless whitespace is preserved and real
              // text follows, in which case it stays part of that text.
              while ((charClasses[ch] & 1) != 0) {
                if (position == end) return;
                ch = Chars[position++];
              }
              if (ch == '<' || !preserveWhitespace) {
                rawEnd = position - 1;
                textEnd = position - 1;
                tokenStart = position - 1;
                FlushText(1);
              }
              state = 0;
              again = true;
              break;
            case 0:
              // State 0: collects character data until '&' (entity) or '<' (markup). At '<' the
              // text before it is flushed in mode 2, and a new attribute list is started because
              // the old one may now belong to a DOM node.
              while (true) {
                if (ch == '&' && !treatEntityAsText) {
                  textEnd = position - 1;
                  entityStart = position;
                  state = 14;
                  break;
                }
                if (ch == '<') {
                  rawEnd = position - 1;
                  textEnd = position - 1;
                  tokenStart = position;
                  FlushText(2);
                  state = 2;
                  if (!streamAttributes) Attributes = new ObjectList2();
                  break;
                }
                if (ch == '\n' && flushOnNewLine) {
                  rawEnd = position;
                  textEnd = position;
                  FlushText(3);
                }
                if (position == end) return;
                ch = Chars[position++];
              }
              break;
            case 14:
              // State 14: reads entity-name characters and '#'. The first other character ends the
              // name, flushes the text before the '&', and emits the resolved entity. If that
              // character is not ';', it is stepped back over so it starts the following text;
              // "&amp b" gives "&" and then " b".
              while (state == 14) {
                if ((charClasses[ch] & 4) == 0 && (ch != '#')) {
                  rawEnd = position;
                  entityEnd = position - 1;
                  FlushText(0);
                  string text = ResolveEntity(ch);
                  textEnd = position;
                  EmitEntityText(text);
                  state = 0;
                  if (ch != ';') {
                    textStart--;
                    position--;
                    break;
                  }
                }
                else {
                  if (position == end) return;
                  ch = Chars[position++];
                }
              }
              break;
            case 15:
              // State 15: an entity inside an unquoted value. The raw run before the '&' is
              // appended only when it is non-empty, because a value that starts with '&' arrives
              // from state 6 without one. The value then continues in state 7, and a terminator
              // other than ';' is rescanned.
              while (state == 15) {
                if ((charClasses[ch] & 4) == 0 && (ch != '#')) {
                  rawEnd = position;
                  entityEnd = position - 1;
                  string text = ResolveEntity(ch);
                  if (tokenEnd > tokenStart) attributeValue.Append(Substring(tokenStart, tokenEnd));
                  attributeValue.Append(text);
                  state = 7;
                  if (ch != ';') {
                    position--;
                    break;
                  }
                  tokenStart = position;
                }
                else {
                  if (position == end) return;
                  ch = Chars[position++];
                }
              }
              break;
            case 16:
              // States 16 and 17: the same for single- and double-quoted values. The run is
              // collapsed to entityEnd, so a rescanned terminator starts the next run. After ';'
              // the run starts after the semicolon.
              while (state == 16) {
                if ((charClasses[ch] & 4) == 0 && (ch != '#')) {
                  rawEnd = position;
                  entityEnd = position - 1;
                  string text = ResolveEntity(ch);
                  attributeValue.Append(Substring(tokenStart, tokenEnd));
                  attributeValue.Append(text);
                  tokenEnd = tokenStart = entityEnd;
                  state = 11;
                  if (ch != ';') {
                    position--;
                    break;
                  }
                  tokenStart = position;
                }
                else {
                  if (position == end) return;
                  ch = Chars[position++];
                }
              }
              break;
            case 17:
              while (state == 17) {
                if ((charClasses[ch] & 4) == 0 && (ch != '#')) {
                  rawEnd = position;
                  entityEnd = position - 1;
                  string text = ResolveEntity(ch);
                  attributeValue.Append(Substring(tokenStart, tokenEnd));
                  attributeValue.Append(text);
                  tokenEnd = tokenStart = entityEnd;
                  state = 12;
                  if (ch != ';') {
                    position--;
                    break;
                  }
                  tokenStart = position;
                }
                else {
                  if (position == end) return;
                  ch = Chars[position++];
                }
              }
              break;
            case 21:
              // State 21: a processing instruction runs until "?>". The token excludes the final
              // '?'.
              while (state == 21) {
                if (ch == '>' && Chars[position - 2] == '?') {
                  rawEnd = position;
                  tokenEnd = position - 2;
                  EmitProcessingInstruction();
                  state = 8;
                  break;
                }
                else {
                  if (position == end) return;
                  ch = Chars[position++];
                }
              }
              break;
            case 19:
              // State 19: a second '-' after "<!-" opens a comment whose body starts here.
              // Anything else is treated as a generic declaration.
              if (ch == '-') {
                tokenStart = position;
                state = 20;
                break;
              }
              state = 23;
              break;
            case 20:
              while (state == 20) {
                if (ch == '-') {
                  state = 30;
                  break;
                }
                else {
                  if (position == end) return;
                  ch = Chars[position++];
                }
              }
              break;
            case 30:
              // State 30: after one '-' in a comment, a second '-' means the end may be near.
              // Otherwise the dash was part of the body.
              if (ch == '-') {
                state = 31;
                break;
              }
              state = 20;
              break;
            case 31:
              // State 31: after "--" only '>' is allowed (204 otherwise). With htmlComments, a
              // further '-' returns to state 19, and whitespace emits the comment while the state
              // stays 31. tokenEnd = position - 3 leaves "-->" out of the body.
              if (htmlComments) {
                if (ch == '-') {
                  state = 19;
                  break;
                }
                if (Char.IsWhiteSpace(ch)) {
                  if (Chars[position - 3] == '-' && Chars[position - 2] == '-') {
                    rawEnd = position;
                    tokenEnd = position - 3;
                    EmitComment();
                  }
                  break;
                }
              }
              if (ch != '>') {
                throw new ApiException(204, "Invalid XML: extra characters in comment declaration.");
              }
              rawEnd = position;
              tokenEnd = position - 3;
              EmitComment();
              textStart = position;
              state = 8;
              break;
            case 25:
              // State 25: reads the section keyword after "<![". A '[' starts the body, and "]>"
              // closes a section that has no body.
              while (state == 25) {
                if (ch == '[') {
                  state = 24;
                  textStart = position;
                  tokenEnd = position - 1;
                  break;
                }
                else if (ch == '>' && Chars[position - 2] == ']') {
                  rawEnd = position;
                  tokenEnd = position - 2;
                  EmitSection();
                  state = 0;
                  break;
                }
                else {
                  if (position == end) return;
                  ch = Chars[position++];
                }
              }
              break;
            case 24:
              // State 24: the section body ends only at "]]>". The text span stops before the
              // "]]".
              while (state == 24) {
                if (ch == '>' && Chars[position - 2] == ']' && Chars[position - 3] == ']') {
                  rawEnd = position;
                  textEnd = position - 3;
                  EmitSection();
                  state = 0;
                  break;
                }
                else {
                  if (position == end) return;
                  ch = Chars[position++];
                }
              }
              break;
            case 22:
              // State 22: the character after "<!". '[' starts a section, '-' a comment, '>' ends
              // an empty "<!>" that is skipped, and anything else starts a declaration.
              switch (ch) {
                case '[':
                  tokenStart = position;
                  state = 25;
                  break;
                case '-':
                  state = 19;
                  break;
                case '>':
                  textStart = position;
                  state = 8;
                  break;
                default:
                  state = 23;
                  break;
              }
              break;
            case 23:
              // State 23: a declaration such as a DOCTYPE runs to '>'. Brackets and quoted strings
              // are passed over in states 28, 26 and 27, so a '>' inside an internal subset or a
              // literal does not end it.
              while (state == 23) {
                switch (ch) {
                  case '>':
                    rawEnd = position;
                    tokenEnd = position - 1;
                    EmitDeclaration();
                    state = 8;
                    break;
                  case '[':
                    state = 28;
                    break;
                  case '\"':
                    state = 27;
                    break;
                  case '\'':
                    state = 26;
                    break;
                  default:
                    if (position == end) return;
                    ch = Chars[position++];
                    break;
                }
              }
              break;
            case 28:
              while (state == 28) {
                if (ch == ']') {
                  state = 23;
                }
                else {
                  if (position == end) return;
                  ch = Chars[position++];
                }
              }
              break;
            case 26:
              while (state == 26) {
                if (ch == '\'') {
                  state = 23;
                }
                else {
                  if (position == end) return;
                  ch = Chars[position++];
                }
              }
              break;
            case 27:
              while (state == 27) {
                if (ch == '\"') {
                  state = 23;
                }
                else {
                  if (position == end) return;
                  ch = Chars[position++];
                }
              }
              break;
            case 2:
              // State 2: the character after '<'. elementStart is position - 2 because position is
              // already past this character. If the character cannot start a tag, the '<' becomes
              // text and this character is rescanned. Strict, non-lenient mode with
              // validateLessThanSign throws 204 for such a character.
              elementStart = position - 2;
              if ((charClasses[ch] & 2) == 0 && ch != '/' && ch != '?' && ch != '!') {
                textStart = position - 2;
                state = 0;
                position--;
                if (!IsLenient() && validateLessThanSign && Chars[position - 1] == '<') throw new ApiException(204, "Unescaped character < in the XML");
                break;
              }
              state = 1;
              again = true;
              break;
            case 1:
              // State 1: skips name characters, then decides by the first character after them.
              // '!' and '?' flush pending text and open markup. A '/' right after '<' starts an
              // end tag. Anything else ends a start-tag name. "<a/>" reaches '/' with 'a' before
              // it, so it goes on to state 3 as a start tag.
              while ((charClasses[ch] & 4) != 0) {
                if (position == end) return;
                ch = Chars[position++];
              }
              rawEnd = position;
              if (ch == '!') {
                tokenStart = position;
                FlushText(0);
                state = 22;
                break;
              }
              if (ch == '?') {
                tokenStart = position;
                FlushText(0);
                state = 21;
                break;
              }
              if (ch == '/' && Chars[position - 2] == '<') {
                state = 13;
                tokenStart = position;
                break;
              }
              // Inside a script, a start tag is not recognized, and the whole "<name" is stepped
              // back into the text.
              if (inScript) {
                textStart = textStart - 1;
                state = 0;
                position = position - 1;
                break;
              }
              tokenEnd = position - 1;
              StartElementName();
              if (ch == '>') {
                textStart = position;
                if (Chars[position - 2] == '/') {
                  EmptyElement();
                }
                else {
                  StartElement(false);
                }
                state = 8;
              }
              else {
                state = 3;
              }
              break;
            case 3:
              // State 3: between attributes, whitespace and '/' are skipped. A '>' preceded by '/'
              // makes the element self-closing. Any other character starts an attribute name, and
              // strict, non-lenient mode requires it to be a name-start character.
              while ((charClasses[ch] & 1) != 0 || ch == '/') {
                textStart = position;
                if (position == end) return;
                ch = Chars[position++];
              }
              if (ch == '>') {
                rawEnd = position;
                textStart = position;
                if (Chars[position - 2] == '/') {
                  EmptyElement();
                }
                else {
                  StartElement(false);
                }
                state = 8;
              }
              else {
                if (!IsLenient() && (charClasses[ch] & 2) == 0) throw new ApiException(204, "Invalid character " + ch + " used as the Attribute Name");
                tokenStart = position - 1;
                state = 4;
              }
              break;
            case 4:
              // State 4: the attribute name ends at whitespace, '=', '>' or '/'. Whitespace and
              // '=' wait for a value. '>' or '/' end a valueless attribute: its token span is
              // empty, so its value is "". For example, `<input disabled>` gives disabled="".
              while (true) {
                bool isSpace = (charClasses[ch] & 1) != 0;
                bool isClose = ch == '>';
                bool isEquals = ch == '=';
                bool isSlash = ch == '/';
                if (isSpace || isClose || isEquals || isSlash) {
                  tokenEnd = position - 1;
                  EndAttributeName();
                  if (isSpace) {
                    state = 5;
                    tokenStart = position;
                  }
                  else if (isEquals) {
                    state = 6;
                  }
                  else {
                    tokenEnd = position - 1;
                    EndAttribute();
                    if (isClose) {
                      textStart = position;
                      if (Chars[position - 2] == '/') {
                        EmptyElement();
                      }
                      else {
                        StartElement(false);
                      }
                      state = 8;
                    }
                    else {
                      state = 3;
                    }
                  }
                  break;
                }
                if (!IsLenient() && (charClasses[ch] & 4) == 0) throw new ApiException(204, "Invalid character " + ch + " used as the Attribute Name");
                if (position == end) return;
                ch = Chars[position++];
              }
              break;
            case 5:
              // State 5: after whitespace that follows a name, '=' still leads to a value. '>'
              // closes the tag with the attribute valueless, and any other character ends it
              // valueless and starts the next name.
              while ((charClasses[ch] & 1) != 0) {
                if (position == end) return;
                ch = Chars[position++];
              }
              tokenStart = position - 1;
              switch (ch) {
                case '>':
                  rawEnd = position;
                  tokenEnd = position - 1;
                  EndAttribute();
                  if (Chars[position - 2] == '/') {
                    EmptyElement();
                  }
                  else {
                    StartElement(false);
                  }
                  state = 8;
                  break;
                case '=':
                  state = 6;
                  break;
                default:
                  tokenEnd = position - 1;
                  EndAttribute();
                  tokenStart = position - 1;
                  state = 4;
                  break;
              }
              break;
            case 6:
              // State 6: after '=', a quote starts a quoted value whose token begins after the
              // quote. '&' starts a value buffered from the first character. '>' gives an empty
              // value, which strict mode rejects. Anything else begins an unquoted value.
              while ((charClasses[ch] & 1) != 0) {
                if (position == end) return;
                ch = Chars[position++];
              }
              switch (ch) {
                case '>':
                  if (strict) {
                    throw new ApiException(204, "Invalid XML markup.");
                  }
                  rawEnd = position;
                  tokenEnd = position - 1;
                  EndAttribute();
                  if (Chars[position - 2] == '/') {
                    EmptyElement();
                  }
                  else {
                    StartElement(false);
                  }
                  state = 8;
                  break;
                case '\'':
                  state = 11;
                  tokenStart = position;
                  break;
                case '\"':
                  state = 12;
                  tokenStart = position;
                  break;
                case '&':
                  state = 15;
                  entityStart = position;
                  attributeValueBuffered = true;
                  attributeValue.SetLength(0);
                  break;
                default:
                  tokenStart = position - 1;
                  state = 7;
                  break;
              }
              break;
            case 7:
              // State 7: an unquoted value ends at whitespace or '>'. A '/' just before '>' is
              // left out of the value and makes the element self-closing, so `<a b=c/>` gives
              // b="c". '&' switches to buffered entity handling.
              while (true) {
                bool isClose = ch == '>';
                if (ch == '&') {
                  if (!attributeValueBuffered) {
                    attributeValueBuffered = true;
                    attributeValue.SetLength(0);
                  }
                  tokenEnd = position - 1;
                  state = 15;
                  entityStart = position;
                  break;
                }
                if ((charClasses[ch] & 1) != 0 || isClose) {
                  tokenEnd = position - 1;
                  bool selfClosing = Chars[position - 2] == '/';
                  if (isClose && selfClosing) {
                    tokenEnd = position - 2;
                  }
                  rawEnd = position;
                  EndAttribute();
                  if (isClose) {
                    textStart = position;
                    if (selfClosing) {
                      EmptyElement();
                    }
                    else {
                      StartElement(false);
                    }
                    state = 8;
                  }
                  else {
                    state = 3;
                  }
                  break;
                }
                if (position == end) return;
                ch = Chars[position++];
              }
              break;
            case 11:
              // States 11 and 12: a quoted value runs to the matching quote, and entities inside
              // it are buffered unless treatEntityAsText is set. After the quote, the scanner goes
              // back to looking for attributes.
              while (true) {
                if (ch == '&' && !treatEntityAsText) {
                  if (!attributeValueBuffered) {
                    attributeValueBuffered = true;
                    attributeValue.SetLength(0);
                  }
                  tokenEnd = position - 1;
                  entityStart = position;
                  state = 16;
                  break;
                }
                if (ch == '\'') {
                  tokenEnd = position - 1;
                  EndAttribute();
                  state = 3;
                  break;
                }
                if (position == end) return;
                ch = Chars[position++];
              }
              break;
            case 12:
              while (true) {
                if (ch == '&' && !treatEntityAsText) {
                  if (!attributeValueBuffered) {
                    attributeValueBuffered = true;
                    attributeValue.SetLength(0);
                  }
                  tokenEnd = position - 1;
                  entityStart = position;
                  state = 17;
                  break;
                }
                if (ch == '\"') {
                  tokenEnd = position - 1;
                  EndAttribute();
                  state = 3;
                  break;
                }
                if (position == end) return;
                ch = Chars[position++];
              }
              break;
            case 13:
              // State 13: after "</", a character that cannot start a name turns the "</" back
              // into text. Otherwise the name is read and state 29 looks at the character that
              // ends it.
              if (Chars[position - 2] == '/' && (charClasses[ch] & 2) == 0) {
                textStart--;
                state = 0;
                position--;
                break;
              }
              while ((charClasses[ch] & 4) != 0) {
                if (position == end) return;
                ch = Chars[position++];
              }
              state = 29;
              tokenEnd = position - 1;
              again = true;
              break;
            case 29:
              // State 29: whitespace after the end-tag name is skipped one character at a time. At
              // the first other character the element is closed. Anything but '>' moves to state
              // 18.
              if ((charClasses[ch] & 1) == 0) {
                rawEnd = position;
                EndElement(false);
                state = (ch != '>') ? 18 : 8;
              }
              break;
            case 18:
              // State 18: extra characters in an end tag are an error in strict mode; otherwise
              // they are skipped up to the '>'.
              if (strict) {
                throw new ApiException(204, "Invalid XML markup.");
              }
              if (ch == '>') {
                state = 0;
              }
              break;
            default:
              break;
          }
        }
      }
    }

    /// <summary>
    /// Runs the same state machine as Scan with the same states and transitions. The difference is
    /// that self-closing elements and end tags go through EmptyElementAsync and EndElementAsync and
    /// are awaited, so the handler's end-element step finishes before scanning goes on. States 3,
    /// 25 and 24 are written with their tests in a different order but behave the same way.
    /// </summary>
    private async Task ScanAsync(int end) {
      while (position != end) {
        char ch = Chars[position];
        position++;
        bool again = true;
        while (again) {
          again = false;
          switch (state) {
            case 8:
              while ((charClasses[ch] & 1) != 0) {
                if (position == end) return;
                ch = Chars[position++];
              }
              if (ch == '<' || !preserveWhitespace) {
                rawEnd = position - 1;
                textEnd = position - 1;
                tokenStart = position - 1;
                FlushText(1);
              }
              state = 0;
              again = true;
              break;
            case 0:
              while (true) {
                if (ch == '&' && !treatEntityAsText) {
                  textEnd = position - 1;
                  entityStart = position;
                  state = 14;
                  break;
                }
                if (ch == '<') {
                  rawEnd = position - 1;
                  textEnd = position - 1;
                  tokenStart = position;
                  FlushText(2);
                  state = 2;
                  if (!streamAttributes) Attributes = new ObjectList2();
                  break;
                }
                if (ch == '\n' && flushOnNewLine) {
                  rawEnd = position;
                  textEnd = position;
                  FlushText(3);
                }
                if (position == end) return;
                ch = Chars[position++];
              }
              break;
            case 14:
              while (state == 14) {
                if ((charClasses[ch] & 4) == 0 && (ch != '#')) {
                  rawEnd = position;
                  entityEnd = position - 1;
                  FlushText(0);
                  string text = ResolveEntity(ch);
                  textEnd = position;
                  EmitEntityText(text);
                  state = 0;
                  if (ch != ';') {
                    textStart--;
                    position--;
                    break;
                  }
                }
                else {
                  if (position == end) return;
                  ch = Chars[position++];
                }
              }
              break;
            case 15:
              while (state == 15) {
                if ((charClasses[ch] & 4) == 0 && (ch != '#')) {
                  rawEnd = position;
                  entityEnd = position - 1;
                  string text = ResolveEntity(ch);
                  if (tokenEnd > tokenStart) attributeValue.Append(Substring(tokenStart, tokenEnd));
                  attributeValue.Append(text);
                  state = 7;
                  if (ch != ';') {
                    position--;
                    break;
                  }
                  tokenStart = position;
                }
                else {
                  if (position == end) return;
                  ch = Chars[position++];
                }
              }
              break;
            case 16:
              while (state == 16) {
                if ((charClasses[ch] & 4) == 0 && (ch != '#')) {
                  rawEnd = position;
                  entityEnd = position - 1;
                  string text = ResolveEntity(ch);
                  attributeValue.Append(Substring(tokenStart, tokenEnd));
                  attributeValue.Append(text);
                  tokenEnd = tokenStart = entityEnd;
                  state = 11;
                  if (ch != ';') {
                    position--;
                    break;
                  }
                  tokenStart = position;
                }
                else {
                  if (position == end) return;
                  ch = Chars[position++];
                }
              }
              break;
            case 17:
              while (state == 17) {
                if ((charClasses[ch] & 4) == 0 && (ch != '#')) {
                  rawEnd = position;
                  entityEnd = position - 1;
                  string text = ResolveEntity(ch);
                  attributeValue.Append(Substring(tokenStart, tokenEnd));
                  attributeValue.Append(text);
                  tokenEnd = tokenStart = entityEnd;
                  state = 12;
                  if (ch != ';') {
                    position--;
                    break;
                  }
                  tokenStart = position;
                }
                else {
                  if (position == end) return;
                  ch = Chars[position++];
                }
              }
              break;
            case 21:
              while (state == 21) {
                if (ch == '>' && Chars[position - 2] == '?') {
                  rawEnd = position;
                  tokenEnd = position - 2;
                  EmitProcessingInstruction();
                  state = 8;
                  break;
                }
                else {
                  if (position == end) return;
                  ch = Chars[position++];
                }
              }
              break;
            case 19:
              if (ch == '-') {
                tokenStart = position;
                state = 20;
                break;
              }
              state = 23;
              break;
            case 20:
              while (state == 20) {
                if (ch == '-') {
                  state = 30;
                  break;
                }
                else {
                  if (position == end) return;
                  ch = Chars[position++];
                }
              }
              break;
            case 30:
              if (ch == '-') {
                state = 31;
                break;
              }
              state = 20;
              break;
            case 31:
              if (htmlComments) {
                if (ch == '-') {
                  state = 19;
                  break;
                }
                else if (Char.IsWhiteSpace(ch)) {
                  if (Chars[position - 3] == '-' && Chars[position - 2] == '-') {
                    rawEnd = position;
                    tokenEnd = position - 3;
                    EmitComment();
                  }
                  break;
                }
              }
              if (ch != '>') {
                throw new ApiException(204, "Invalid XML: extra characters in comment declaration.");
              }
              rawEnd = position;
              tokenEnd = position - 3;
              EmitComment();
              textStart = position;
              state = 8;
              break;
            case 25:
              while (state == 25) {
                if (ch == '[') {
                  state = 24;
                  textStart = position;
                  tokenEnd = position - 1;
                  break;
                }

                if (ch == '>' && Chars[position - 2] == ']') {
                  rawEnd = position;
                  tokenEnd = position - 2;
                  EmitSection();
                  state = 0;
                  break;
                }
                if (position == end) return;
                ch = Chars[position++];
              }
              break;
            case 24:
              while (state == 24) {
                if (ch == '>' && Chars[position - 2] == ']' && Chars[position - 3] == ']') {
                  rawEnd = position;
                  textEnd = position - 3;
                  EmitSection();
                  state = 0;
                  break;
                }
                if (position == end) return;
                ch = Chars[position++];
              }
              break;
            case 22:
              switch (ch) {
                case '[':
                  tokenStart = position;
                  state = 25;
                  break;
                case '-':
                  state = 19;
                  break;
                case '>':
                  textStart = position;
                  state = 8;
                  break;
                default:
                  state = 23;
                  break;
              }
              break;
            case 23:
              while (state == 23) {
                switch (ch) {
                  case '>':
                    rawEnd = position;
                    tokenEnd = position - 1;
                    EmitDeclaration();
                    state = 8;
                    break;
                  case '[':
                    state = 28;
                    break;
                  case '\"':
                    state = 27;
                    break;
                  case '\'':
                    state = 26;
                    break;
                  default:
                    if (position == end) return;
                    ch = Chars[position++];
                    break;
                }
              }
              break;
            case 28:
              while (state == 28) {
                if (ch == ']') {
                  state = 23;
                }
                else {
                  if (position == end) return;
                  ch = Chars[position++];
                }
              }
              break;
            case 26:
              while (state == 26) {
                if (ch == '\'') {
                  state = 23;
                }
                else {
                  if (position == end) return;
                  ch = Chars[position++];
                }
              }
              break;
            case 27:
              while (state == 27) {
                if (ch == '\"') {
                  state = 23;
                }
                else {
                  if (position == end) return;
                  ch = Chars[position++];
                }
              }
              break;
            case 2:
              elementStart = position - 2;
              if ((charClasses[ch] & 2) == 0 && ch != '/' && ch != '?' && ch != '!') {
                textStart = position - 2;
                state = 0;
                position--;
                if (!IsLenient() && validateLessThanSign && Chars[position - 1] == '<') throw new ApiException(204, "Unescaped character < in the XML");
                break;
              }
              state = 1;
              again = true;
              break;
            case 1:
              while ((charClasses[ch] & 4) != 0) {
                if (position == end) return;
                ch = Chars[position++];
              }
              rawEnd = position;
              if (ch == '!') {
                tokenStart = position;
                FlushText(0);
                state = 22;
                break;
              }
              if (ch == '?') {
                tokenStart = position;
                FlushText(0);
                state = 21;
                break;
              }
              if (ch == '/' && Chars[position - 2] == '<') {
                state = 13;
                tokenStart = position;
                break;
              }
              if (inScript) {
                textStart = textStart - 1;
                state = 0;
                position = position - 1;
                break;
              }
              tokenEnd = position - 1;
              StartElementName();
              if (ch == '>') {
                textStart = position;
                if (Chars[position - 2] == '/') {
                  // Only self-closing and end-tag events are awaited; start tags are still
                  // reported synchronously through StartElement.
                  await EmptyElementAsync();
                }
                else {
                  StartElement(false);
                }
                state = 8;
              }
              else {
                state = 3;
              }
              break;
            case 3:
              while ((charClasses[ch] & 1) != 0 || ch == '/') {
                textStart = position;
                if (position == end) return;
                ch = Chars[position++];
              }
              // Same decision as in Scan with the branches swapped: a non-'>' character starts an
              // attribute name, and '>' closes the tag.
              if (ch != '>') {
                if (!IsLenient() && (charClasses[ch] & 2) == 0) throw new ApiException(204, "Invalid character " + ch + " used as the Attribute Name");
                tokenStart = position - 1;
                state = 4;
              }
              else {
                rawEnd = position;
                textStart = position;
                if (Chars[position - 2] == '/') {
                  await EmptyElementAsync();
                }
                else {
                  StartElement(false);
                }
                state = 8;
              }
              break;
            case 4:
              while (true) {
                bool isSpace = (charClasses[ch] & 1) != 0;
                bool isClose = ch == '>';
                bool isEquals = ch == '=';
                bool isSlash = ch == '/';
                if (isSpace || isClose || isEquals || isSlash) {
                  tokenEnd = position - 1;
                  EndAttributeName();
                  if (isSpace) {
                    state = 5;
                    tokenStart = position;
                  }
                  else if (isEquals) {
                    state = 6;
                  }
                  else {
                    tokenEnd = position - 1;
                    EndAttribute();
                    if (isClose) {
                      textStart = position;
                      if (Chars[position - 2] == '/') {
                        await EmptyElementAsync();
                      }
                      else {
                        StartElement(false);
                      }
                      state = 8;
                    }
                    else {
                      state = 3;
                    }
                  }
                  break;
                }
                if (!IsLenient() && (charClasses[ch] & 4) == 0) throw new ApiException(204, "Invalid character " + ch + " used as the Attribute Name");
                if (position == end) return;
                ch = Chars[position++];
              }
              break;
            case 5:
              while ((charClasses[ch] & 1) != 0) {
                if (position == end) return;
                ch = Chars[position++];
              }
              tokenStart = position - 1;
              switch (ch) {
                case '>':
                  rawEnd = position;
                  tokenEnd = position - 1;
                  EndAttribute();
                  if (Chars[position - 2] == '/') {
                    await EmptyElementAsync();
                  }
                  else {
                    StartElement(false);
                  }
                  state = 8;
                  break;
                case '=':
                  state = 6;
                  break;
                default:
                  tokenEnd = position - 1;
                  EndAttribute();
                  tokenStart = position - 1;
                  state = 4;
                  break;
              }
              break;
            case 6:
              while ((charClasses[ch] & 1) != 0) {
                if (position == end) return;
                ch = Chars[position++];
              }
              switch (ch) {
                case '>':
                  if (strict) {
                    throw new ApiException(204, "Invalid XML markup.");
                  }
                  rawEnd = position;
                  tokenEnd = position - 1;
                  EndAttribute();
                  if (Chars[position - 2] == '/') {
                    await EmptyElementAsync();
                  }
                  else {
                    StartElement(false);
                  }
                  state = 8;
                  break;
                case '\'':
                  state = 11;
                  tokenStart = position;
                  break;
                case '\"':
                  state = 12;
                  tokenStart = position;
                  break;
                case '&':
                  state = 15;
                  entityStart = position;
                  attributeValueBuffered = true;
                  attributeValue.SetLength(0);
                  break;
                default:
                  tokenStart = position - 1;
                  state = 7;
                  break;
              }
              break;
            case 7:
              while (true) {
                bool isClose = ch == '>';
                if (ch == '&') {
                  if (!attributeValueBuffered) {
                    attributeValueBuffered = true;
                    attributeValue.SetLength(0);
                  }
                  tokenEnd = position - 1;
                  state = 15;
                  entityStart = position;
                  break;
                }
                if ((charClasses[ch] & 1) != 0 || isClose) {
                  tokenEnd = position - 1;
                  bool selfClosing = Chars[position - 2] == '/';
                  if (isClose && selfClosing) {
                    tokenEnd = position - 2;
                  }
                  rawEnd = position;
                  EndAttribute();
                  if (isClose) {
                    textStart = position;
                    if (selfClosing) {
                      await EmptyElementAsync();
                    }
                    else {
                      StartElement(false);
                    }
                    state = 8;
                  }
                  else {
                    state = 3;
                  }
                  break;
                }
                if (position == end) return;
                ch = Chars[position++];
              }
              break;
            case 11:
              while (true) {
                if (ch == '&' && !treatEntityAsText) {
                  if (!attributeValueBuffered) {
                    attributeValueBuffered = true;
                    attributeValue.SetLength(0);
                  }
                  tokenEnd = position - 1;
                  entityStart = position;
                  state = 16;
                  break;
                }
                if (ch == '\'') {
                  tokenEnd = position - 1;
                  EndAttribute();
                  state = 3;
                  break;
                }
                if (position == end) return;
                ch = Chars[position++];
              }
              break;
            case 12:
              while (true) {
                if (ch == '&' && !treatEntityAsText) {
                  if (!attributeValueBuffered) {
                    attributeValueBuffered = true;
                    attributeValue.SetLength(0);
                  }
                  tokenEnd = position - 1;
                  entityStart = position;
                  state = 17;
                  break;
                }
                if (ch == '\"') {
                  tokenEnd = position - 1;
                  EndAttribute();
                  state = 3;
                  break;
                }
                if (position == end) return;
                ch = Chars[position++];
              }
              break;
            case 13:
              if (Chars[position - 2] == '/' && (charClasses[ch] & 2) == 0) {
                textStart--;
                state = 0;
                position--;
                break;
              }
              while ((charClasses[ch] & 4) != 0) {
                if (position == end) return;
                ch = Chars[position++];
              }
              state = 29;
              tokenEnd = position - 1;
              again = true;
              break;
            case 29:
              if ((charClasses[ch] & 1) == 0) {
                rawEnd = position;
                // The end event is awaited before the state changes, so a handler that throws
                // leaves the scanner in state 29.
                await EndElementAsync(false);
                state = (ch != '>') ? 18 : 8;
              }
              break;
            case 18:
              if (strict) {
                throw new ApiException(204, "Invalid XML markup.");
              }
              if (ch == '>') {
                state = 0;
              }
              break;
            default:
              break;
          }
        }
      }
    }
    /// <summary>
    /// Copy-on-write for the class table. Every instance starts sharing the static table, and the
    /// first customization copies all 65536 entries, so other parsers are unaffected.
    /// </summary>
    private void EnsureOwnCharClasses() {
      if (charClasses == CharClasses) {
        charClasses = new byte[CharClasses.Length];
        Array.Copy(CharClasses, 0, charClasses, 0, CharClasses.Length);
      }
    }
    /// <summary>
    /// Matches name=value pairs inside processing-instruction text. Group 1 is the name, group 2
    /// the optional opening quote, and group 3 the value. With a quote, the lookbehind lets the
    /// value run to the matching quote; without one, only word characters are taken. For example,
    /// encoding='UTF-8' gives "encoding" and "UTF-8".
    /// </summary>
    private static RegexPattern AttributePattern;
    /// <summary>
    /// Bit flags for each UTF-16 code unit: 1 is whitespace, 2 can start a name, and 4 can continue
    /// a name. Scan tests these bits.
    /// </summary>
    public static byte[] CharClasses;
    static XmlTextParser() {
      AttributePattern = new RegexPattern("(\\w*)=(\"|')?((?:(?<=')[^']*)|(?:(?<=\")[^\"]*)|[\\w]*)\\2?");
      CharClasses = new byte[65536];
      // The whitespace bit goes to space, tab, line feed, carriage return and form feed.
      CharClasses[32] |= 1;
      CharClasses[9] |= 1;
      CharClasses[10] |= 1;
      CharClasses[13] |= 1;
      CharClasses[12] |= 1;
      // ':', '_', ASCII letters and the ranges below get both name bits. The ranges follow the XML
      // name-start character ranges inside the 16-bit code range.
      CharClasses[58] |= 2 | 4;
      CharClasses[95] |= 2 | 4;
      int code = 65;
      while (code <= 90) {
        CharClasses[code] |= 2 | 4;
        code++;
      }
      code = 97;
      while (code <= 122) {
        CharClasses[code] |= 2 | 4;
        code++;
      }
      code = 192;
      while (code <= 214) {
        CharClasses[code] |= 2 | 4;
        code++;
      }
      code = 216;
      while (code <= 246) {
        CharClasses[code] |= 2 | 4;
        code++;
      }
      code = 248;
      while (code <= 767) {
        CharClasses[code] |= 2 | 4;
        code++;
      }
      code = 880;
      while (code <= 893) {
        CharClasses[code] |= 2 | 4;
        code++;
      }
      code = 895;
      while (code <= 8191) {
        CharClasses[code] |= 2 | 4;
        code++;
      }
      code = 8204;
      while (code <= 8205) {
        CharClasses[code] |= 2 | 4;
        code++;
      }
      code = 8304;
      while (code <= 8591) {
        CharClasses[code] |= 2 | 4;
        code++;
      }
      code = 0x2C00;
      while (code <= 12271) {
        CharClasses[code] |= 2 | 4;
        code++;
      }
      code = 12289;
      while (code <= 0xD7FF) {
        CharClasses[code] |= 2 | 4;
        code++;
      }
      code = 63744;
      while (code <= 64975) {
        CharClasses[code] |= 2 | 4;
        code++;
      }
      code = 65008;
      while (code <= 65533) {
        CharClasses[code] |= 2 | 4;
        code++;
      }
      // '-', '.', the middle dot, digits, combining marks and the two connector punctuation
      // characters can continue a name but cannot start one.
      CharClasses[45] |= 4;
      CharClasses[46] |= 4;
      CharClasses[183] |= 4;
      code = 48;
      while (code <= 57) {
        CharClasses[code] |= 4;
        code++;
      }
      code = 768;
      while (code <= 879) {
        CharClasses[code] |= 4;
        code++;
      }
      code = 8255;
      while (code <= 8256) {
        CharClasses[code] |= 4;
        code++;
      }
    }
    /// <summary>
    /// These static helpers read the shared table, so per-instance additions from SetExtraNameChars
    /// or SetAllowLeadingDigit do not affect them.
    /// </summary>
    internal static bool IsNameStartChar(char c) {
      return (CharClasses[c] & 2) != 0;
    }
    internal static bool IsNameChar(char c) {
      return (CharClasses[c] & 4) != 0;
    }
    /// <summary>
    /// Shared static table until EnsureOwnCharClasses gives this instance its own copy. Scan reads
    /// this field and not the static one.
    /// </summary>
    private byte[] charClasses = CharClasses;

    /// <summary>
    /// Forwards text to the handler when one was given; without a handler the event is dropped.
    /// Most of the On* methods below follow the same pattern.
    /// </summary>
    public void OnText(string text) {
      if (handler != null) {
        handler.uR(text);
      }
    }

    public void OnNamespace(string prefix, string uri) {
      if (handler != null) {
        handler.AO(prefix, uri);
      }
    }


    public void OnEndPrefixMapping(string prefix) {
      if (handler != null) {
        handler.uf(prefix);
      }
    }

    public void OnIgnorableWhitespace(string text) {
      if (handler != null) {
        handler.um(text);
      }
    }

    /// <summary>
    /// The handler receives the current value in a one-element array and may replace it. Whatever
    /// it leaves in the array becomes the entity's text that ResolveEntity returns.
    /// </summary>
    public void OnEvalEntity(string entity, TextBuilder value) {
      if (handler != null) {
        string[] result = new string[] { value.GetText() };

        handler.As(entity, result);
        value.SetLength(0);
        value.Append(result[0]);
      }
    }
    public void OnStartElement(string namespaceUri, string localName, string qualifiedName, bool selfClosing) {
      if (handler != null) {
        handler.c(namespaceUri, localName, qualifiedName, selfClosing);
      }
    }

    public void OnEndElement(string namespaceUri, string localName, string qualifiedName, bool selfClosing) {
      if (handler != null) {
        handler.t(namespaceUri, localName, qualifiedName, selfClosing);
      }
    }

    /// <summary>
    /// Calls the handler's synchronous end-element method, so awaiting this completes as soon as
    /// the handler returns.
    /// </summary>
    public async Task OnEndElementAsync(string namespaceUri, string localName, string qualifiedName, bool selfClosing) {
      if (handler != null) {
        handler.t(namespaceUri, localName, qualifiedName, selfClosing);
      }
    }
    public void OnAttribute(string name, string value) {
    }

    public void OnProcessingInstruction(string text) {
      if (handler != null) {
        handler.uQ(text);
      }
    }

    public void OnComment(string text) {
      if (handler != null) {
        handler.uX(text);
      }
    }

    public void OnSection(string name, string content) {
      if (handler != null) {
        handler.Aw(name, content);
      }
    }

    public void OnDeclaration(string text) {
      if (handler != null) {
        handler.uc(text);
      }
    }
    /// <summary>
    /// Error reports from unknown prefixes that are ignored arrive here and go to the handler.
    /// Without a handler they are dropped.
    /// </summary>
    public override void FireError(int code, string message) {
      if (handler != null) {
        handler.FireError(code, message);
      }
    }
  }
}
