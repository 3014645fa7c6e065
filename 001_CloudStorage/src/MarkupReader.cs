/*
 * Incremental markup tokenizer. Callers push text with AppendString or AppendChars, and Scan walks
 * it one character at a time through a numbered state machine. Each recognized piece is reported
 * to an optional ParseEventSink: character data, start and end tags, attributes, comments,
 * declarations, doctype and bracketed sections. All offsets (token, text, entity, eventEnd,
 * discardPosition, position) index one shared StringBuilder. With content caching the buffer is
 * kept whole; without it, CompactBuffer shifts it left before each append. In strict mode tags are
 * balance-checked and prefixes resolved; with tree building, ParseNode objects are linked so paths
 * can select a current node. Callers append, call Finish to flush and validate, then Close or
 * ResetParser to start over.
 */
#region Using directives

using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;

#endregion

namespace CloudStorage {

/// <summary>
/// All parser state lives in instance fields. A chunk can therefore end mid-token, and the next
/// append resumes from the saved state and offsets.
/// </summary>
internal sealed class MarkupReader : StringUtil {

  /// <summary>
  /// Bit flags kept per UTF-16 code unit, and one character may carry several. For example, 'a'
  /// holds SpaceFlag-free NameStartFlag|NameCharFlag (6), while '5' holds only NameCharFlag (4)
  /// unless leading digits are allowed.
  /// </summary>
  private const byte SpaceFlag = 1;
  private const byte NameStartFlag = 2;
  private const byte NameCharFlag = 4;

  /// <summary>
  /// Used by HandleProcessingInstruction to pull name=value pairs out of a declaration's text.
  /// </summary>
  private static PatternMatcher declarationAttributePattern;
  /// <summary>
  /// One byte per possible char value (65536 entries), so any char can index it without a bounds
  /// check. Instances read it through activeFlags and must copy it before customizing.
  /// </summary>
  public static byte[] CharFlags;

  /// <summary>
  /// Stack of prefix bindings. ReadElementName pushes a level per element and EndElement pops it,
  /// both only in strict mode.
  /// </summary>
  private NamespaceScope2 namespaceScope;
  private string nameStartChars;
  private string spaceChars;
  /// <summary>
  /// Result of the last SelectNodeByXPath, which may be null. It is reused only while cachedXPath
  /// still equals the requested absolute path.
  /// </summary>
  private ParseNode cachedXPathNode;
  private string cachedXPath;
  /// <summary>
  /// Everything in the buffer before this offset has already been reported, so CompactBuffer may
  /// drop it.
  /// </summary>
  private int discardPosition;
  /// <summary>
  /// End offset of the most recently recognized event. Handlers copy it into discardPosition once
  /// the event has been delivered.
  /// </summary>
  private int eventEnd;
  /// <summary>
  /// Number of characters CompactBuffer has removed from the front of the buffer. Adding it to a
  /// buffer offset gives the offset in the whole input.
  /// </summary>
  private int bufferOffset;
  /// <summary>
  /// Pending character data is buffer[textStart, textEnd). The range is empty when textStart &gt;=
  /// textEnd.
  /// </summary>
  private int textStart;
  private int textEnd;
  /// <summary>
  /// Range of the current element name, attribute name, attribute value or comment body, depending
  /// on the state.
  /// </summary>
  private int tokenStart;
  private int tokenEnd;
  /// <summary>
  /// Entity name range, excluding the '&amp;' and the terminating character.
  /// </summary>
  private int entityStart;
  private int entityEnd;
  /// <summary>
  /// Offset of the '&lt;' that opened the current tag.
  /// </summary>
  private int elementStart;

  /// <summary>
  /// Points at the shared CharFlags until a customizing setter calls EnsureOwnCharFlags.
  /// </summary>
  private byte[] activeFlags = CharFlags;
  /// <summary>
  /// Current Scan state. 0 is content and 8 is just after markup; the other values are labeled in
  /// Scan.
  /// </summary>
  private int state = 0;
  private NameAtomizer2 nameAtomizer = null;
  private string elementName = null;
  private string attributeName = null;
  /// <summary>
  /// Holds all text appended so far, or, when caching is off, the part not yet compacted away.
  /// </summary>
  protected internal StringBuilder buffer = null;
  /// <summary>
  /// Turned on in this class only by SetBuildTree(true). It enables balance checks and namespace
  /// resolution, and it makes IsLenient false unless reserved characters are allowed.
  /// </summary>
  private bool strictMode = false;
  private bool buildTree = false;
  private bool cacheContent = true;
  private bool validateLessThanSign = true;
  private bool allowReservedCharacters = false;
  private bool htmlComments = false;
  /// <summary>
  /// Raw prefix:name strings of open elements, pushed in strict mode and compared against closing
  /// tags.
  /// </summary>
  protected internal ObjectList elementStack = null;
  protected internal ObjectList namespaceDecls = null;
  private bool collectNamespaceDecls = true;
  /// <summary>
  /// Path recorded by the last successful SelectNode. It is the node's resolved path when
  /// resolveXPathOnSet is set.
  /// </summary>
  private string currentXPath = "";
  private bool resolveXPathOnSet = true;
  protected internal ObjectList attributes = null;
  protected internal ParseNode documentRoot = null;
  protected internal ParseNode currentNode = null;
  /// <summary>
  /// Bit 1 means ignore unknown attribute prefixes and bit 2 means ignore unknown element prefixes.
  /// The default 3 sets both.
  /// </summary>
  private int prefixOptions = 3;
  private bool normalizeNewlines = true;
  private bool inScript = false;
  private bool preserveWhitespace = false;
  private bool errorOnEmptyAttr = false;
  /// <summary>
  /// Offset of the next unread character. When Scan returns normally, it equals the buffer length.
  /// </summary>
  private int position = 0;
  /// <summary>
  /// Collects the pieces of an attribute value that contains entities: the text before each entity
  /// plus its expansion. hasEntityValue tells GetCurrentText to use it.
  /// </summary>
  private CharBuffer entityValue = new CharBuffer();
  private bool hasEntityValue = false;
  private ParseEventSink eventSink = null;
  /// <summary>
  /// When set, Feed calls base.S after every scan.
  /// </summary>
  private bool checkPendingException = true;
  private bool allowLeadingDigit = false;
  private bool treatEntityAsText = false;
  protected internal bool keepPrefixes = true;
  private bool disableEntityEvent = false;
  private bool isStreaming = false;
  /// <summary>
  /// Value 1 makes ExpandEntity decode built-in entities even when no tree is being built.
  /// </summary>
  private int stringProcessingMode = 0;
  private string encoding = "";
  /// <summary>
  /// QualifiedName2 for each open element in strict mode. AddNamespace also patches empty URIs in
  /// it.
  /// </summary>
  private Stack<QualifiedName2> nameStack = new Stack<QualifiedName2>();

  /// <summary>
  /// Builds the shared character table once for all instances.
  /// </summary>
  static MarkupReader() {
    // Group 1 is the name, group 2 the optional opening quote, and group 3 the value; \2? consumes
    // the matching closing quote. For version="1.0", the second lookbehind branch matches, giving
    // name version and value 1.0. For a=b, the unquoted [\w]* branch yields b.
    declarationAttributePattern = new PatternMatcher("(\\w*)=(\"|')?((?:(?<=')[^']*)|(?:(?<=\")[^\"]*)|[\\w]*)\\2?");
    CharFlags = new byte[65536];

    // These five characters count as whitespace everywhere the scanner tests SpaceFlag.
    CharFlags[' '] |= SpaceFlag;
    CharFlags['\t'] |= SpaceFlag;
    CharFlags['\n'] |= SpaceFlag;
    CharFlags['\r'] |= SpaceFlag;
    CharFlags['\f'] |= SpaceFlag;

    // Characters that may start a name also continue it. Gaps between the listed ranges are left
    // unflagged.
    CharFlags[':'] |= NameStartFlag | NameCharFlag;
    CharFlags['_'] |= NameStartFlag | NameCharFlag;
    MarkRange('A', 'Z', NameStartFlag | NameCharFlag);
    MarkRange('a', 'z', NameStartFlag | NameCharFlag);
    MarkRange(0xC0, 0xD6, NameStartFlag | NameCharFlag);
    MarkRange(0xD8, 0xF6, NameStartFlag | NameCharFlag);
    MarkRange(0xF8, 0x2FF, NameStartFlag | NameCharFlag);
    MarkRange(0x370, 0x37D, NameStartFlag | NameCharFlag);
    MarkRange(0x37F, 0x1FFF, NameStartFlag | NameCharFlag);
    MarkRange(0x200C, 0x200D, NameStartFlag | NameCharFlag);
    MarkRange(0x2070, 0x218F, NameStartFlag | NameCharFlag);
    MarkRange(0x2C00, 0x2FEF, NameStartFlag | NameCharFlag);
    MarkRange(0x3001, 0xD7FF, NameStartFlag | NameCharFlag);
    MarkRange(0xF900, 0xFDCF, NameStartFlag | NameCharFlag);
    MarkRange(0xFDF0, 0xFFFD, NameStartFlag | NameCharFlag);

    // Characters flagged here may appear inside a name but not at its start.
    CharFlags['-'] |= NameCharFlag;
    CharFlags['.'] |= NameCharFlag;
    CharFlags[0xB7] |= NameCharFlag;
    MarkRange('0', '9', NameCharFlag);
    MarkRange(0x300, 0x36F, NameCharFlag);
    MarkRange(0x203F, 0x2040, NameCharFlag);
  }

