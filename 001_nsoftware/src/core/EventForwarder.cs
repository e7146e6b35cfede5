/*
 * Forwards each markup-parser callback to one HtmlMailMessage. Every override passes its arguments
 * unchanged to a single method on that message and does nothing else. The forwarder holds no parse
 * state of its own, so the order of calls on the message is the order in which the base parser
 * raises its events.
 */
using System.Windows.Forms;
using nsoftware.core;
using nsoftware.core.Interop;

namespace nsoftware.core {
	internal class EventForwarder : MarkupParser {
	  	/// <summary>
	  	/// Receives every forwarded callback. It is set once in the constructor and never replaced.
	  	/// </summary>
	  	private HtmlMailMessage message = null;
		/// <summary>
		/// The base parser is built with a null owner and the given context. The ClientContext
		/// argument is not stored.
		/// </summary>
		internal EventForwarder(ClientContext owner, object context, HtmlMailMessage owner_) : base(null, context)  {
			this.message = owner_;
		}
		// methods
		public override void RaiseEscapedText(StringValue text) {
			message.AppendCollapsedText(text);
		}

		public override void RaiseNamespaceDeclaration(StringValue prefix, StringValue uri) {
			message.OnAttribute(prefix, uri);
		}

		public override void RaiseNamespaceEnd(StringValue prefix) {
			message.OnTextNode(prefix);
		}

		public override void RaiseIgnorableWhitespace(StringValue text) {
			message.AppendTextSegment(text);
		}

		public override void RaiseEntityReference(StringValue name, ByteBuilder value) {
			message.DecodeEntity(name, value);
		}

		/// <summary>
		/// The start and end tag forwards pass all four arguments through in the same order,
		/// including the isEmpty flag.
		/// </summary>
		public override void RaiseStartElement(StringValue namespaceUri, StringValue localName, StringValue qualifiedName, bool isEmpty) {
			message.WriteOpenTag(namespaceUri, localName, qualifiedName, isEmpty);
		}

		public override void RaiseEndElement(StringValue namespaceUri, StringValue localName, StringValue qualifiedName, bool isEmpty) {
			message.WriteCloseTag(namespaceUri, localName, qualifiedName, isEmpty);
		}

		public override void RaiseProcessingInstruction(StringValue text) {
			message.WriteProcessingInstruction(text);
		}

		public override void RaiseComment(StringValue text) {
			message.WriteComment(text);
		}

		public override void RaiseSpecialSection(StringValue target, StringValue data) {
			message.WriteCData(target, data);
		}

		public override void RaiseDeclaration(StringValue text) {
			message.ExtractBody(text);
		}

	}
}
