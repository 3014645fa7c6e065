/*
 * Implements the parser's callback interface explicitly, so these methods are reachable only
 * through an IMarkupProcessor reference; each passes its arguments unchanged to a Notify method of
 * this class, with no filtering or reordering.
 */
namespace CloudStorage {
	// The parser's events, handed on to the XML component's listener.
	internal sealed partial class MarkupProcessor {
		void IMarkupProcessor.uR(string text) { NotifyText(text); }
		void IMarkupProcessor.AO(string prefix, string uri) { NotifyPrefixed(prefix, uri); }
		void IMarkupProcessor.uf(string prefix) { NotifyEntityReference(prefix); }
		void IMarkupProcessor.um(string text) { NotifyWarning(text); }
		/// <summary>
		/// The same array instance is passed on, so if value[0] is replaced further along, the
		/// parser sees that replacement once this call returns.
		/// </summary>
		void IMarkupProcessor.As(string entity, string[] value) { NotifyList(entity, value); }
		void IMarkupProcessor.c(string namespaceUri, string localName, string qualifiedName, bool selfClosing) { NotifyElement(namespaceUri, localName, qualifiedName, selfClosing); }
		void IMarkupProcessor.t(string namespaceUri, string localName, string qualifiedName, bool selfClosing) { NotifyDeclaration(namespaceUri, localName, qualifiedName, selfClosing); }
		void IMarkupProcessor.uQ(string text) { NotifyProcessingInstruction(text); }
		void IMarkupProcessor.uX(string text) { NotifyComment(text); }
		void IMarkupProcessor.Aw(string name, string content) { NotifyAttribute(name, content); }
		void IMarkupProcessor.uc(string text) { NotifyStarted(text); }
	}
}