  /// <summary>
  /// Both bounds are inclusive; for example, MarkRange('0','9',…) flags ten entries. Flags are ORed
  /// in, so earlier marks survive.
  /// </summary>
  private static void MarkRange(int first, int last, byte flags) {
    for (int index = first; index <= last; index++) {
      CharFlags[index] |= flags;
    }
  }

  /// <summary>
  /// Reads the shared table, not an instance's activeFlags, so per-instance customizations are not
  /// seen here.
  /// </summary>
  internal static bool IsNameStartChar(char ch) {
    return (CharFlags[ch] & NameStartFlag) != 0;
  }

  internal static bool IsNameChar(char ch) {
    return (CharFlags[ch] & NameCharFlag) != 0;
  }

  // **************************************************************************
  // Constructors/initialization

  /** Create a new SAX XMLParser. */
  public MarkupReader(object sink, object owner) : base(owner) {
    // Any other sink object is ignored. Every On* dispatcher then finds eventSink null and drops
    // its event.
    if (sink is ParseEventSink) {
      eventSink = (ParseEventSink)sink;
    }

    // Creates the collections before ResetState clears them and sets the initial state.
    Initialize();
  }

  // **************************************************************************
  // Public methods

  /** Closes the XMLParser, cleans up resources. */
  public override void Reset(bool value) {
    // Drops the collections and buffer; Initialize is not run again here, so these fields stay
    // null afterwards.
    elementStack = null;
    namespaceScope = null;
    attributes = null;
    namespaceDecls = null;
    nameAtomizer = null;

    documentRoot = null;
    this.currentNode = null;
    buffer = null;

    base.Reset(value);
  }

  // **************************************************************************
  // Protected methods

  protected internal override string GetProperty(ConfigLine setting) {
    // Each setting is either read (the value returned as a string) or written (updated, falling
    // through to return ""). Names not matched here go to the base class.
    if (setting.Is("IgnoreBadAttributePrefixes")) {
      if (setting.IsGet()) {
        // bool.ToString() yields "True" or "False"; AllowReservedCharacters below returns the same
        // words literally.
        return GetIgnoreBadAttributePrefixes().ToString() ?? "";
      } else {
        this.SetIgnoreBadAttributePrefixes(setting.BoolValue());
      }
    } else if (setting.Is("IgnoreBadElementPrefixes")) {
      if (setting.IsGet()) {
        return this.GetIgnoreBadElementPrefixes().ToString() ?? "";
      } else {
        this.SetIgnoreBadElementPrefixes(setting.BoolValue());
      }
    } else if (setting.Is("CacheContent")) {
      if (setting.IsGet()) {
        return this.GetCacheContent().ToString() ?? "";
      } else {
        this.SetCacheContent(setting.BoolValue());
      }
    } else if (setting.Is("DisableEvalEntityEvent")) {
      if (setting.IsGet()) {
        return GetDisableEntityEvent().ToString() ?? "";
      } else {
        this.SetDisableEntityEvent(setting.BoolValue());
      }
    } else if (setting.Is("HTMLComments")) {
      if (setting.IsGet()) {
        return htmlComments.ToString() ?? "";
      } else {
        htmlComments = setting.BoolValue();
      }
    } else if (setting.Is("ResolveXPathOnSet")) {
      if (setting.IsGet()) {
        return resolveXPathOnSet.ToString() ?? "";
      } else {
        resolveXPathOnSet = setting.BoolValue();
      }
    } else if (setting.Is("CustomNamespace")) {
      if (setting.IsGet()) {
        return "";
      } else {
        // The value has the form prefix:uri, as parsed by AddNamespace. Reading this setting
        // returns "".
        this.AddNamespace(setting.GetValue());
      }
    } else if (setting.Is("PreserveWhitespace")) {
      if (setting.IsGet()) {
        return preserveWhitespace.ToString() ?? "";
      } else {
        preserveWhitespace = setting.BoolValue();
      }
    } else if (setting.Is("ErrorOnEmptyAttr")) {
      if (setting.IsGet()) {
        return errorOnEmptyAttr.ToString() ?? "";
      } else {
        errorOnEmptyAttr = setting.BoolValue();
      }
    } else if (setting.Is("HasXPath") && !setting.IsGet()) {
      // HasXPath has only a set form. It evaluates the given path and returns whether it matched,
      // without moving the current node.
      return this.HasXPathMatch(setting.GetValue()).ToString() ?? "";
    } else if (setting.Is("CheckPendingException")) {
      if (setting.IsGet()) {
        return checkPendingException.ToString() ?? "";
      } else {
        checkPendingException = setting.BoolValue();
      }
    } else if (setting.Is("AllowLeadingDigit")) {
      if (setting.IsGet()) {
        return GetAllowLeadingDigit().ToString() ?? "";
      } else {
        this.SetAllowLeadingDigit(setting.BoolValue());
      }
    } else if (setting.Is("XContents") && setting.IsGet()) {
      return GetXContents();
    } else if (setting.Is("RawText") && setting.IsGet()) {
      return this.GetPendingText();
    } else if (setting.Is("StringProcessingOptions")) {
      if (setting.IsGet()) {
        return this.GetStringProcessingMode().ToString() ?? "";
      } else {
        this.SetStringProcessingMode(setting.IntValue());
      }
    } else if (setting.Is("CurrentElementOffset") && setting.IsGet()) {
      // Without caching the buffer has been compacted, so the removed length is added back. For
      // example, elementStart 10 with bufferOffset 500 reports 510.
      if (!this.cacheContent) {
        return (bufferOffset+elementStart).ToString() ?? "";
      } else {
        return elementStart.ToString() ?? "";
      }
    } else if (setting.Is("ValidateLessThanSign")) {
      if (setting.IsGet()) {
        return validateLessThanSign.ToString() ?? "";
      } else {
        validateLessThanSign = setting.BoolValue();
      }
    } else if (setting.Is("AllowReservedCharacters")) {
      if (setting.IsGet()) {
        return this.allowReservedCharacters?"True":"False";
      } else {
        this.allowReservedCharacters = setting.BoolValue();
      }
    } else if (setting.Is("TreatEntityAsText")) {
      if (setting.IsGet()) {
        return this.GetTreatEntityAsText().ToString() ?? "";
      } else {
        this.SetTreatEntityAsText(setting.BoolValue());
      }
    } else {
      return base.GetProperty(setting);
    }

    // Reached only after a set branch.
    return "";
  }

  // **************************************************************************
  // Pseudo-properties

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
      return keepPrefixes;
  }
  protected internal void SetKeepPrefixes(bool value) {
      keepPrefixes = value;
  }

  protected internal bool GetDisableEntityEvent() {
      return disableEntityEvent;
  }
  protected internal void SetDisableEntityEvent(bool value) {
      disableEntityEvent = value;
  }

  protected internal bool GetIsStreaming() {
      return isStreaming;
  }
  protected internal void SetIsStreaming(bool value) {
      isStreaming = value;
  }

  protected internal int GetStringProcessingMode() {
      return stringProcessingMode;
  }
  protected internal void SetStringProcessingMode(int value) {
      stringProcessingMode = value;
  }

