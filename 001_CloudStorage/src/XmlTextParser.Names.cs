/*
 * Forwards each short name to one XmlTextParser method and adds no logic, so behaviour, defaults
 * and errors are those of the named method. A getter and a setter that share a name do not always
 * share a setting. v() reads the whitespace flag that H(bool) writes, and H() reads the option
 * that T(int) writes. K() and K(bool), p() and p(bool), and a() and a(bool) each read one setting
 * and write a different one.
 */
using System.Threading.Tasks;

namespace CloudStorage {
  // The names under which MarkupProcessor and GlacierApiClient call the parser:
  // each one is the parser method of the same setting or step.
  internal sealed partial class XmlTextParser {
    public void ia() { Reset(); }
    /// <summary>
    /// The @ is needed because is is a C# keyword; ia is the synchronous reset, and this one
    /// returns a task to await.
    /// </summary>
    public Task @is() { return ResetAsync(); }
    public Task it() { return FlushAsync(); }
    public Task jM(string text) { return InputAsync(text); }
    public Task jy(string path) { return LoadResourceAsync(path); }
    public Task jC(string path) { return LoadDtdAsync(path); }
    public void jp(bool value) { SetBuildDom(value); }
    public void jf(bool removeSelf) { RemoveNode(removeSelf); }
    public bool jn(string xpath) { return HasXPath(xpath); }
    public void jz(string xpath) { SetXPath(xpath); }
    /// <summary>
    /// Returns TrySetXPath's bool, whereas jz calls SetXPath and returns nothing.
    /// </summary>
    public bool jd(string xpath) { return TrySetXPath(xpath); }
    public string jR(string name) { return Attr(name); }
    public string iX() { return GetCurrentText(); }
    public int iQ() { return GetChildCount(); }
    public ObjectList2 iH() { return GetAttributes(); }
    public string id() { return GetCurrentName(); }
    public string iL() { return GetParentName(); }
    public string iC() { return GetElementXml(); }
    public string iF() { return GetCurrentXPath(); }
    public string ij() { return GetContentXml(); }
    public string F() { return GetRawText(); }
    public int iW() { return GetPosition(); }
    /// <summary>
    /// The new modifier hides an inherited W, so a call through a base-typed reference reaches the
    /// inherited member, not this getter; n, v and H below do the same.
    /// </summary>
    public new bool W() { return GetIgnoreBadAttributePrefixes(); }
    public void jx(bool value) { SetIgnoreBadAttributePrefixes(value); }
    public bool a() { return GetIgnoreBadElementPrefixes(); }
    public void jj(bool value) { SetIgnoreBadElementPrefixes(value); }
    public bool iK() { return GetCacheContent(); }
    public void jK(bool value) { SetCacheContent(value); }
    public bool g() { return GetResolveXPathOnSet(); }
    public void S(bool value) { SetResolveXPathOnSet(value); }
    public new void n(string value) { AddCustomNamespace(value); }
    public new bool v() { return GetPreserveWhitespace(); }
    public void H(bool value) { SetPreserveWhitespace(value); }
    /// <summary>
    /// The getter and the setter here touch different settings: this reads the string options, and
    /// H(bool) writes the whitespace flag.
    /// </summary>
    public new int H() { return GetStringProcessingOptions(); }
    public void T(int value) { SetStringProcessingOptions(value); }
    public bool iu() { return GetAllowLeadingDigit(); }
    public void jL(bool value) { SetAllowLeadingDigit(value); }
    public bool iB() { return GetFlushOnNewLine(); }
    public void ju(bool value) { SetFlushOnNewLine(value); }
    public string ig() { return GetExtraWhitespaceChars(); }
    public void jB(string value) { SetExtraWhitespaceChars(value); }
    public string im() { return GetExtraNameChars(); }
    public void ja(string value) { SetExtraNameChars(value); }
    public bool p() { return GetKeepPrefixes(); }
    public void K(bool value) { SetKeepPrefixes(value); }
    /// <summary>
    /// K() reads the entity-event flag, while K(bool) writes the prefix flag.
    /// </summary>
    public bool K() { return GetDisableEvalEntityEvent(); }
    public void a(bool value) { SetDisableEvalEntityEvent(value); }
    public bool e() { return GetStreamAttributes(); }
    /// <summary>
    /// p(bool) writes the attribute-streaming flag, while p() reads the prefix flag.
    /// </summary>
    public void p(bool value) { SetStreamAttributes(value); }
  }
}