  /// <summary>
  /// Splits at the first colon, so "a:b:c" gives prefix "a" and URI "b:c". A declaration without a
  /// colon is ignored.
  /// </summary>
  public void AddNamespace(string declaration) {
    int colon = declaration.IndexOf(":", System.StringComparison.Ordinal);
    if (colon > -1) {
      String prefix = ByteArrayHelper.Substring(declaration, 0, colon);
      String uri = ByteArrayHelper.SubstringFrom(declaration, colon + 1);
      NamespaceBinding binding = new NamespaceBinding(uri, prefix);
      // collectNamespaceDecls is never set false in this class, so namespaceDecls must exist here.
      if (collectNamespaceDecls) namespaceDecls.Add(binding);

      // check stack first
      int depth = nameStack.Count;
      // While elements are open, the binding is not added to the scope. Instead, open names with
      // this prefix and an empty URI receive it. Only with no open element does it go into
      // namespaceScope.
      if (depth > 0) {
        IEnumerator names = nameStack.GetEnumerator();
        while (names.MoveNext()) {
          QualifiedName2 name = (QualifiedName2)names.Current;
          if (name.Prefix.Equals(prefix) && name.NamespaceUri.Equals("")) name.NamespaceUri = uri;
        }
      } else {
        namespaceScope.Declare(binding);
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
    // -2 is ~1, so ANDing clears bit 1. For example, 3 becomes 2.
    prefixOptions = value?(prefixOptions |  1):(prefixOptions & -2);
  }
  public bool GetIgnoreBadAttributePrefixes() {
    return (prefixOptions & 1) != 0;
  }
  public void SetIgnoreBadElementPrefixes(bool value) {
    // -3 is ~2, so ANDing clears bit 2. For example, 3 becomes 1.
    prefixOptions = value?(prefixOptions |  2):(prefixOptions & -3);
  }
  public bool GetIgnoreBadElementPrefixes() {
    return (prefixOptions & 2) != 0;
  }
  public string GetPendingText() {
    // Text from the last discard point to the end of the last event. It includes markup not yet
    // compacted away.
    return buffer.ToString(discardPosition, eventEnd - discardPosition);
  }
  public string GetValueText() {
    return buffer.ToString(textStart, textEnd - textStart);
  }
  public string GetNameText() {
    return buffer.ToString(tokenStart, tokenEnd - tokenStart);
  }

  /// <summary>
  /// For a="x&amp;amp;y" while building a tree: state 17 stores "x" and "&amp;" in entityValue, and
  /// this call appends the remaining "y", giving "x&amp;y".
  /// </summary>
  public string GetCurrentText() {
    if (hasEntityValue) {
      // Appends the unprocessed tail after the last entity to entityValue itself.
      if (tokenStart < tokenEnd) entityValue.Append(buffer.ToString(tokenStart, tokenEnd - tokenStart));
      return entityValue.GetText();
    }
    // Without entities, the value is just the token range, and "" when the range is empty.
    return tokenEnd <= tokenStart ? "" : buffer.ToString(tokenStart, tokenEnd - tokenStart);
  }

  public string GetTextRange(int start, int end) {
    return buffer.ToString(start, end - start);
  }
  
  // **************************************************************************
  // Private methods

  // Creates the parser's collections and resets its state.

  private void Initialize() {
    elementStack = new ObjectList();
    namespaceScope = new NamespaceScope2();
    attributes = new ObjectList();
    namespaceDecls = new ObjectList();
    this.ResetState();
  }

  /// <summary>
  /// Returns to state 0 with every offset at zero, a fresh name atomizer and buffer, and the
  /// charset set through the base class.
  /// </summary>
  private void ResetState() {
    state = 0;
    inScript = false;
    elementName = "";
    attributeName = "";

    position = 0;
    elementStart = 0;
    discardPosition = 0;
    eventEnd = 0;
    bufferOffset = 0;
    textStart = 0;
    textEnd = 0;
    tokenStart = 0;
    tokenEnd = 0;
    entityStart = 0;
    entityEnd = 0;

    elementStack.Clear(); // this is xmllist of the form prefix:tag
    namespaceScope.Reset();
    documentRoot = null;
    this.currentNode = null;

    attributes.Clear();
    namespaceDecls.Clear();

    // A new atomizer per parse, so interned names from a previous document are not reused.
    nameAtomizer = new NameAtomizer2();

    buffer = new StringBuilder();

    this.SetCharset("utf-8");
  }

  // find an attribute w/ the given namespace (specified using prefix:name)
  internal String GetAttributeValue(string name) {
    // Linear scan comparing each entry's Name() exactly, first match wins. A missing name yields
    // "" unless ErrorOnEmptyAttr is set, in which case it throws.
    for (int index = 0; index < attributes.Count; index++) {
      AttributeEntry entry = (AttributeEntry)attributes[index];
      if (entry.Name().Equals(name)) {
        return entry.Value();
      }
    }
    if (errorOnEmptyAttr) throw (new ServiceException(107, "Attribute does not exist."));
    return "";
  }

  public String GetAttribute(String name) {
    return this.GetAttributeValue(name);
  }

  public void Finish() {
    // Passing true makes a missing tree an error when tree building is on.
    this.FinishParse(true);
  }

  public void AppendText(string text) {
    this.AppendString(text);
  }

  public void Close() {
    ResetParser();
  }

  public bool CanSelect(String xpath) {
    // Besides testing, a found node becomes the current node through SelectNode. An empty path,
    // ".", or no tree returns false without throwing.
    if (xpath==null || xpath.Equals("") || xpath.Equals(".")) {
      return false;
    } else if (documentRoot == null) {
      return false;
    }
    return this.SelectNode(xpath);
  }

  public void SetCacheContent(bool value) {
    this.cacheContent = value;
  }
  public bool GetCacheContent() {
    return this.cacheContent;
  }

  public ObjectList GetAttributes() {
    return attributes;
  }

  internal void AddAttribute(String name, String namespaceUri, String prefix, String value) {
      attributes.Add(new AttributeEntry(name, namespaceUri, prefix, value));
  }

  public ObjectList GetCurrentAttributes() {
    // With no current node, a new empty list is returned, so callers never get null.
    if (this.currentNode == null) return new ObjectList();
    return this.currentNode.GetAttributes();
  }
  
  public string GetNameStartChars() {
    return (nameStartChars==null)?"":nameStartChars;
  }
  public void SetNameStartChars(string chars) {
    // A null or empty argument changes nothing.
    if (chars==null || chars.Length == 0) return;
    // Flags are only ORed in, so characters from earlier calls keep their flags even though the
    // getter reports only the latest string.
    EnsureOwnCharFlags();
    for (int index = 0; index < chars.Length; index++) {
      // Each listed character may both start and continue a name in this instance only.
      this.activeFlags[chars[index]] |= NameStartFlag | NameCharFlag;
    }
    nameStartChars = chars;
  }

  public string GetSpaceChars() {
    return (spaceChars==null)?"":spaceChars;
  }
  public void SetSpaceChars(string chars) {
    if (chars==null || chars.Length == 0) return;
    EnsureOwnCharFlags();
    for (int index = 0; index < chars.Length; index++) {
      // Listed characters become whitespace for this instance only. As with name characters, flags
      // from earlier calls remain.
      this.activeFlags[chars[index]] |= SpaceFlag;
    }
    spaceChars = chars;
  }

  public bool GetAllowLeadingDigit() {
    return allowLeadingDigit;
  }
  public void SetAllowLeadingDigit(bool value) {
    // Only true alters the table, making '0'..'9' valid name starts. The field is what
    // GetAllowLeadingDigit and GetProperty report.
    if (value) {
      this.EnsureOwnCharFlags();
      for (int index = '0'; index <= '9'; index++) {
        this.activeFlags[index] |= NameStartFlag;
      }
    }
    allowLeadingDigit = value;
  }

  public bool GetNormalizeNewlines() {
    return normalizeNewlines;
  }
  public void SetNormalizeNewlines(bool value) {
    normalizeNewlines = value;
  }

  public void SetBuildTree(bool value) {
    // True forces strict mode and content caching, because node offsets refer to the whole buffer.
    // False turns caching off but leaves strictMode unchanged.
    buildTree = value;
    if (value) {
      strictMode = true;
      this.cacheContent = true;
    } else {
      this.cacheContent = false;
    }
  }

  public int GetReadPosition() {
    return position;
  }

  // Appends text to the buffer and parses it.
  public void AppendString(String text) {
    cachedXPath = "";
    if (this.cacheContent) {
      // insert data
      buffer.Append(text);
    } else {
      // start shifting data first.
      CompactBuffer();
      buffer.Append(text);
    }
    // Each scan runs until position reaches the buffer end. So position + length is the new end of
    // the buffer.
    int length = text.Length;
    this.Feed(position+length);
  }
  
  public void AppendChars(char[] chars, int offset, int count) {
    // A null array or negative offset is ignored.
    if (chars==null || offset < 0) return;
    cachedXPath = "";
    // Clips count to the array. For example, length 10, offset 8, count 5 appends 2 characters.
    if (offset+count > chars.Length) count = chars.Length - offset;
    if (this.cacheContent) {
      buffer.Append(chars, offset, count);
    } else {
      CompactBuffer();
      buffer.Append(chars, offset, count);
    }
    cachedXPath = "";
    this.Feed(position+count);
  }

  /// <summary>
  /// Flushes pending text as plain character data before discarding all state, the path cache and
  /// any pending error.
  /// </summary>
  public void ResetParser() {
    // Include pending text in the final flush.
    if (textStart >= textEnd && (state == 8 || state == 0 || state == 14)) textEnd = position;
    this.FlushText(0);
    ResetState();
    currentXPath = "";
    cachedXPath = "";
    cachedXPathNode = null;
    SetPendingError(null);
  }

  // signal call from direct call to setReparse(true)
  internal void FinishParse(bool requireTree) {
    // Marks everything scanned as reported before the final flush.
    eventEnd = position;

    // Include pending text in the final flush.
    if (textStart >= textEnd && (state == 8 || state == 0 || state == 14)) textEnd = position;

    // Mode 2 reports trailing whitespace of the final text as raw text rather than character data.
    this.FlushText(2);

    // The checks run in a fixed order: unbalanced tags (strict only), then a missing tree when one
    // was required, then the end state.
    if (strictMode) {
      if (elementStack.Count > 0) {    // Not balanced.
        throw (new ServiceException(206, "Document contains unbalanced elements."));
      }
    }

    if (buildTree) {
      if (requireTree && this.currentNode==null) {
        throw (new ServiceException(210, "DOM tree unavailable: no XML markup was found in input text."));
      }
    }

    // Input ending inside a tag, comment, declaration or quoted value leaves a state other than
    // content or after-markup.
    if (state != 0 && state!=8) {
      throw (new ServiceException(205, "Invalid end state for parser."));
    }
  }

  public string GetValueContent() {
    // Node offsets are buffer positions and are meaningful only when caching keeps the buffer
    // whole.
    if (this.currentNode == null || this.cacheContent == false) {
      return "";
    }
    // Returns the node's whole span, from Start to End.
    return GetTextSpan(this.currentNode.Start, this.currentNode.End);
  }

  public string GetXContents() {
    if (this.currentNode == null || this.cacheContent == false) {
      return "";
    }
    // Returns only the inner content, from ContentStart to ContentEnd. EndElement sets ContentEnd
    // to the '<' of the closing tag.
    return GetTextSpan(this.currentNode.ContentStart, this.currentNode.ContentEnd);
  }
  public string GetTextSpan(int start, int end) {
    return buffer.ToString(start, end-start);
  }
  public string GetNodeValue() {
    if (this.currentNode == null) {
      return "";
    }
    return this.currentNode.FullName();
  }
  public string GetParentValue() {
    if (this.currentNode == null || this.currentNode.Parent()==null) {
      return "";
    }
    return this.currentNode.Parent().FullName();
  }
  public int GetNodeIndex() {
    if (this.currentNode == null) {
      return 0;
    }
    // Returns the current node's child count.
    return this.currentNode.ChildCount();
  }
  
  public string GetAccumulatedText() {
    if (this.currentNode == null) {
      return "";
    }
    return this.currentNode.Text.ToString();
  }
  
  public string GetCurrentAttributeValue() {
    // Holds the path stored by the last successful SelectNode, and "" after a reset.
    return currentXPath;
  }

  public bool HasXPathMatch(String xpath) {
    // Unlike CanSelect, this only tests the path; the current node does not change.
    if (xpath==null || xpath.Equals("") || xpath.Equals(".")) {
      return false;
    } else if (documentRoot == null) {
      return false;
    }
    return this.SelectNodeByXPath(xpath) != null;
  }
  
  public ParseNode SelectNodeByXPath(String xpath) {
    // Only absolute paths are served from the cache, since a relative result depends on the
    // current node. A cached null result is returned as null.
    if (xpath.Equals(cachedXPath) && cachedXPath.StartsWith("/", System.StringComparison.Ordinal)) {
      // was cached...
      return cachedXPathNode;
    }
    cachedXPath = xpath;
    
    bool absolute = false;

    //special parse code for xpath.
    if (xpath.StartsWith("/", System.StringComparison.Ordinal)) {
      // For "/a/b", the leading slash is removed and the walk starts at documentRoot with steps
      // "a" and "b".
      absolute = true;
      xpath = ByteArrayHelper.SubstringFrom(xpath, 1);
    }

    ParseNode node = null;
    // A relative path starts at the current node, or at documentRoot if there is none yet.
    if (absolute || this.currentNode == null) {
      node = documentRoot;
    } else {
      node = this.currentNode;
    }

    StringSplitter steps = new StringSplitter(xpath, "/");
    // With no root, node stays null, and that null result is cached too.
    if (steps.HasNext() && node != null) node = node.Follow(steps, absolute);
    cachedXPathNode = node;
    return node;
  }

  public void ValidateXPath(String xpath) {
    // An empty path or "." is accepted silently. A valid path also becomes the current selection
    // as a side effect.
    if (xpath==null || xpath.Equals("") || xpath.Equals(".")) {
      return;
    } else if (!this.SelectNode(xpath)) {
      throw (new ServiceException(207, "Invalid XPath."));
    }
  }

  public bool SelectNode(String xpath) {
    if (xpath==null || xpath.Equals("") || xpath.Equals(".")) {
      return false;
    } else {
      // Unlike CanSelect and HasXPathMatch, a missing tree is an error here rather than a false
      // result.
      if (documentRoot == null) {
        throw (new ServiceException(210, "DOM tree unavailable (set BuildDOM to true and reparse)."));
      }
      // get the node, then set current node if found
      ParseNode node = this.SelectNodeByXPath(xpath);
      if (node != null) {
        this.currentNode = node;
        // The reader's attribute and namespace lists are replaced by the selected node's own
        // lists, so the attribute getters now describe that node.
        attributes = this.currentNode.Attributes;
        namespaceDecls = this.currentNode.Namespaces;
        // With resolveXPathOnSet, the node's own path is stored instead of the path that was
        // passed in.
        if (resolveXPathOnSet) xpath = node.GetPath();
        currentXPath = xpath;
      }
      return node != null;
    }
  }

  // ////////////////////////////////////////////////////////////////////////// //
  // Private methods (for internal use)
  
  private bool IsLenient() {
    // Strict mode is lenient only when reserved characters are allowed. Without strict mode the
    // reader is always lenient.
    return (!strictMode || allowReservedCharacters);
  }

  private void EmitEntityText(String text) {
    // An empty expansion produces no event.
    if (!(text.Length > 0)) return;
    OnText(text);
    if (buildTree && this.currentNode != null) {
      this.currentNode.Text += text;
    }
    // Marks the entity as reported and closes the text range, so text before the entity is not
    // sent twice.
    discardPosition = eventEnd;
    textStart = textEnd;
  }

  /// <summary>
  /// Reports buffer[textStart, textEnd). Mode 0 sends plain text, 1 raw text, 2 text plus trailing
  /// whitespace as raw text, and 3 text before trailing whitespace, keeping that whitespace
  /// pending.
  /// </summary>
  private void FlushText(int mode) {
    if (textStart >= textEnd) {
      // With an empty range, the start moves to position. In the after-markup state it does so
      // only when preserving whitespace, so the whitespace scan keeps its own start there.
      if (preserveWhitespace || state != 8) textStart = position;
      return;
    }
    string text;
    int trimmedEnd;

    switch (mode) {
      case 0:
        text = GetValueText();
        OnText(text);
        if (buildTree && this.currentNode != null) {
          this.currentNode.Text += text;
        }
        break;
      case 1:
        // Pending text goes to the raw text callback.
        OnRawText(GetValueText());
        break;
      case 2: // Report the pending text, trailing whitespace separately
        // For pending "ab  ", OnText gets "ab" and OnRawText gets the two spaces. With
        // preserveWhitespace, everything goes to OnText.
        trimmedEnd = textEnd;
        if (!preserveWhitespace) {
          while (trimmedEnd > textStart && (activeFlags[buffer[trimmedEnd-1]] & SpaceFlag)!=0) {
            trimmedEnd -= 1;
          }
        }
        // Data before the trailing whitespace goes to the character data callback
        if (trimmedEnd > textStart) {
          text = buffer.ToString(textStart, trimmedEnd - textStart);
          OnText(text);
          if (buildTree && this.currentNode != null) {
            this.currentNode.Text += text;
          }
        }
        // The trailing whitespace goes to the raw text callback
        if (trimmedEnd < textEnd) {
          OnRawText(buffer.ToString(trimmedEnd, textEnd-trimmedEnd));
        }
        break;
      case 3: // Report the pending text up to its trailing whitespace.
        // Used on each newline in content. Unlike mode 2, it trims whitespace even when
        // preserveWhitespace is set.
        trimmedEnd = textEnd;
        while (trimmedEnd > textStart && ((activeFlags[buffer[trimmedEnd-1]] & SpaceFlag)!=0)) {
          trimmedEnd -= 1;
        }
        // Output data before trailing whitespace.
        if (trimmedEnd > textStart) {
          text = buffer.ToString(textStart, trimmedEnd - textStart);
          OnText(text);
          discardPosition = eventEnd; //Need to mark this content as important so it doesn't get thrown away
          if (buildTree && this.currentNode != null) {
            this.currentNode.Text += text;
          }
        }
        // For "foo \n", "foo" is reported and textStart moves to the space. The trailing " \n"
        // thus leads the next flushed text.
        textStart = trimmedEnd;
        return;
    } //switch

    // Modes 0 to 2 consume the whole range.
    discardPosition = eventEnd;
    textStart = textEnd;
  }
  
  /// <summary>
  /// Compares characters in place without building a string. Only the five named entities and
  /// numeric references are decoded; anything else leaves output empty.
  /// </summary>
  private void DecodeBuiltinEntity(StringBuilder source, int start, int end, CharBuffer output) {
    int length = end - start;
    if (length == 2 && source[start] == 'l' && source[start + 1] == 't') {
      output.Append('<');
    } else if (length == 2 && source[start] == 'g' && source[start + 1] == 't') {
      output.Append('>');
    } else if (length == 3 && source[start] == 'a' && source[start + 1] == 'm' && source[start + 2] == 'p') {
      output.Append('&');
    } else if (length == 4 && source[start] == 'a' && source[start + 1] == 'p' && source[start + 2] == 'o' && source[start + 3] == 's') {
      output.Append('\'');
    } else if (length == 4 && source[start] == 'q' && source[start + 1] == 'u' && source[start + 2] == 'o' && source[start + 3] == 't') {
      output.Append('"');
    } else if (length > 0 && source[start] == '#') {
      try {
        if (source[start+1] == 'x') {
          output.Append((char)ByteArrayHelper.ParseInt(source.ToString(start+2, end-(start+2))));
        } else {
          output.Append((char)int.Parse(source.ToString(start+1, end-(start+1))));
        }
      } catch (Exception) {}
    }
  }

  private string ExpandEntity(char terminator) {
    CharBuffer result = new CharBuffer(16);
    // Built-in entities are decoded only when building a tree or in string processing mode 1.
    // Otherwise the entity stays literal.
    if (buildTree || stringProcessingMode==1) DecodeBuiltinEntity(buffer, entityStart, entityEnd, result);
    // Rebuilds the source text. "&foo " gives "&foo", and "&foo;" gives "&foo;", because the
    // terminator is added back only when it was ';'.
    if (result.GetLength()==0) {
      string name = this.GetTextRange(entityStart, entityEnd);
      // In strict, non-lenient mode, a bare '&' followed by a non-name character throws. The
      // message quotes buffer[entityStart-1], which is that '&'.
      if (!IsLenient() && ByteArrayHelper.IsNullOrEmpty(name)) throw (new ServiceException(204, "Unescaped character " + buffer[entityStart-1] + " in the XML"));
      result.Append('&');
      result.Append(name);
      if (terminator == ';') result.Append(terminator);
    }
    // The sink may replace the expansion through ResolveEntity unless entity events are disabled.
    if (!this.GetDisableEntityEvent()) {
      String entityName = this.GetTextRange(entityStart, entityEnd);
      ResolveEntity(entityName, result);
    }
    return result.GetText();
  }

  private void ReadElementName() {
    // Interns the raw prefix:name, then starts the next token at the current position.
    elementName = nameAtomizer.Intern(buffer, tokenStart, tokenEnd);
    tokenStart = position;

    attributeName = "";

    // The scope and stack are pushed before attributes are read, so xmlns attributes in this tag
    // bind in this element's own level.
    if (strictMode) {
      this.namespaceScope.Push();
      elementStack.Push(elementName);
    }
  }
  private void ReadAttributeName() {
    attributeName = nameAtomizer.Intern(buffer, tokenStart, tokenEnd);
    tokenStart = position;
  }

  private void EndAttribute() {
    // In strict mode, "xmlns" declares the default prefix "" and "xmlns:p" declares prefix "p".
    // Neither becomes an ordinary attribute. Outside strict mode they are kept as plain
    // attributes.
    if (strictMode && attributeName.StartsWith("xmlns", System.StringComparison.Ordinal)) {
      string prefix = "";
      int colon = attributeName.IndexOf(":", System.StringComparison.Ordinal);
      if (colon > 0) prefix = ByteArrayHelper.SubstringFrom(attributeName, colon + 1);
      // The URI is the raw token range; entity expansions collected in entityValue are not used
      // here.
      string uri = this.GetNameText();
      NamespaceBinding binding = new NamespaceBinding(uri, prefix);
      if (collectNamespaceDecls) {
        namespaceDecls.Add(binding);
      }

      namespaceScope.Declare(binding);

      // Attributes may come before the declaration that binds their prefix in the same tag, so
      // earlier entries with this prefix receive the URI now.
      for (int index = 0; index < attributes.Count; index++) {
        AttributeEntry entry = (AttributeEntry)attributes[index];
        if (entry != null && prefix.Equals(entry.Prefix())) {
          entry.SetNamespaceUri(uri);
        }
      }

      OnNamespaceDecl(prefix, uri);
    } else {
      if (isStreaming) {
        this.EmitDeclaredAttribute(attributeName, this.GetCurrentText());
      } else {
        QualifiedName2 name;
        try {
          // An unknown prefix that is not ignored throws from the lookup. Here the attribute is
          // kept under its unresolved name instead.
          name = this.ResolveAttributeName(attributeName);
        } catch (ServiceException) {
          name = new QualifiedName2(attributeName);
        }
        AddAttribute(name.LocalName, name.NamespaceUri, name.Prefix, this.GetCurrentText());
      }
    }

    attributeName = "";
    tokenStart = position;
    // Resets the entity flag so the next attribute's value is read from its own token range.
    hasEntityValue = false;
  }

  private void HandleEmptyElement() {
    // An empty tag produces a start event and then an end event, both flagged as empty. EndElement
    // reuses elementName.
    this.StartElement(true);
    this.EndElement(true);
  }

  /// <summary>
  /// A six-letter name matching SCRIPT through ByteArrayHelper.AreEqual turns on script mode, where later
  /// start tags are read as text.
  /// </summary>
  private void StartElement(bool isEmpty) {
    if (elementName.Length == 6 && ByteArrayHelper.AreEqual("SCRIPT", elementName)) {
      inScript = true;
    }
    // Strict mode resolves the prefix through the namespace scope, which may throw. Tree-only mode
    // uses the raw name, with its prefix kept or stripped per keepPrefixes.
    if (buildTree || strictMode) {
      QualifiedName2 name;
      if (strictMode) {
        name = ResolveElementName(elementName, true);
      } else {
        name = new QualifiedName2((keepPrefixes?elementName:this.StripPrefix(elementName)));
      }

      this.OnStartElement(name.NamespaceUri, name.LocalName, elementName, isEmpty);

      if (buildTree) {
        // The new node becomes a child of the current one. A node with no parent becomes
        // documentRoot.
        this.currentNode = new ParseNode(this.currentNode, name, attributes, namespaceDecls, elementStart, position);
        if (this.currentNode.Parent() == null) documentRoot = this.currentNode; else this.currentNode.Parent().AddChild(this.currentNode);
        // A path that found nothing earlier may now match the new node, so that negative cache
        // entry is dropped.
        if (cachedXPathNode==null && cachedXPath!=null && cachedXPath.Length > 0) cachedXPath = "";
      }
    } else {
      this.OnStartElement("", (keepPrefixes?elementName:this.StripPrefix(elementName)), elementName, isEmpty);
    }

    // The start tag counts as reported once its event has fired.
    discardPosition = eventEnd;
  }

  private void EndElement(bool isEmpty) {
    // Text before the closing tag is delivered before the end event.
    this.FlushText(0);

    // A closing tag's name comes from the token range; an empty tag reuses its start name.
    String tagName = (isEmpty) ? elementName : nameAtomizer.Intern(buffer, tokenStart, tokenEnd);

    if (inScript && ByteArrayHelper.AreEqual(tagName, "SCRIPT")) {
      inScript = false;
    }

    if (buildTree || strictMode) {
      QualifiedName2 qname;
      if (strictMode) {
        qname = ResolveElementName(tagName, false);
      } else {
        qname = new QualifiedName2((keepPrefixes?tagName:this.StripPrefix(tagName)));
      }
      ParseNode parent;

      if (buildTree && this.currentNode != null) {
        // End is just after the '>'. For a non-empty element, ContentEnd is the '<' of the closing
        // tag.
        this.currentNode.End = position;
        if (isEmpty) {
          this.currentNode.ContentEnd = this.currentNode.ContentStart;
        } else {
          this.currentNode.ContentEnd = elementStart;
        }
        // With preserveWhitespace, whitespace-only content that produced no text is stored as the
        // node's text.
        if (preserveWhitespace && this.currentNode.GetText().Length == 0) {
          if (this.currentNode.ContentEnd > this.currentNode.ContentStart) {
            bool allSpace = true;
            string content;
            for (int index = this.currentNode.ContentStart; allSpace && index < this.currentNode.ContentEnd; index++) {
              if ((activeFlags[buffer[index]] & SpaceFlag) == 0) allSpace = false;
            }
            content = GetTextSpan(this.currentNode.ContentStart, this.currentNode.ContentEnd);
            if (allSpace) this.currentNode.SetText(content);
          }
        }
      }
      // The parent is captured before the end callback so the node can be closed after it.
      parent = (this.currentNode == null) ? null : this.currentNode.Parent();
      this.OnEndElement(qname.NamespaceUri, qname.LocalName, tagName, isEmpty);

      // At the root, parent is null, so the current node stays on the root.
      if (buildTree && parent != null) this.currentNode = parent;

      if (strictMode) {
        // The closing name must equal the innermost open name exactly, prefix included. "</b>"
        // while "a" is open throws.
        if (elementStack.IsEmpty() || !tagName.Equals(elementStack.Peek())) {
          throw (new ServiceException(201, "Unbalanced element tag: " + tagName));
        }
        elementStack.RemoveItemAt(elementStack.Count - 1);
        // An end event is reported for each binding declared in the innermost scope before that
        // level is popped.
        IList<NamespaceBinding> scopeBindings = namespaceScope.Innermost();
        if (scopeBindings != null) {
          NamespaceBinding binding = null;
          for (int index = 0; index < scopeBindings.Count; index++) {
            binding = scopeBindings[index];
            OnNamespaceEnd(binding.Uri());
          }
        }
        namespaceScope.Pop();
      }
    } else {
      this.OnEndElement("", (keepPrefixes?tagName:this.StripPrefix(tagName)), tagName, isEmpty);
    }

    tokenStart = position;
    discardPosition = eventEnd;
  }
  
  private void HandleComment() {
    this.FlushText(0);
    // The comment body was set by the comment states, excluding the "<!--" and "-->" markers.
    this.OnComment(this.GetNameText());
    discardPosition = eventEnd;
  }
  
  private void HandleProcessingInstruction() {
    this.FlushText(0);
    string text;
    // The token covers the text between "<?" and "?>".
    if (tokenStart < tokenEnd) text = this.GetTextRange(tokenStart, tokenEnd); else text = "";
    int space = text.IndexOf(" ", System.StringComparison.Ordinal);
    // Only the text after the first space is parsed. For xml version="1.0" encoding="utf-8", the
    // attributes version=1.0 and encoding=utf-8 are produced, and encoding is also saved.
    if (space > -1) {
      string declaration = ByteArrayHelper.SubstringFrom(text, space + 1);
      PatternMatch match = declarationAttributePattern.Match(declaration);
      if (match.Success()) {
        do {
          string name = match.Group(1);
          string value = match.Group(3);
          if (ByteArrayHelper.AreEqual(name, "encoding")) {
            this.encoding = value;
          }
          if (isStreaming) {
            EmitDeclaredAttribute(name, value);
          } else {
            attributes.Add(new AttributeEntry(name, "", "", value));
          }
        } while (match.NextMatch());
      }
    }

    OnXmlDeclaration(text);

    // The parsed pairs are visible to the sink through GetAttributes only during OnXmlDeclaration.
    // Afterwards the list is emptied.
    if (!isStreaming) attributes.Clear();
    discardPosition = eventEnd;
    tokenStart = position;
  }
  
  private void HandleDoctype() {
    this.FlushText(0);
    OnDoctype(GetNameText());
    discardPosition = eventEnd;
  }
  
  private void HandleMarkedSection() {
    // The name is the text between "<![" and "[", and the content lies between "[" and "]]>".
    string name = GetNameText();
    string content = "";
    if (textEnd > textStart) content = GetValueText();
    // Bracketed sections are reported through the processing-instruction callback, with the name
    // trimmed.
    OnProcessingInstruction(name.Trim(), content);
    if (buildTree && this.currentNode != null) {
      // Only a CDATA section adds its content to the node text, unescaped.
      if (name.Equals("CDATA")) {
        this.currentNode.Text += content;
      }
    }
    discardPosition = eventEnd;
    textStart = position;
    tokenStart = position;
  }
  
  /// <summary>
  /// A start tag resolves and pushes its name. An end tag reuses the top entry and pops it when the
  /// full names match; otherwise it resolves afresh and leaves the stack unchanged.
  /// </summary>
  private QualifiedName2 ResolveElementName(string name, bool isStart) {
    QualifiedName2 qname = null;
    if (isStart) { //start, push it
      qname = CreateQualifiedName(name);
      nameStack.Push(qname);
    } else {
      try { //end, pop it
        // An empty stack makes Peek throw; this is reported as an unbalanced tag.
        qname = nameStack.Peek();
      } catch (Exception) {
        throw (new ServiceException(201, "Unbalanced element tag: " + name));
      }
      if (qname.FullName.Equals(name)) {
        nameStack.Pop();
      } else {
        qname = CreateQualifiedName(name);
      }
    }
    return qname;
  }

  private QualifiedName2 CreateQualifiedName(string name) {
    string qualifiedName = name;
    int colon = qualifiedName.IndexOf(':');
    string localName, prefix;
    // The colon must be past the first character, so ":a" is treated as an unprefixed name.
    if (colon > 0) {
      localName = ByteArrayHelper.SubstringFrom(qualifiedName, colon + 1);
      prefix = ByteArrayHelper.Substring(qualifiedName, 0, colon);
    } else {
      localName = qualifiedName;
      prefix = "";
    }
    // Unprefixed elements look up the "" prefix in the scope like any other prefix.
    string namespaceUri = this.LookupElementNamespace(prefix);
    return new QualifiedName2(prefix, localName, namespaceUri, name);
  }

  private string LookupElementNamespace(String prefix) {
    NamespaceBinding binding = namespaceScope.Lookup(prefix);
    if (binding==null) {
      string message = "Unknown element prefix (can't find namespace).";
      // If the ignore bit is set, the error is reported to the sink and parsing continues with an
      // empty URI.
      if (!this.GetIgnoreBadElementPrefixes()) {
        throw (new ServiceException(202, message));
      }
      FireError(202, message);
      return "";
    }
    return binding.Uri();
  }

  private string LookupAttributeNamespace(String prefix) {
    // Unprefixed attributes get an empty namespace without any scope lookup.
    if (prefix == null || prefix.Length == 0) {
      return "";
    }
    NamespaceBinding binding = namespaceScope.Lookup(prefix);
    if (binding==null) {
      string message = "Unknown attribute prefix (can't find namespace).";
      if (!this.GetIgnoreBadAttributePrefixes()) {
        throw (new ServiceException(203, message));
      }
      FireError(203, message);
      return "";
    }
    return binding.Uri();
  }

  private string StripPrefix(string name) {
    int colon = name.IndexOf(':');
    // Strips everything through the first colon, unless the colon is the first character.
    if (colon > 0) {
      return ByteArrayHelper.SubstringFrom(name, colon + 1);
    }
    return name;
  }

  private void CompactBuffer() {
    // This code is critical to reduce our memory footprint.
    if (state == 0 && textStart < discardPosition) {
      buffer.Remove(0, textStart);
      discardPosition = textStart;
      bufferOffset += textStart;
    } else if (discardPosition > 0) {
      // Otherwise the buffer is cut at the discard point, clamped to its length.
      int removed = (discardPosition < buffer.Length) ? discardPosition : buffer.Length;
      buffer.Remove(0, removed);
      bufferOffset += removed;
    }
    // Every offset is rebased by the removed amount, and offsets that fell inside the removed part
    // clamp to 0. For example, with discardPosition 100, tokenStart 120 becomes 20 and position
    // 150 becomes 50.
    if (discardPosition > 0) {
      tokenStart = (tokenStart < discardPosition)? 0 : tokenStart - discardPosition;
      tokenEnd = (tokenEnd < discardPosition)? 0 : tokenEnd - discardPosition;
      textStart = (textStart < discardPosition)? 0 : textStart - discardPosition;
      textEnd = (textEnd < discardPosition)? 0 : textEnd - discardPosition;
      eventEnd = (eventEnd < discardPosition)? 0 : eventEnd - discardPosition;
      position = (position < discardPosition)? 0 : position - discardPosition;
      elementStart = (elementStart < discardPosition)? 0 : elementStart - discardPosition;

      entityStart = (entityStart < discardPosition)? 0 : entityStart - discardPosition;
      entityEnd = (entityEnd < discardPosition)? 0 : entityEnd - discardPosition;

      // The open node's ContentStart is rebased only when whitespace is preserved and its content
      // end is still unset.
      if (preserveWhitespace && buildTree && this.currentNode != null && this.currentNode.ContentEnd==0 && (!(this.currentNode.ContentStart < discardPosition))) {
        this.currentNode.ContentStart -= discardPosition;
      }
      discardPosition = 0;
    }
  }

  private QualifiedName2 ResolveAttributeName(string qualifiedName) {
    string localName = qualifiedName;
    string namespaceUri = "";
    string prefix = "";

    int colon = qualifiedName.IndexOf(':');
    if (colon > 0) {
      prefix = ByteArrayHelper.Substring(qualifiedName, 0, colon);
      // The "xml" prefix maps to its fixed namespace without a scope lookup, so it needs no
      // declaration.
      if (prefix.Equals("xml")) {
        namespaceUri = "http://www.w3.org/XML/1998/namespace";
      }
      localName = ByteArrayHelper.SubstringFrom(qualifiedName, colon + 1);
    }

    // Any other prefix is resolved through the scope, which may throw or report for an unknown
    // prefix.
    if (namespaceUri.Length == 0) namespaceUri = this.LookupAttributeNamespace(prefix);
    return new QualifiedName2(prefix, localName, namespaceUri, qualifiedName);
  }

  private void Feed(int end) {
    // Scanning comes first; base.S runs afterwards only when checkPendingException is set.
    this.Scan(end);
    if (checkPendingException) base.S();
  }
  
  /// <summary>
  /// Each character is read once. A state that runs out of input returns with its state saved, so
  /// the next append continues the same token. The common "position--" re-reads the current
  /// character in the new state. A "break" leaves only the switch, so both "break" and "continue"
  /// go on to the next character.
  /// </summary>
  private void Scan(int end) {
    while (true) {
      if (position == end) return;

      char ch = buffer[position++];

      switch (state) {
        case 8: // after markup
          // Whitespace after a tag is skipped first.
          while ((activeFlags[ch] & SpaceFlag) != 0) {
            if (position == end) return;
            ch = buffer[position++];
          }
          // The skipped whitespace is sent as raw text when markup follows or when whitespace is
          // not preserved. Otherwise it stays as the start of the pending text.
          if (ch == '<' || !preserveWhitespace) {
            eventEnd = position - 1;
            textEnd = position - 1;
            tokenStart = position - 1;
            this.FlushText(1);
          }
          state = 0;
          position--; // handle this character as content
          break;
        case 0: // content
          while (true) {
            // '&' starts an entity unless entities are text. '<' ends the pending text and starts
            // a tag.
            if (ch == '&' && !treatEntityAsText) {
              textEnd = position-1;
              entityStart = position;
              state = 14;
              break;
            }
            if (ch == '<') {
              eventEnd = position-1;
              textEnd = position-1;
              tokenStart = position;
              // Mode 2 splits trailing whitespace off into raw text before the tag.
              this.FlushText(2);
              state = 2;
              // Each tag gets a new attribute list, so tree nodes keep the list passed to them.
              if (!isStreaming) attributes = new ObjectList();
              break;
            }
            // With normalizeNewlines, text is delivered at each newline through mode 3.
            if (ch == '\n' && normalizeNewlines) {
              // auto whitespace normalize...
              eventEnd = position;
              textEnd = position;
              this.FlushText(3);
            }
            if (position == end) return;
            ch = buffer[position++];
          }
          break;
        case 2: // open angle
          // position is already past the character after '<', so the '<' is two back.
          elementStart = position-2;
          // A '<' not followed by a name start, '/', '?' or '!' is kept as text. In "a < b", the
          // space after '<' continues the content.
          if ((activeFlags[ch] & NameStartFlag) == 0 && ch != '/' && ch != '?' && ch != '!') {
            // Process markup as content.
            textStart = position - 2;
            state = 0;
            position--;
            // In strict, non-lenient mode this stray '<' throws unless ValidateLessThanSign is
            // off.
            if (!IsLenient() && validateLessThanSign && buffer[position-1] == '<') throw (new ServiceException(204, "Unescaped character < in the XML"));
            break;
          }
          state = 1;
          position--; // read the name from its first character
          break;
        case 1: // in element name
          // The name's first character was pushed back and is re-read here.
          while ((activeFlags[ch] & NameCharFlag) != 0) {
            if (position == end) return;
            ch = buffer[position++];
          }
          eventEnd = position;
          // "<!" and "<?" are not name characters, so the loop stops at once. Text before them is
          // flushed and the token starts after the mark.
          if (ch == '!') {
            tokenStart = position;
            this.FlushText(0);
            state = 22;
            break;
          }
          if (ch == '?') {
            tokenStart = position;
            this.FlushText(0);
            state = 21;
            break;
          }
          // A '/' directly after '<' begins a closing tag.
          if (ch == '/' && buffer[position-2] == '<') {
            state = 13;
            tokenStart = position;
            break;
          }
          // Inside a SCRIPT element, any other tag is rewound into content and read as text.
          if (inScript) {
            // content SCRIPT. Treat tag start as text.
            textStart--;
            state = 0;
            position--;
            break;
          }
          // Set ending of element (tag) name.
          tokenEnd = position - 1;

          ReadElementName();

          // check end states
          if (ch == '>') {
            textStart = position; // after '>'
            if (buffer[position-2] == '/') {
              this.HandleEmptyElement();
            } else {
              this.StartElement(false);
            }
            state = 8;
          } else {
            state = 3;
          }
          break;
        case 3: // in element
          // Whitespace and '/' between attributes are skipped, and textStart follows so content
          // starts after '>'.
          while ((activeFlags[ch] & SpaceFlag) != 0 || ch == '/') {
            textStart = position;
            if (position == end) return;
            ch = buffer[position++];
          }
          if (ch == '>') {
            eventEnd = position;
            textStart = position;
            // For "<a/>", the name loop stops at '/' and this state skips it. The '>' then sees
            // '/' just before it and reports an empty element.
            if (buffer[position-2] == '/') {
              this.HandleEmptyElement();
            } else {
              this.StartElement(false);
            }
            state = 8;
          } else {
            // In strict, non-lenient mode, an attribute must begin with a name-start character.
            if (!IsLenient() && (activeFlags[ch] & NameStartFlag)==0) throw (new ServiceException(204, "Invalid character " + ch + " used as the Attribute Name"));
            tokenStart = position - 1; // including attribute start char
            state = 4;
          }
          continue;
        case 4: // in attribute name
          while (true) {
            bool isSpace = (activeFlags[ch] & SpaceFlag) != 0;
            bool isClose = ch == '>';
            bool isEquals = ch == '=';
            bool isSlash = ch == '/';
            // Whitespace may still be followed by '='. A '/' or '>' ends an attribute without a
            // value.
            if (isSpace || isClose || isEquals || isSlash) {
              tokenEnd = position - 1;
              this.ReadAttributeName();
              if (isSpace) {
                state = 5;
                tokenStart = position; // exclude ' '
              } else if (isEquals) {
                state = 6;
              } else {
                // '/' or '>'
                tokenEnd = position - 1; // exclude attribute char
                // After ReadAttributeName, tokenStart equals position, so the value range is
                // empty. For "<input disabled>", the value is "".
                this.EndAttribute();
                if (isClose) {
                  textStart = position; // after '>'
                  if (buffer[position-2] == '/') {
                    this.HandleEmptyElement();
                  } else {
                    this.StartElement(false);
                  }
                  state = 8;
                } else {
                  state = 3;
                }
              }
              break;
            }
            // In strict, non-lenient mode, each attribute name character must be a name character.
            if (!IsLenient() && (activeFlags[ch] & NameCharFlag)==0) throw (new ServiceException(204, "Invalid character " + ch + " used as the Attribute Name"));
            if (position == end) return;
            ch = buffer[position++];
          }
          break;
        case 5: // after attrib
          while((activeFlags[ch] & SpaceFlag) != 0) {
            if (position == end) return;
            ch = buffer[position++];
          }
          // A character other than '=' or '>' after whitespace means the previous attribute had no
          // value. That character starts the next name.
          tokenStart = position - 1; // first char of new attrib name
          if (ch == '>') {
            eventEnd = position;
            tokenEnd = position - 1;
            this.EndAttribute();
            if (buffer[position-2] == '/') {
              this.HandleEmptyElement();
            } else {
              this.StartElement(false);
            }
            state = 8;
          } else if (ch == '=') {
            state = 6;
          } else {
            tokenEnd = position-1;
            this.EndAttribute();

            tokenStart = position-1;
            state = 4;
          }
          continue;
        case 6: // after '='
          while((activeFlags[ch] & SpaceFlag) != 0) {
            if (position == end) return;
            ch = buffer[position++];
          }
          // A quote starts a quoted value just after it. '&' starts an unquoted value that begins
          // with an entity. Any other character starts an unquoted value.
          switch(ch) {
            case '>':
              // "name=>" gives an empty value outside strict mode and throws in strict mode.
              if (strictMode) {
                throw (new ServiceException(204, "Invalid XML markup."));
              }
              eventEnd = position;
              tokenEnd = position - 1;
              this.EndAttribute();
              if (buffer[position-2] == '/') {
                this.HandleEmptyElement();
              } else {
                this.StartElement(false);
              }
              state = 8;
              break;
            case '\'':
              state = 11;
              tokenStart = position;
              break;
            case '"':
              state = 12;
              tokenStart = position;
              break;
            case '&':
              state = 15;
              entityStart = position;
              // The value begins with an entity, so the collector starts empty.
              hasEntityValue = true;
              entityValue.SetLength(0);
              break;
            default:
              tokenStart = position - 1;
              state = 7;
              break;
          }
          continue;
        case 7: // att value no quotes
          while (true) {
            bool atClose = ch == '>';

            if (ch == '&') {
              if (!hasEntityValue) {
                hasEntityValue = true;
                entityValue.SetLength(0);
              }
              tokenEnd = position - 1;
              state = 15;
              entityStart = position;
              break;
            }
            // An unquoted value ends at whitespace or '>'. In "<a b=c/>", the value is "c", with
            // the '/' excluded.
            if ((activeFlags[ch] & SpaceFlag) != 0 || atClose) {
              tokenEnd = position-1;
              bool selfClosing = buffer[position-2] == '/';
              if (atClose && selfClosing) {
                tokenEnd = position-2;
              }
              eventEnd = position;
              this.EndAttribute();
              if (atClose) {
                textStart = position;
                if (selfClosing) {
                  this.HandleEmptyElement();
                } else {
                  this.StartElement(false);
                }
                state = 8;
              } else {
                state = 3;
              }
              break;
            }
            if (position == end) return;
            ch = buffer[position++];
          }
          break;
        case 11: // att val single quotes
          while (true) {
            // Unless entities are treated as text, '&' moves to the entity state for this quote
            // style. The text read so far is saved by the entity state.
            if (ch == '&' && !treatEntityAsText) {
              if (!hasEntityValue) {
                hasEntityValue = true;
                entityValue.SetLength(0);
              }
              tokenEnd = position - 1;
              entityStart = position;
              state = 16;
              break;
            }
            // The matching quote ends the value. The other quote character and '<' are kept as
            // ordinary value text.
            if (ch == '\'') {
              tokenEnd = position-1;
              this.EndAttribute();
              state = 3;
              break;
            }
            if (position == end) return;
            ch = buffer[position++];
          }
          break;
        case 12: // att val double quotes
          while (true) {
            if (ch == '&' && !treatEntityAsText) {
              if (!hasEntityValue) {
                hasEntityValue = true;
                entityValue.SetLength(0);
              }
              tokenEnd = position - 1;
              entityStart = position;
              state = 17;
              break;
            }
            if (ch == '"') {
              tokenEnd = position-1;
              this.EndAttribute();
              state = 3;
              break;
            }
            if (position == end) return;
            ch = buffer[position++];
          }
          break;
        case 13: // close element
          // "</" followed by a non-name-start character is rewound into content as text.
          if (buffer[position-2] == '/' && (activeFlags[ch] & NameStartFlag) == 0) {
            textStart--;
            state = 0;
            position--;
            continue;
          }
          while ((activeFlags[ch] & NameCharFlag) != 0) {
            if (position == end) return;
            ch = buffer[position++];
          }
          state = 29;
          tokenEnd = position-1;
          // The character after the name is re-read in state 29.
          position--; // check this character in the close name state
          break;
        case 29: // in close name
          // Whitespace after a closing name is skipped. The first other character ends the
          // element, and anything but '>' leads to state 18.
          if ((activeFlags[ch] & SpaceFlag) == 0) {
            eventEnd = position;
            this.EndElement(false);
            state = (ch != '>')?18:8;
          }
          continue;
        case 18: // in close element
          // Extra characters in a closing tag throw in strict mode. Otherwise they are skipped
          // until '>', and then the scan returns to content.
          if (strictMode) {
            throw (new ServiceException(204, "Invalid XML markup."));
          } else if (ch == '>') {
            state = 0;
          }
          break;
        case 14: // after entity, in text
          while (state == 14) {
            // Entity names run over name characters and '#'. Any other character terminates the
            // entity.
            if ((activeFlags[ch] & NameCharFlag) != 0 || ch == '#') {
              if (position == end) return;
              ch = buffer[position++];
            } else {
              eventEnd = position;
              entityEnd = position-1;
              // The text before the '&' is delivered before the expansion. With a tree, "a&lt;b"
              // gives OnText("a"), then OnText("<"), and "b" stays pending.
              this.FlushText(0); //Process the characters before the entity.
              string textEntity = this.ExpandEntity(ch);
              textEnd = position; //Set the ending of the characters after the entity.
              EmitEntityText(textEntity);
              state = 0;
              // A terminator other than ';' is not consumed. It is re-read as content, and
              // textStart is moved back to include it.
              if (ch != ';') {
                textStart--;
                position--;
              }
              break;
            }
          }
          continue;
        case 15: // after entity, in att val nq
          while (state == 15) {
            if ((activeFlags[ch] & NameCharFlag) != 0 || ch == '#') {
              if (position == end) return;
              ch = buffer[position++];
            } else {
              eventEnd = position;
              entityEnd = position-1;
              string unquotedEntity = this.ExpandEntity(ch);
              // The value text before the '&' is saved first, then the expansion, and the scan
              // returns to the unquoted value.
              if (tokenEnd > tokenStart) entityValue.Append(this.GetTextRange(tokenStart, tokenEnd));
              entityValue.Append(unquotedEntity);
              state = 7;
              if (ch != ';') {
                position--;
              } else {
                // After ';', the next value segment starts past it. Any other terminator is
                // re-read as value text.
                tokenStart = position;
              }
              break;
            }
          }
          continue;
        case 16: // after entity, in att val sq
          while (state == 16) {
            if ((activeFlags[ch] & NameCharFlag)!=0 || ch == '#') {
              if (position == end) return;
              ch = buffer[position++];
            } else {
              eventEnd = position;
              entityEnd = position-1;
              string singleQuotedEntity = this.ExpandEntity(ch);
              // The segment before the '&' goes into entityValue; the next segment then starts
              // after the entity or its ';'.
              entityValue.Append(this.GetTextRange(tokenStart, tokenEnd));
              entityValue.Append(singleQuotedEntity);
              tokenEnd = tokenStart = entityEnd;
              state = 11;
              if (ch != ';') {
                position--;
              } else {
                tokenStart = position;
              }
              break;
            }
          }
          continue;
        case 17: // after entity, in att val dq
          while (state == 17) {
            if ((activeFlags[ch] & NameCharFlag)!=0 || ch == '#') {
              if (position == end) return;
              ch = buffer[position++];
            } else {
              eventEnd = position;
              entityEnd = position-1;
              string doubleQuotedEntity = this.ExpandEntity(ch);
              entityValue.Append(this.GetTextRange(tokenStart, tokenEnd));
              entityValue.Append(doubleQuotedEntity);
              tokenEnd = tokenStart = entityEnd;
              state = 12;
              if (ch != ';') {
                position--;
              } else {
                tokenStart = position;
              }
              break;
            }
          }
          continue;
        case 21: // in pi
          while (state == 21) {
            // A processing instruction ends at "?>". The token stops before the '?'.
            if (ch == '>' && buffer[position-2]=='?') {
              eventEnd = position;
              tokenEnd = position - 2;
              this.HandleProcessingInstruction();
              state = 8;
              break;
            } else {
              if (position == end) return;
              ch = buffer[position++];
            }
          }
          continue;
        case 19: // in comment, possible early end
          // "<!-" followed by a second '-' opens a comment. Anything else is read as a
          // declaration.
          if (ch != '-') {
            state = 23; // dtd
          } else {
            tokenStart = position;
            state = 20;
          }
          continue;
        case 20: // in comment
          while (state == 20) {
            if (ch == '-') {
              state = 30;  // maybe end
              break; // out of loop
            } else {
              if (position == end) return;
              ch = buffer[position++];
            }
          }
          continue;
        case 30: // maybe end of comment
          // A single '-' inside a comment is body text, and only "--" moves on to the end check.
          if (ch == '-') {
            state = 31;
          } else {
            state = 20;
          }
          continue;
        case 31: // end of comment
          // With HTMLComments, another hyphen or whitespace after "--" does not throw.
          if (htmlComments) {
            // Temp fix for xml comments with multiple hyphens
            if (ch == '-') {
              state = 19; // maybe comment end
              continue;
            }
            // Multiple hyphens in comments will still cause an error
            if (char.IsWhiteSpace(ch)) {
              if (buffer[position-3] == '-' && buffer[position-2] == '-') {
                eventEnd = position;
                tokenEnd = position - 3;
                this.HandleComment();
              }
              continue;
            }
          }
          // Outside that option, "--" must be followed by '>'.
          if (ch != '>') {
            throw (new ServiceException(204, "Invalid XML: extra characters in comment declaration."));
          }
          eventEnd = position;
          // The token stops before the "--" of "-->".
          tokenEnd = position - 3;
          this.HandleComment();
          textStart = position;
          state = 8;
          continue;
        case 25: // dtd brackets
          while (state == 25) {
            // The name after "<![" runs to '['. A "]>" ends the section with no body.
            if (ch == '[') {
              state = 24;
              textStart = position;
              tokenEnd = position - 1;
              break;
            } else if (ch == '>' && buffer[position-2]==']') {
              eventEnd = position;
              tokenEnd = position - 2;
              this.HandleMarkedSection();
              state = 0;
              break;
            } else {
              if (position == end) return;
              ch = buffer[position++];
            }
          }
          break;
        case 24: // in dtd brackets --- should not parse, check escapes
          while (state == 24) {
            // The section ends at "]]>", and the content stops before "]]". The scan returns to
            // content rather than the after-markup state.
            if (ch == '>' && buffer[position-2] == ']' && buffer[position-3] == ']') {
              eventEnd = position;
              textEnd = position - 3;
              this.HandleMarkedSection();
              state = 0;
              break;
            } else {
              if (position == end) return;
              ch = buffer[position++];
            }
          }
          continue;
        case 22: // after '<!'
          // After "<!": '[' starts a bracketed section, '-' a possible comment, '>' an empty
          // declaration, and anything else a doctype-style declaration.
          switch(ch) {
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
          continue;
        case 23: // in dtd/entity...must be same as brackets?
          // The declaration ends at '>'. Its text starts right after "<!", where state 1 set
          // tokenStart.
          while (state == 23) {
            switch(ch) {
            case '>':
              eventEnd = position;
              tokenEnd = position - 1;
              this.HandleDoctype();
              state = 8;
              break;
            case '[':
              state = 28;
              break;
            case '"':
              state = 27;
              break;
            case '\'':
              state = 26;
              break;
            default:
              if (position == end) return;
              ch = buffer[position++];
              break;
            }
          }
          continue;
        case 28: // Entity brackets
          while (state == 28) {
            // A '[' block is skipped up to its ']', so a '>' inside it does not end the
            // declaration.
            if (ch == ']') {
              state = 23;
            } else {
              if (position == end) return;
              ch = buffer[position++];
            }
          }
          continue;
        case 26: // Inner single quotes
          while (state == 26) {
            if (ch == '\'') {
              state = 23;
            } else {
              if (position == end) return;
              ch = buffer[position++];
            }
          }
          continue;
        case 27: // Inner double quotes
          while (state == 27) {
            if (ch == '"') {
              state = 23;
            } else {
              if (position == end) return;
              ch = buffer[position++];
            }
          }
          continue;
        // Unknown states consume the character and do nothing else.
        default:
          continue;
      } // End of Switch
    } // End of While
  }

  private void EnsureOwnCharFlags() {
    // The reference comparison gives each instance at most one private table of the shared table's
    // size. Setters that add flags then never touch CharFlags.
    if (activeFlags == CharFlags) {
      this.activeFlags = new byte[CharFlags.Length];
      ArrayUtil.C(CharFlags, 0, this.activeFlags, 0, CharFlags.Length);
    }
  }

  /** Event dispatcher... */
  public void OnText(string text) {
    if (eventSink != null) {
      eventSink.OnText(text);
    }
  }

  public void OnNamespaceDecl(String prefix, String uri) {
    if (eventSink != null) {
      eventSink.OnNamespaceDecl(prefix, uri);
    }
  }

  public void OnNamespaceEnd(String prefix) {
    if (eventSink != null) {
      eventSink.OnNamespaceEnd(prefix);
    }
  }

  public void OnRawText(string text) {
    if (eventSink != null) {
      eventSink.OnRawText(text);
    }
  }

  public void ResolveEntity(String name, CharBuffer value) {
    if (eventSink != null) {
      // A one-element array lets the sink replace the expansion. Its entry then overwrites value.
      // Without a sink, value is unchanged.
      String[] result = {value.GetText()};
      eventSink.ResolveEntity(name, result);
      value.SetLength(0);
      value.Append(result[0]);
    }
  }

  public void OnStartElement(string namespaceUri, string localName, string qualifiedName, bool isEmpty) {
    if (eventSink != null) {
      eventSink.OnStartElement(namespaceUri, localName, qualifiedName, isEmpty);
    }
  }

  public void OnEndElement(string namespaceUri, string localName, string qualifiedName, bool isEmpty) {
    if (eventSink != null) {
      eventSink.OnEndElement(namespaceUri, localName, qualifiedName, isEmpty);
    }
  }

  public void EmitDeclaredAttribute(string name, string value) {
    if (eventSink != null) {
      // not needed
    }
  }

  public void OnXmlDeclaration(String text) {
    if (eventSink != null) {
      eventSink.OnXmlDeclaration(text);
    }
  }

  public void OnComment(String text) {
    if (eventSink != null) {
      eventSink.OnComment(text);
    }
  }

  public void OnProcessingInstruction(String target, String data) {
    if (eventSink != null) {
      eventSink.OnProcessingInstruction(target, data);
    }
  }

  public void OnDoctype(String text) {
    if (eventSink != null) {
      eventSink.OnDoctype(text);
    }
  }

  /// <summary>
  /// Called when an unknown prefix is ignored instead of thrown, so the sink still learns of it.
  /// </summary>
  public override void FireError(int code, string description) {
    if (eventSink != null) {
      eventSink.FireError(code, description);
    }
  }
}


}
