/*
 * Parses XML or looser HTML-style markup one character at a time, using a numbered state machine
 * in ProcessChar, and reports what it finds as callbacks on an optional IXmlEventSink: elements,
 * text, whitespace, entities, comments, processing instructions, declarations, special sections,
 * namespace scopes and errors. Input may arrive in pieces through FeedText, FeedString, Write,
 * FeedBytes or ParseFile, because all parser state is kept in fields between calls. In XML mode
 * the parser keeps stacks of open elements and namespace declarations and checks that each end tag
 * matches. With tree building on, it also links ScopedTable nodes, which NavigateTo and the
 * GetCurrent methods walk later. Finish checks that nothing is left open, and ResetParser or
 * Restart prepare the parser for another document.
 */
using System;
using System.IO;

using nsoftware.core.Interop;

#pragma warning disable CS0649

namespace nsoftware.core
{
	internal class MarkupParser : ComponentBase
	{
		/// <summary>
		/// Passed as the isEmpty flag of the start and end element events; true marks a
		/// self-closing tag such as "&lt;br/&gt;".
		/// </summary>
		private static bool EmptyElement = true;
		private static bool NonEmptyElement = false;
		/// <summary>
		/// Declaration sub-states entered from state 23 while inside a double-quoted string or a
		/// "[...]" block, so that a '&gt;' there does not end the declaration; state 26 is the
		/// single-quote counterpart.
		/// </summary>
		private const int StateDeclarationDoubleQuote = 27;
		private const int StateDeclarationBracket = 28;
		/// <summary>
		/// When this is non-null after a chunk has been processed, ParseFile stops reading and
		/// throws it.
		/// </summary>
		protected internal CoreException ParseError = null;
		/// <summary>
		/// Current state of ProcessChar: 0 is text and 8 is whitespace after markup. 2 and 1 read a
		/// tag name, 3 to 7 plus 11 and 12 read attributes, and 13 and 18 read end tags. 14 to 17
		/// read entities, and 19 to 28 read comments, processing instructions, declarations and
		/// special sections.
		/// </summary>
		private int state = 0;
		/// <summary>
		/// The last two characters processed, used to spot terminators such as "/&gt;", "?&gt;",
		/// "--&gt;" and "]]&gt;"; starting both as a space matches none of them.
		/// </summary>
		private char previousChar;
		private char charBeforePrevious;
		/// <summary>
		/// Character data waiting for FlushText; the body of a special section is also collected
		/// here.
		/// </summary>
		private ByteBuilder textBuffer;
		private ByteBuilder entityBuffer;
		/// <summary>
		/// Shared scratch buffer for whatever token the current state is reading: tag name,
		/// attribute name or value, end-tag name, comment, processing instruction, declaration or
		/// section target. Each consumer resizes it to zero when done.
		/// </summary>
		private ByteBuilder tokenBuffer;
		/// <summary>
		/// Replacement text of the entity just resolved, after the sink has had a chance to change
		/// it.
		/// </summary>
		private ByteBuilder entityValue;
		private StringValue elementName = StringValue.FromText("");
		private StringValue attributeName = StringValue.FromText("");
		private bool xmlMode = false;
		private bool buildTree = false;
		private StringValue extraNameChars = StringValue.FromText("");
		private StringValue extraWhitespaceChars = StringValue.FromText("");
		/// <summary>
		/// Parallel stacks of every namespace declaration in scope, innermost last, so
		/// LastIndexOfItem finds the binding that shadows outer ones.
		/// </summary>
		private ObjectList namespacePrefixes;
		private ObjectList namespaceUris;
		private const string XmlNamespaceUri = "http://www.w3.org/XML/1998/namespace";
		/// <summary>
		/// In XML mode, holds the qualified names of open elements. For each of them,
		/// namespaceMarks holds how many declarations existed when it began, so EndElement can drop
		/// exactly the ones that element added.
		/// </summary>
		private ObjectList openElements;
		private ObjectList namespaceMarks;
		/// <summary>
		/// Parallel lists describing the attributes of the tag being parsed, or of the node
		/// NavigateTo last reached.
		/// </summary>
		private ObjectList attributeNames;
		private ObjectList attributeNamespaces;
		private ObjectList attributeValues;
		/// <summary>
		/// Declarations made on the current tag only; StartElement hands them to the new tree node
		/// and then starts fresh lists.
		/// </summary>
		private ObjectList localPrefixes;
		private ObjectList localUris;
		/// <summary>
		/// treeNode is the node being built while parsing and stays at the root once the root
		/// element closes; currentNode is the cursor that NavigateTo moves.
		/// </summary>
		private ScopedTable treeNode = null;
		private ScopedTable currentNode = null;
		/// <summary>
		/// Bit 1 makes an undeclared attribute prefix throw and bit 2 an undeclared element prefix;
		/// otherwise RaiseError reports the problem and parsing goes on.
		/// </summary>
		private int errorFlags = 0;
		/// <summary>
		/// When true, text is flushed at each newline through FlushText(3) instead of waiting for
		/// the next markup.
		/// </summary>
		private bool emitNewlines = true;
		/// <summary>
		/// HTML mode only: a SCRIPT start tag sets this, and other tags inside are then kept as
		/// text until the SCRIPT end tag.
		/// </summary>
		private bool inScript = false;
		/// <summary>
		/// Counts ProcessChar calls, so a character that is dispatched again after a state change
		/// is counted twice.
		/// </summary>
		private int characterCount = 0;
		private IXmlEventSink eventSink = null;
		/// <summary>
		/// A sink that does not implement IXmlEventSink is ignored, which leaves every Raise method
		/// silent; context is not used here.
		/// </summary>
		public MarkupParser(object sink, object context)
		{
			if (sink is IXmlEventSink)
			{
				this.eventSink = (IXmlEventSink)sink;
			}
			this.InitializeState();
		}
		/// <summary>
		/// Resets per-document state only; settings such as xmlMode, buildTree, errorFlags,
		/// emitNewlines and the extra character sets are kept.
		/// </summary>
		private void InitializeState()
		{
			this.state = 0;
			this.previousChar = ' ';
			this.charBeforePrevious = ' ';
			this.characterCount = 0;
			this.inScript = false;
			this.textBuffer = new ByteBuilder();
			this.entityBuffer = new ByteBuilder();
			this.tokenBuffer = new ByteBuilder();
			this.entityValue = new ByteBuilder();
			this.elementName = StringValue.FromText("");
			this.attributeName = StringValue.FromText("");
			this.namespacePrefixes = new ObjectList();
			this.namespaceUris = new ObjectList();
			this.openElements = new ObjectList();
			this.namespaceMarks = new ObjectList();
			this.attributeNames = new ObjectList();
			this.attributeNamespaces = new ObjectList();
			this.attributeValues = new ObjectList();
			this.localPrefixes = new ObjectList();
			this.localUris = new ObjectList();
			this.treeNode = null;
			this.currentNode = null;
		}
		/// <summary>
		/// Looks up the qualified name as written, e.g. "p:id", and returns the first match or an
		/// empty string.
		/// </summary>
		public StringValue GetAttributeValue(StringValue name)
		{
			int position = this.attributeNames.IndexOfItem(name);
			StringValue value;
			if (position >= 0)
			{
				value = (StringValue)this.attributeValues.GetAt(position);
			}
			else
			{
				value = StringValue.FromText("");
			}
			return value;
		}
		public void Finish()
		{
			VerifyNoOpenElements();
		}
		public void Write(StringValue text)
		{
			this.FeedString(text);
		}
		/// <summary>
		/// Checks the declarations on the tag now being parsed first, then asks the node under
		/// construction; if neither is available, error 202 is thrown.
		/// </summary>
		public StringValue ResolvePrefix(StringValue prefix)
		{
			int position = this.localPrefixes.IndexOfItem(prefix);
			StringValue uri;
			if (position >= 0)
			{
				uri = (StringValue)this.localUris.ItemAt(position);
			}
			else if (this.treeNode != null)
			{
				uri = this.treeNode.Find(prefix);
			}
			else
			{
				throw new CoreException(202);
			}
			return uri;
		}
		/// <summary>
		/// Reads the file in 10000-character chunks and feeds each character to ProcessChar. IO
		/// failures are wrapped in CoreException, other exceptions pass through unchanged, and the
		/// reader is closed either way. Finish is not called here, so open elements are not
		/// checked.
		/// </summary>
		public void ParseFile(StringValue fileName)
		{
			StreamReader reader = null;
			try
			{
				reader = new StreamReader(StringValue.ToNativeString(fileName));
				char [] buffer = new char [10000];

				int count = reader.Read(buffer, 0, buffer.Length);
				while (count > 0 && this.ParseError == null)
				{
					for (int index = 0; index < count; index++)
					{
						this.ProcessChar(buffer[index]);
					}
					count = reader.Read(buffer, 0, buffer.Length);
				}

				if (this.ParseError != null)
					throw this.ParseError;
			}
			catch (IOException e)
			{
				throw new CoreException((Exception)e);
			}
			finally
			{
				if (reader != null)
				{
					try { reader.Close(); }
					catch (IOException) { }
				}
			}
		}
		public void Restart()
		{
			this.ResetParser();
		}
		public int GetAttributeCount()
		{
			return this.attributeNames.Count();
		}
		
		/// <summary>
		/// Indexes are one-based. The local part is what follows the first colon; with no colon
		/// IndexOfText gives -1, so the whole name comes back. Any exception from the lookup gives
		/// an empty string.
		/// </summary>
		public StringValue GetAttributeLocalName(int index)
		{
			try
			{
				StringValue name = (StringValue)this.attributeNames.GetAt(index = index - 1);
				return StringValue.FromText(name.SubstringFrom(name.IndexOfText(":") + 1));
			}
			catch (Exception)
			{
				return StringValue.FromText("");
			}
		}
		/// <summary>
		/// One-based like the other attribute accessors; a failed lookup gives an empty string
		/// rather than an error.
		/// </summary>
		public StringValue GetAttributeValueAt(int index)
		{
			try
			{
				return (StringValue)this.attributeValues.GetAt(index = index - 1);
			}
			catch (Exception)
			{
				return StringValue.FromText("");
			}
		}
		public StringValue GetAttributeNamespaceAt(int index)
		{
			try
			{
				return (StringValue)this.attributeNamespaces.GetAt(index = index - 1);
			}
			catch (Exception)
			{
				return StringValue.FromText("");
			}
		}
		/// <summary>
		/// Returns the text before the first colon. For an unprefixed name the cut ends at -1; if
		/// that throws, the result is an empty string, as it is for a bad index.
		/// </summary>
		public StringValue GetAttributePrefix(int index)
		{
			try
			{
				StringValue name = (StringValue)this.attributeNames.GetAt(index = index - 1);
				return StringValue.FromText(name.SubstringRange(0, name.IndexOfText(":")));
			}
			catch (Exception)
			{
				return StringValue.FromText("");
			}
		}
		public int GetOpenElementCount()
		{
			return this.openElements.Count();
		}
		/// <summary>
		/// One-based, but unlike the attribute accessors a failure here is rethrown as
		/// CoreException. The list is only filled in XML mode.
		/// </summary>
		public StringValue GetOpenElementName(int index)
		{
			try
			{
				return (StringValue)this.openElements.GetAt(index = index - 1);
			}
			catch (Exception e)
			{
				throw new CoreException(e);
			}
		}
		/// <summary>
		/// Counts the declarations currently in scope, which shrinks as elements close;
		/// GetNamespaceUri and GetNamespacePrefix index the same stacks one-based.
		/// </summary>
		public int GetNamespaceCount()
		{
			return this.namespacePrefixes.Count();
		}
		public StringValue GetNamespaceUri(int index)
		{
			try
			{
				return (StringValue)this.namespaceUris.GetAt(index = index - 1);
			}
			catch (Exception e)
			{
				throw new CoreException(e);
			}
		}
		public StringValue GetNamespacePrefix(int index)
		{
			try
			{
				return (StringValue)this.namespacePrefixes.GetAt(index = index - 1);
			}
			catch (Exception e)
			{
				throw new CoreException(e);
			}
		}
		public StringValue GetExtraNameChars()
		{
			return this.extraNameChars;
		}
		/// <summary>
		/// Characters are appended to the set and never removed, and null is ignored; from then on
		/// IsNameChar accepts them in names.
		/// </summary>
		public void AddExtraNameChars(StringValue chars)
		{
			if (chars == null)
			{
				return;
			}
		
			this.extraNameChars = StringValue.Concat(this.extraNameChars, chars);
		}
		public StringValue GetExtraWhitespaceChars()
		{
			return this.extraWhitespaceChars;
		}
		public void AddExtraWhitespaceChars(StringValue chars)
		{
			if (chars == null)
			{
				return;
			}
		
			this.extraWhitespaceChars = StringValue.Concat(this.extraWhitespaceChars, chars);
		}
		public int GetErrorFlags()
		{
			return this.errorFlags;
		}
		public void SetErrorFlags(int flags)
		{
			this.errorFlags = flags;
		}
		public bool GetEmitNewlines()
		{
			return this.emitNewlines;
		}
		public void SetEmitNewlines(bool value)
		{
			this.emitNewlines = value;
		}
		public bool IsBuildingTree()
		{
			return this.buildTree;
		}
		/// <summary>
		/// Turning tree building on also turns XML mode on, since the tree nodes store namespace
		/// URIs that only XML mode resolves. Turning it off leaves XML mode as it is.
		/// </summary>
		public void SetBuildingTree(bool value)
		{
			this.buildTree = value;
			if (value)
			{
				this.xmlMode = true;
			}
		}
		public bool IsXmlMode()
		{
			return this.xmlMode;
		}
		public void SetXmlMode(bool value)
		{
			this.xmlMode = value;
		}
		public int GetCharacterCount()
		{
			return this.characterCount;
		}
		public void FeedText(StringValue text)
		{
			int length = text.Length();
			for (int index = 0; index < length; index++)
			{
				this.ProcessChar(text.CharAt(index));
			}
		}
		/// <summary>
		/// Each byte becomes the char with the same code, so values 0 to 255 map one to one and
		/// multi-byte encodings are not decoded.
		/// </summary>
		public void FeedBytes(byte [] data)
		{
			int length = data.Length;
			for (int index = 0; index < length; index++)
			{
				this.ProcessChar((char)data[index]);
			}
		}
		/// <summary>
		/// Pushes pending text out as characters without touching any other state.
		/// </summary>
		public void FlushIfTrue(bool flush)
		{
			if (flush)
			{
				this.FlushText(0);
			}
		}
		/// <summary>
		/// Unlike ResetParser, this leaves ParseError as it is.
		/// </summary>
		public void FlushAndReset(bool flush)
		{
			if (flush)
			{
				this.FlushText(0);
			}
			this.InitializeState();
		}
		public void FeedString(StringValue text)
		{
			int length = text.Length();
			for (int index = 0; index < length; index++)
			{
				this.ProcessChar(text.CharAt(index));
			}
		}
		/// <summary>
		/// Pending text is emitted first so nothing already fed is lost; ParseError is cleared as
		/// well.
		/// </summary>
		public void ResetParser()
		{
			this.FlushText(0);
			this.InitializeState();
			this.ParseError = null;
		}
		/// <summary>
		/// Pending text is flushed before the check. Error 206 means an element opened in XML mode
		/// was never closed; in HTML mode unclosed tags are accepted.
		/// </summary>
		internal void VerifyNoOpenElements()
		{
			this.FlushText(0);
			if (this.xmlMode && this.openElements.Count() > 0)
			{
				throw new CoreException(206);
			}
		}
		/// <summary>
		/// This and the other GetCurrent methods read the navigation cursor, and they return zero
		/// or an empty string until NavigateTo has set it.
		/// </summary>
		public int GetCurrentChildCount()
		{
			int count;
		
			if (this.currentNode == null)
			{
				count = 0;
			}
			else
			{
				count = this.currentNode.tags.Count();
			}
			return count;
		}
		public StringValue GetCurrentName()
		{
			StringValue name;
			if (this.currentNode == null)
			{
				name = StringValue.FromText("");
			}
			else
			{
				name = this.currentNode.secondary;
			}
			return name;
		}
		public StringValue GetCurrentNamespace()
		{
			StringValue value;
			if (this.currentNode == null)
			{
				value = StringValue.FromText("");
			}
			else
			{
				value = this.currentNode.primary;
			}
			return value;
		}
		public StringValue GetParentName()
		{
			StringValue name;
			if (this.currentNode == null || this.currentNode.parent == null)
			{
				name = StringValue.FromText("");
			}
			else
			{
				name = this.currentNode.parent.secondary;
			}
			return name;
		}
		/// <summary>
		/// The local name is written before the prefix is checked, so an undeclared prefix still
		/// yields it. Resolution uses the declarations in scope at call time.
		/// </summary>
		public StringValue GetCurrentLocalName()
		{
			ByteBuilder localName = new ByteBuilder();
			ByteBuilder namespaceUri = new ByteBuilder();
			try
			{
				this.ResolveElementName(this.GetCurrentName(), localName, namespaceUri);
			}
			catch (CoreException)
			{
			}
			
			return localName.ToByteString();
		}
		/// <summary>
		/// Returns the character data that FlushText gathered into this node while the tree was
		/// built.
		/// </summary>
		public StringValue GetCurrentContent()
		{
			StringValue content;
			if (this.currentNode == null)
			{
				content = StringValue.FromText("");
			}
			else
			{
				content = this.currentNode.index.ToByteString();
			}
			return content;
		}
		/// <summary>
		/// Walks the parent links up to the root, prepending each qualified name; a node a under
		/// root r gives "/r/a".
		/// </summary>
		public StringValue GetCurrentFullPath()
		{
			StringValue path;
			ScopedTable node;
			StringValue result;
			if (this.currentNode == null)
			{
				result = StringValue.FromText("");
			}
			else
			{
				path = StringValue.FromText("");
				for (node = this.currentNode; node != null; node = node.parent)
				{
					path = StringValue.Concat(StringValue.Concat(StringValue.FromText("/"), node.secondary), path);
				}
				result = path;
			}
			return result;
		}
		/// <summary>
		/// Moves currentNode along a slash-separated path, then points the attribute lists at that
		/// node's lists so the attribute accessors report its attributes. A leading '/' or an unset
		/// cursor starts at the root, and the root's name must open the first step. Each step may
		/// be "..", a child's qualified or local name, "name[n]" or "[n]". An empty path or "."
		/// changes nothing, and error 210 means no tree was built.
		/// </summary>
		public void NavigateTo(StringValue path)
		{
			if (path == null || path.Equals("") || path.Equals("."))
			{
				return;
			}
		
			if (this.treeNode == null)
			{
				throw new CoreException(210);
			}
			StringTokenizer tokens = new StringTokenizer(path, StringValue.FromText("/"));
			// For "/a/b[2]" the cursor goes to the root; step "a" is stripped against the root's
			// name, leaving nothing, and then "b[2]" picks the second child named b.
			bool fromRoot = path.StartsWithText("/") || this.currentNode == null;
			if (fromRoot)
			{
				this.currentNode = this.treeNode;
			}
			while (tokens.HasMoreTokens())
			{
				this.NavigateStep(tokens.NextToken(), fromRoot);
				fromRoot = false;
			}
		
			// Assignment shares the node's own lists rather than copying them.
			this.attributeNames = this.currentNode.flags;
			this.attributeValues = this.currentNode.codes;
			this.attributeNamespaces = this.currentNode.marks;
		}
		/// <summary>
		/// Handles one path step. ".." stops at the root. On the first step from the root, the
		/// root's qualified or local name is stripped from the front, with error 207 if neither
		/// matches. A child is then looked up by exact qualified name, then by local name, then by
		/// a bracketed one-based index.
		/// </summary>
		private void NavigateStep(StringValue step, bool fromRoot)
		{
			if (step.Equals(".."))
			{
				if (this.currentNode.parent != null)
				{
					this.currentNode = this.currentNode.parent;
				}
				return;
			}
			if (fromRoot)
			{
				if (step.StartsWithText(StringValue.ToNativeString(this.currentNode.secondary)))
				{
					step = StringValue.FromText(step.SubstringFrom(this.currentNode.secondary.Length()));
				}
				else if (step.StartsWithText(StringValue.ToNativeString(this.currentNode.tertiary)))
				{
					step = StringValue.FromText(step.SubstringFrom(this.currentNode.tertiary.Length()));
				}
				else
				{
					throw new CoreException(207);
				}
				if (step.Length() == 0)
				{
					return;
				}
			}
			int position = this.currentNode.ranks.IndexOfItem(step);
			if (position != -1)
			{
				this.currentNode = (ScopedTable)this.currentNode.tags.GetAt(position);
				return;
			}
			position = this.currentNode.weights.IndexOfItem(step);
			if (position != -1)
			{
				this.currentNode = (ScopedTable)this.currentNode.tags.GetAt(position);
				return;
			}
			if (step.EndsWithText("]"))
			{
				int bracket = step.IndexOfText("[");
				if (bracket == -1)
				{
					throw new CoreException(207);
				}
				// The number between '[' and the final ']' becomes a zero-based position; "[3]"
				// with nothing before the bracket picks the third child of any name.
				position = int.Parse(step.SubstringRange(bracket + 1, step.Length() - 1)) - 1;
				if (bracket > 0)
				{
					// "b[2]" is the second child named b, counted among the children of this node.
					StringValue name = StringValue.FromText(step.SubstringRange(0, bracket));
					int found = -1;
					// seen counts only the matching children, and found stays -1 when there are
					// fewer than position + 1 of them.
					for (int i = 0, seen = 0; i < this.currentNode.tags.Count() && found < 0; i++)
					{
						if ((name.Equals(this.currentNode.ranks.GetAt(i)) || name.Equals(this.currentNode.weights.GetAt(i))) && seen++ == position)
						{
							found = i;
						}
					}
					position = found;
				}
				this.currentNode = (ScopedTable)this.currentNode.tags.GetAt(position);
			}
			else
			{
				throw new CoreException(207);
			}
		}
		/// <summary>
		/// Space, tab, newline, carriage return and form feed (12), plus any characters that were
		/// added.
		/// </summary>
		private bool IsWhitespace(char character)
		{
			return character == ' ' || character == '\t' || character == '\n' || character == '\r' || character == 12 || this.extraWhitespaceChars.IndexOfChar(character) != -1;
		}
		/// <summary>
		/// ASCII letters, digits, '.', '-', '_' and ':' plus any characters that were added; any
		/// other character ends a name.
		/// </summary>
		private bool IsNameChar(char character)
		{
			return character >= 'A' && character <= 'Z' || character >= 'a' && character <= 'z' || character >= '0' && character <= '9' || character == '.' || character == '-' || character == '_' || character == ':' || this.extraNameChars.IndexOfChar(character) != -1;
		}
		private bool IsValidName(ByteBuilder name)
		{
			return true;
		}
		private void AppendText(char character)
		{
			this.textBuffer.Append(character);
		}
		private void AppendTextValue(StringValue text)
		{
			this.textBuffer.Append(StringValue.ToNativeString(text));
		}
		/// <summary>
		/// Mode 0 emits the whole buffer as text and mode 1 emits it as ignorable whitespace. Mode
		/// 2 splits off the trailing whitespace as ignorable. Mode 3 emits text up to the trailing
		/// whitespace but keeps that tail buffered for the next flush. Text is also added to the
		/// node's content when a tree is being built, and an empty buffer does nothing.
		/// </summary>
		private void FlushText(int mode)
		{
			if (this.textBuffer.Length() == 0)
			{
				return;
			}
		
			switch (mode)
			{
				case 0:
				{
					StringValue text = this.textBuffer.ToByteString();
					this.RaiseEscapedText(text);
					if (this.buildTree && this.treeNode != null)
					{
						this.treeNode.index.Append(StringValue.ToNativeString(text));
					}
					break;
				}
				case 1:
				{
					this.RaiseIgnorableWhitespace(this.textBuffer.ToByteString());
					break;
				}
				case 2:
				{
					// Finds the length without trailing whitespace. For "hi  \n" the loop steps
					// back past '\n' and two spaces, stops at 'i' and sets end to 2, so "hi" is
					// text and "  \n" is ignorable. An all-whitespace buffer ends with end 0 and
					// produces only the ignorable event.
					int end = this.textBuffer.Length();
					while (end > 0)
					{
						end = end - 1;
						if (!this.IsWhitespace(this.textBuffer.CharAt(end)))
						{
							end++;
							break;
						}
					}
					if (end > 0)
					{
						StringValue text = StringValue.FromText(this.textBuffer.ToByteString().SubstringRange(0, end));
						this.RaiseEscapedText(text);
						if (this.buildTree && this.treeNode != null)
						{
							this.treeNode.index.Append(StringValue.ToNativeString(text));
						}
					}
					if (end < this.textBuffer.Length())
					{
						this.RaiseIgnorableWhitespace(StringValue.FromText(this.textBuffer.ToByteString().SubstringFrom(end)));
					}
					break;
				}
				case 3:
				{
					int end = this.textBuffer.Length();
					while (end > 0)
					{
						end = end - 1;
						if (!this.IsWhitespace(this.textBuffer.CharAt(end)))
						{
							end++;
							break;
						}
					}
					if (end > 0)
					{
						StringValue text = StringValue.FromText(this.textBuffer.ToByteString().SubstringRange(0, end));
						this.RaiseEscapedText(text);
						if (this.buildTree && this.treeNode != null)
						{
							this.treeNode.index.Append(StringValue.ToNativeString(text));
						}
					}
					// Leaves only the whitespace tail in the buffer, so a later flush can still
					// treat it as ignorable; the return skips the reset below.
					this.textBuffer = new ByteBuilder(this.textBuffer.ToByteString().SubstringFrom(end));
					return;
				}
			}
			this.textBuffer.Resize(0);
		}
		/// <summary>
		/// Pending text is flushed first so the entity gets its own event in order. Only in tree
		/// mode are the five predefined entities and decimal "#n" references expanded. Otherwise,
		/// or when expansion fails, the raw reference is rebuilt, with ';' added only when ';'
		/// ended the name. The sink may then replace the value.
		/// </summary>
		private void ResolveEntity(char terminator)
		{
			this.FlushText(0);
			this.entityValue.Resize(0);
			StringValue entity = this.entityBuffer.ToByteString();
			if (this.buildTree)
			{
				if (entity.Equals("lt"))
				{
					this.entityValue.Append("<");
				}
				else if (entity.Equals("gt"))
				{
					this.entityValue.Append(">");
				}
				else if (entity.Equals("amp"))
				{
					this.entityValue.Append("&");
				}
				else if (entity.Equals("apos"))
				{
					this.entityValue.Append("\'");
				}
				else if (entity.Equals("quot"))
				{
					this.entityValue.Append("\"");
				}
				else if (entity.StartsWithText("#"))
				{
					try
					{
						// "#65" gives 'A'. A form that int.Parse rejects, such as "#x41", leaves
						// the value empty, so the raw reference is used instead.
						char value = (char)int.Parse(entity.SubstringFrom(1));
						this.entityValue.Append(value);
					}
					catch (Exception)
					{
					}
				}
			}
			if (this.entityValue.Length() == 0)
			{
				this.entityValue.Append('&');
				this.entityValue.Append(StringValue.ToNativeString(entity));
				if (terminator == ';')
				{
					this.entityValue.Append(terminator);
				}
			}
			this.RaiseEntityReference(entity, this.entityValue);
			this.entityBuffer.Resize(0);
		}
		/// <summary>
		/// Called when the tag name ends, and flushes text that came before the tag. The namespace
		/// mark is taken here, before any attribute of this tag is read, so declarations on this
		/// tag sit above the mark and are popped when the element ends.
		/// </summary>
		private void BeginElement()
		{
			this.FlushText(0);
			this.elementName = this.tokenBuffer.ToByteString();
			this.tokenBuffer.Resize(0);
			this.attributeName = StringValue.FromText("");
			if (this.xmlMode)
			{
				this.openElements.Add(this.elementName);
				this.namespaceMarks.Append(this.namespacePrefixes.Count());
			}
		}
		private void EndAttributeName()
		{
			this.attributeName = this.tokenBuffer.ToByteString();
			this.tokenBuffer.Resize(0);
		}
		/// <summary>
		/// An attribute named xmlns, or starting with "xmlns:", is a namespace declaration. It goes
		/// on the scope stacks and the local lists and raises a prefix-mapping event, but it is not
		/// added to the attribute lists. Other attributes are stored with their resolved namespace;
		/// a resolution error is swallowed and the namespace left empty.
		/// </summary>
		private void EndAttribute()
		{
			if (this.xmlMode && this.attributeName.StartsWithText("xmlns"))
			{
				int start = 5;

				// A bare "xmlns" has nothing at index 5, so the catch keeps start at 5 and the
				// prefix is empty, which declares the default namespace.
				try
				{
					if (this.attributeName.CharAt(5) == ':')
					{
						start++;
					}
				}
				catch (Exception)
				{
				}
				StringValue prefix = StringValue.FromText(this.attributeName.SubstringFrom(start));
				StringValue uri = this.tokenBuffer.ToByteString();

				this.namespacePrefixes.Add(prefix);
				this.namespaceUris.Add(uri);
				this.localPrefixes.Add(prefix);
				this.localUris.Add(uri);
				this.RaiseNamespaceDeclaration(prefix, uri);
			}
			else
			{
				ByteBuilder prefix = new ByteBuilder();
				ByteBuilder namespaceUri = new ByteBuilder();
				try
				{
					this.ResolveAttributeName(this.attributeName, prefix, namespaceUri);
				}
				catch (CoreException)
				{
				}
			
				this.attributeNames.Add(this.attributeName);
				this.attributeNamespaces.Add(namespaceUri.ToByteString());
				this.attributeValues.Add(this.tokenBuffer.ToByteString());
			}
			this.attributeName = StringValue.FromText("");
			this.tokenBuffer.Resize(0);
		}
		/// <summary>
		/// EndElement reads the element name from tokenBuffer and StartElement clears elementName,
		/// so the name is copied first; the pair then raises start and end events with the empty
		/// flag set.
		/// </summary>
		private void CloseEmptyElement()
		{
			this.tokenBuffer.Resize(0);
			this.tokenBuffer.Append(StringValue.ToNativeString(this.elementName));
			this.StartElement(EmptyElement);
			this.EndElement(EmptyElement);
		}
		/// <summary>
		/// The start event is raised while the attribute lists still hold this tag's attributes, so
		/// the sink can read them inside its callback. In tree mode a child node is created under
		/// the current one and takes these lists. Fresh lists are then made rather than cleared,
		/// because clearing would empty what the node holds.
		/// </summary>
		private void StartElement(bool isEmpty)
		{
			ByteBuilder localName = new ByteBuilder();
			ByteBuilder namespaceUri = new ByteBuilder();
			if (this.xmlMode)
			{
				this.ResolveElementName(this.elementName, localName, namespaceUri);
			}
			else
			{
				if (this.elementName.EqualsIgnoreCase("SCRIPT"))
				{
					this.inScript = true;
				}
			}
			this.RaiseStartElement(namespaceUri.ToByteString(), localName.ToByteString(), this.elementName, isEmpty);
			if (this.buildTree)
			{
				this.treeNode = new ScopedTable(this.treeNode, namespaceUri.ToByteString(), this.elementName, localName.ToByteString(), this.attributeNames, this.attributeNamespaces, this.attributeValues);
				this.treeNode.keys = this.localPrefixes;
				this.treeNode.values = this.localUris;
			}
			this.attributeNames = new ObjectList();
			this.attributeNamespaces = new ObjectList();
			this.attributeValues = new ObjectList();
			this.localPrefixes = new ObjectList();
			this.localUris = new ObjectList();
			this.elementName = StringValue.FromText("");
		}
		/// <summary>
		/// The element name comes from tokenBuffer. In tree mode the finished node is added to its
		/// parent's children along with its qualified and local names, and the build cursor moves
		/// up; the root stays put. In XML mode the name must match the innermost open element or
		/// error 10201 is thrown. Declarations made since that element's mark are then popped,
		/// innermost first, each raising an end-prefix event.
		/// </summary>
		private void EndElement(bool isEmpty)
		{
			this.FlushText(0);
			StringValue name = this.tokenBuffer.ToByteString();
			ByteBuilder localName = new ByteBuilder();
			ByteBuilder namespaceUri = new ByteBuilder();
			if (this.xmlMode)
			{
				this.ResolveElementName(name, localName, namespaceUri);
			}
			else
			{
				if (this.inScript && name.EqualsIgnoreCase("SCRIPT"))
				{
					this.inScript = false;
				}
			}
			this.RaiseEndElement(namespaceUri.ToByteString(), localName.ToByteString(), name, isEmpty);
			if (this.buildTree && this.treeNode.parent != null)
			{
				this.treeNode.parent.tags.Add(this.treeNode);
				this.treeNode.parent.ranks.Add(this.treeNode.secondary);
				this.treeNode.parent.weights.Add(this.treeNode.tertiary);
				this.treeNode = this.treeNode.parent;
			}
			if (this.xmlMode)
			{
				if (this.openElements.IsEmpty() || !name.TextEquals(this.openElements.PeekLast()))
				{
					throw new CoreException(10201);
				}
			
				int namespaceCount = this.namespaceUris.Count();
				int mark = (int)this.namespaceMarks.PeekLast();
				this.namespaceMarks.SetCount(this.namespaceMarks.Count() - 1);
				this.openElements.SetCount(this.openElements.Count() - 1);
				// For <a xmlns:p="u"> the mark is 0 and the stack reaches 1, so closing a pops p
				// and raises its end event once.
				while (namespaceCount > mark)
				{
					this.RaiseNamespaceEnd(StringValue.FromText(this.namespacePrefixes.PeekLast().ToString()));
					namespaceCount--;
					this.namespacePrefixes.SetCount(namespaceCount);
					this.namespaceUris.SetCount(namespaceCount);
				}
			}
			this.tokenBuffer.Resize(0);
		}
		private void EndComment()
		{
			this.FlushText(0);
			this.RaiseComment(this.tokenBuffer.ToByteString());
			this.tokenBuffer.Resize(0);
		}
		private void EndProcessingInstruction()
		{
			this.FlushText(0);
			this.RaiseProcessingInstruction(this.tokenBuffer.ToByteString());
			this.tokenBuffer.Resize(0);
		}
		private void EndDeclaration()
		{
			this.FlushText(0);
			this.RaiseDeclaration(this.tokenBuffer.ToByteString());
			this.tokenBuffer.Resize(0);
		}
		private void EndCdataSection()
		{
			// Raises the text between the two '[' as the target and the body as the data, e.g.
			// "CDATA" and "x" for "<![CDATA[x]]>".
			this.RaiseSpecialSection(this.tokenBuffer.ToByteString(), this.textBuffer.ToByteString());
			this.tokenBuffer.Resize(0);
			this.textBuffer.Resize(0);
		}
		/// <summary>
		/// The local name, everything after the first colon, is written before any check, so
		/// callers get it even when the prefix fails. A declared prefix uses its innermost binding.
		/// An undeclared one leaves namespaceUri empty and throws 202 when errorFlags bit 2 is set,
		/// otherwise it is reported through RaiseError.
		/// </summary>
		private void ResolveElementName(StringValue name, ByteBuilder localName, ByteBuilder namespaceUri)
		{
			int colon = name.IndexOfChar(':');
			localName.Append(name.SubstringFrom(colon + 1));
			string prefix = colon > 0 ? name.SubstringRange(0, colon) : "";
			int position = this.namespacePrefixes.LastIndexOfItem(prefix);
			// Undeclared, the empty prefix means no namespace and "xml" is bound by definition.
			if (position < 0 && prefix != "" && prefix != "xml")
			{
				if ((this.errorFlags & 2) != 0)
				{
					throw new CoreException(202);
				}
				this.RaiseError(new CoreException(202));
			}
			else
			{
				// With xmlns="u" in scope, an unprefixed name finds "" on the stack and gets u;
				// without such a declaration it gets no namespace.
				namespaceUri.Append(position >= 0 ? StringValue.ToNativeString((StringValue)this.namespaceUris.GetAt(position)) : prefix == "" ? "" : XmlNamespaceUri);
			}
		}
		/// <summary>
		/// Unprefixed attribute names get no namespace and return -1; unlike elements, they take no
		/// default namespace. For a prefixed name the method returns the prefix's stack index, or
		/// -1 for the implicit xml prefix, and fills both buffers. An undeclared prefix throws 203
		/// when bit 1 is set, otherwise it is reported and the buffers stay empty.
		/// </summary>
		private int ResolveAttributeName(StringValue name, ByteBuilder prefixBuffer, ByteBuilder namespaceUri)
		{
			int colon = name.IndexOfChar(':');
			StringValue prefix;
			int position;
			int result;
			if (colon == -1)
			{
				result = -1;
			}
			else
			{
				prefix = StringValue.FromText(name.SubstringRange(0, colon));
				position = this.namespacePrefixes.LastIndexOfItem(prefix);
				if (position < 0 && !prefix.Equals("xml"))
				{
					if ((this.errorFlags & 1) != 0)
					{
						throw new CoreException(203);
					}
					this.RaiseError(new CoreException(203));
				}
				else
				{
					namespaceUri.Append(position >= 0 ? StringValue.ToNativeString((StringValue)this.namespaceUris.GetAt(position)) : XmlNamespaceUri);
					prefixBuffer.Append(StringValue.ToNativeString(prefix));
				}
				result = position;
			}
			return result;
		}
		/// <summary>
		/// Dispatches one character according to the current state. When a case ends a construct
		/// and the character belongs to another state, it switches state, calls itself with the
		/// same character and returns, so previousChar is updated only once. The last two
		/// characters are recorded at the end for terminator checks.
		/// </summary>
		internal virtual void ProcessChar(char character)
		{
			this.characterCount++;
			switch (this.state)
			{
				case 8:
				case 0:
				{
					// State 8 follows markup. Whitespace there is buffered, and at the first other
					// character it is emitted as ignorable before that character is handled as
					// text.
					if (this.state == 8)
					{
						if (this.IsWhitespace(character))
						{
							this.AppendText(character);
							break;
						}
						this.FlushText(1);
						this.state = 0;
					}
					switch (character)
					{
						case '&':
						{
							this.entityBuffer.Resize(0);
							this.state = 14;
							break;
						}
						case '<':
						{
							// Text before a tag has its trailing whitespace split off as an
							// ignorable event.
							this.FlushText(2);
							this.tokenBuffer.Resize(0);
							this.state = 2;
							break;
						}
						case '\n':
						{
							this.AppendText(character);
						
							if (this.emitNewlines) { this.FlushText(3); }
							break;
						}
						default:
						{
							this.AppendText(character);
							break;
						}
					}
					break;
				}

				case 14:
				{
					// Entity in text: any non-name character ends the name, and the expansion is
					// appended to the text. If that character was not ';' it is handled again as
					// text; for "a & b" the name is empty, the raw "&" comes back and the space is
					// reprocessed.
					if (this.IsNameChar(character) || character == '#')
					{
						this.entityBuffer.Append(character);
					}
					else
					{
						this.ResolveEntity(character);
						this.AppendTextValue(this.entityValue.ToByteString());
						this.state = 0;
						if (character != ';')
						{
							this.ProcessChar(character);
							return;
						}
					}
					break;
				}
				case 15:
				{
					// Works like state 14 but inside unquoted (15), single-quoted (16) and
					// double-quoted (17) attribute values; the expansion joins tokenBuffer and the
					// matching value state resumes.
					if (this.IsNameChar(character) || character == '#')
					{
						this.entityBuffer.Append(character);
					}
					else
					{
						this.ResolveEntity(character);
						this.tokenBuffer.Append(StringValue.ToNativeString(this.entityValue.ToByteString()));
						this.state = 7;
						if (character != ';')
						{
							this.ProcessChar(character);
							return;
						}
					}
					break;
				}
				case 16:
				{
					if (this.IsNameChar(character) || character == '#')
					{
						this.entityBuffer.Append(character);
					}
					else
					{
						this.ResolveEntity(character);
						this.tokenBuffer.Append(StringValue.ToNativeString(this.entityValue.ToByteString()));
						this.state = 11;
						if (character != ';')
						{
							this.ProcessChar(character);
							return;
						}
					}
					break;
				}
				case 17:
				{
					if (this.IsNameChar(character) || character == '#')
					{
						this.entityBuffer.Append(character);
					}
					else
					{
						this.ResolveEntity(character);
						this.tokenBuffer.Append(StringValue.ToNativeString(this.entityValue.ToByteString()));
						this.state = 12;
						if (character != ';')
						{
							this.ProcessChar(character);
							return;
						}
					}
					break;
				}
				case 21:
				{
					// Processing instruction body; the '?' already collected is trimmed off before
					// the event.
					if (character == '>' && this.previousChar == '?')
					{
						this.tokenBuffer.Resize(this.tokenBuffer.Length() - 1);
						this.EndProcessingInstruction();
						this.state = 8;
						break;
					}
				
					this.tokenBuffer.Append(character);
					break;
				}
				case 19:
				{
					// After "<!-": a second '-' starts a comment and drops the "-" collected so
					// far; any other character makes it a declaration.
					if (character == '-')
					{
						this.tokenBuffer.Resize(0);
						this.state = 20;
						break;
					}
				
					this.state = 23;
					this.tokenBuffer.Append(character);
					break;
				}
				case 20:
				{
					// The comment ends at "-->"; the two dashes were collected and are trimmed
					// off.
					if (character == '>' && this.previousChar == '-' && this.charBeforePrevious == '-')
					{
						this.tokenBuffer.Resize(this.tokenBuffer.Length() - 2);
						this.EndComment();
						this.state = 8;
						break;
					}
				
					this.tokenBuffer.Append(character);
					break;
				}
				case 25:
				{
					// Collects the section target, skipping whitespace, up to the opening '['.
					if (character == '[')
					{
						this.state = 24;
						break;
					}
				
					if (!this.IsWhitespace(character))
					{
						this.tokenBuffer.Append(character);
					}
					break;
				}
				case 24:
				{
					// The body goes to textBuffer, which is empty at this point because '!'
					// flushed it; the "]]" is trimmed off. Afterwards the parser goes to state 0,
					// not 8.
					if (character == '>' && this.previousChar == ']' && this.charBeforePrevious == ']')
					{
						this.textBuffer.Resize(this.textBuffer.Length() - 2);
						this.EndCdataSection();
						this.state = 0;
						break;
					}
				
					this.textBuffer.Append(character);
					break;
				}

				case 22:
				{
					// Just after "<!": '[' begins a special section, '-' a possible comment, and
					// any other character a declaration.
					if (character == '[')
					{
						this.state = 25;
						break;
					}
				
					if (character == '-')
					{
						this.tokenBuffer.Append(character);
						this.state = 19;
						break;
					}
				
					this.state = 23;
					this.tokenBuffer.Append(character);
					break;
				}

				case 23:
				{
					// The declaration ends at the first '>' outside quotes and brackets.
					if (character == '>')
					{
						this.state = 8;
						this.EndDeclaration();
						break;
					}
				
					if (character == '[')
					{
						this.state = StateDeclarationBracket;
					}
					else if (character == '\"')
					{
						this.state = StateDeclarationDoubleQuote;
					}
					else if (character == '\'')
					{
						this.state = 26;
					}
					this.tokenBuffer.Append(character);
					break;
				}

				// Nested brackets are not counted, so the first ']' returns to state 23.
				case StateDeclarationBracket:
				{
					if (character == ']')
					{
						this.state = 23;
					}
				
					this.tokenBuffer.Append(character);
					break;
				}
				case 26:
				{
					if (character == '\'')
					{
						this.state = 23;
					}
					this.tokenBuffer.Append(character);
					break;
				}
				case StateDeclarationDoubleQuote:
				{
					if (character == '\"')
					{
						this.state = 23;
					}
					this.tokenBuffer.Append(character);
					break;
				}
				case 2:
				case 1:
				{
					// In XML mode, a '<' not followed by a name character, '/', '?' or '!' is kept
					// as text. For "a < b" the '<' is kept and the space is reprocessed in state
					// 0.
					if (this.state == 2)
					{
						if (this.xmlMode && !this.IsNameChar(character) && character != '/' && character != '?' && character != '!')
						{
							this.AppendText('<');
							this.state = 0;
							this.ProcessChar(character);
							return;
						}
					
						this.state = 1;
					}
					if (this.IsNameChar(character))
					{
						this.tokenBuffer.Append(character);
						break;
					}
				
					if (character == '!')
					{
						this.tokenBuffer.Resize(0);
						this.FlushText(0);
						this.state = 22;
						break;
					}
				
					if (character == '?')
					{
						this.tokenBuffer.Resize(0);
						this.FlushText(0);
						this.state = 21;
						break;
					}
				
					// "</" begins an end tag; previousChar still holds '<' only when no name
					// character has been read.
					if (character == '/' && this.previousChar == '<')
					{
						this.state = 13;
						break;
					}

					// Inside a SCRIPT element in HTML mode, the tag is put back as text and the
					// character that ended it is reprocessed.
					if (this.inScript)
					{
						this.AppendText('<');
						this.AppendTextValue(this.tokenBuffer.ToByteString());
						this.state = 0;
						this.ProcessChar(character);
						return;
					}
					if (!this.IsValidName(this.tokenBuffer))
					{
						this.AppendText('<');
						this.AppendTextValue(this.tokenBuffer.ToByteString());
						this.state = 0;
						this.ProcessChar(character);
						return;
					}
				
					// The name is complete. '>' starts the element, or opens and closes it when
					// '/' came just before; any other character moves to the attribute states.
					this.BeginElement();
					if (character == '>')
					{
						if (this.previousChar == '/')
						{
							this.CloseEmptyElement();
						}
						else
						{
							this.StartElement(NonEmptyElement);
						}
						this.state = 8;
					}
					else
					{
						this.state = 3;
					}
					break;
				}
				case 3:
				{
					// Between attributes, whitespace and '/' are skipped; the '/' is seen again
					// through previousChar when '>' follows.
					if (this.IsWhitespace(character) || character == '/')
					{
						break;
					}
				
					if (character == '>')
					{
						if (this.previousChar == '/')
						{
							this.CloseEmptyElement();
						}
						else
						{
							this.StartElement(NonEmptyElement);
						}
						this.state = 8;
						break;
					}
				
					this.tokenBuffer.Append(character);
					this.state = 4;
					break;
				}
				case 4:
				{
					// An attribute name ends at whitespace, '=', '/' or '>'. Without '=' the
					// attribute is stored with an empty value, and after whitespace state 5 waits
					// for a possible '='.
					if (this.IsWhitespace(character) || character == '>' || character == '=' || character == '/')
					{
						this.EndAttributeName();
						if (this.IsWhitespace(character))
						{
							this.state = 5;
							break;
						}
						if (character != '=')
						{
							this.EndAttribute();
						}
						if (character == '>')
						{
							if (this.previousChar == '/')
							{
								this.CloseEmptyElement();
							}
							else
							{
								this.StartElement(NonEmptyElement);
							}
							this.state = 8;
							break;
						}
						this.state = character == '=' ? 6 : 5;
					}
					else
					{
						this.tokenBuffer.Append(character);
					}
					break;
				}
				case 5:
				{
					// After a name and whitespace, '=' expects a value and '>' ends the tag. Any
					// other character starts a new attribute, storing the previous one without a
					// value.
					if (this.IsWhitespace(character))
					{
						break;
					}
					switch (character)
					{
						case '>':
						{
							this.EndAttribute();
							if (this.previousChar == '/')
							{
								this.CloseEmptyElement();
							}
							else
							{
								this.StartElement(NonEmptyElement);
							}
							this.state = 8;
							break;
						}
						case '=':
						{
							this.state = 6;
							break;
						}
						default:
						{
							this.EndAttribute();
							this.tokenBuffer.Append(character);
							this.state = 4;
							break;
						}
					}
					break;
				}
				case 6:
				{
					if (this.IsWhitespace(character))
					{
						break;
					}
					switch (character)
					{
						// A '>' right after '=' is error 204 in XML mode; in HTML mode the
						// attribute gets an empty value.
						case '>':
						{
							if (this.xmlMode)
							{
								throw new CoreException(204);
							}
							this.EndAttribute();
							if (this.previousChar == '/')
							{
								this.CloseEmptyElement();
							}
							else
							{
								this.StartElement(NonEmptyElement);
							}
							this.state = 8;
							break;
						}
						case '\'':
						{
							this.state = 11;
							break;
						}
						case '\"':
						{
							this.state = 12;
							break;
						}
						case '&':
						{
							this.entityBuffer.Resize(0);
							this.state = 15;
							break;
						}
						default:
						{
							this.tokenBuffer.Append(character);
							this.state = 7;
							break;
						}
					}
					break;
				}
				case 7:
				{
					// An unquoted value ends at whitespace or '>'. For a=b/> the '/' was
					// collected, so it is trimmed, leaving "b", and the element closes as empty.
					if (character == '&')
					{
						this.entityBuffer.Resize(0);
						this.state = 15;
					}
					else if (this.IsWhitespace(character) || character == '>')
					{
						if (character == '>' && this.previousChar == '/')
						{
							this.tokenBuffer.Resize(this.tokenBuffer.Length() - 1);
						}
						this.EndAttribute();
						if (character == '>')
						{
							if (this.previousChar == '/')
							{
								this.CloseEmptyElement();
							}
							else
							{
								this.StartElement(NonEmptyElement);
							}
							this.state = 8;
							break;
						}
						this.state = 3;
					}
					else
					{
						this.tokenBuffer.Append(character);
					}
					break;
				}

				case 11:
				{
					// A quoted value ends only at its matching quote, so the other quote character
					// and '>' are kept in the value.
					switch (character)
					{
						case '&':
						{
							this.entityBuffer.Resize(0);
							this.state = 16;
							break;
						}
						case '\'':
						{
							this.EndAttribute();
							this.state = 3;
							break;
						}

						default:
						{
							this.tokenBuffer.Append(character);
							break;
						}
					}
					break;
				}
				case 12:
				{
					switch (character)
					{
						case '&':
						{
							this.entityBuffer.Resize(0);
							this.state = 17;
							break;
						}
						case '\"':
						{
							this.EndAttribute();
							this.state = 3;
							break;
						}
						default:
						{
							this.tokenBuffer.Append(character);
							break;
						}
					}
					break;
				}
				case 13:
				{
					// The end-tag name ends at the first non-name character; '>' returns to state
					// 8, and anything else waits in state 18.
					if (this.IsNameChar(character))
					{
						this.tokenBuffer.Append(character);
					}
					else
					{
						if (!this.IsValidName(this.tokenBuffer))
						{
							this.AppendTextValue(StringValue.FromText("</"));
							this.AppendTextValue(this.tokenBuffer.ToByteString());
							this.state = 0;
							this.ProcessChar(character);
							return;
						}
						this.EndElement(NonEmptyElement);
						this.state = character != '>' ? 18 : 8;
					}
					break;
				}
				case 18:
				{
					// In XML mode only whitespace may follow an end-tag name, while HTML mode
					// skips anything up to '>'. After the '>' the parser goes to state 0.
					if (this.xmlMode && !this.IsWhitespace(character) && character != '>')
					{
						throw new CoreException(204);
					}
					if (character == '>')
					{
						this.state = 0;
					}
					break;
				}
			}

			this.charBeforePrevious = this.previousChar;
			this.previousChar = character;
		}

		/// <summary>
		/// The Raise methods forward to the sink when one was given and do nothing otherwise, and
		/// subclasses can override them. Here the text is converted to bytes by MimeHeaderCodec
		/// before OnCharacters is called.
		/// </summary>
		public virtual void RaiseEscapedText(StringValue text)
		{
			if (this.eventSink != null)
			{
				this.eventSink.OnCharacters(MimeHeaderCodec.ToDefaultBytes(text));
			}
		}
		public virtual void RaiseNamespaceDeclaration(StringValue prefix, StringValue uri)
		{
			if (this.eventSink != null)
			{
				this.eventSink.OnStartPrefixMapping(prefix, uri);
			}
		}
		public virtual void RaiseNamespaceEnd(StringValue prefix)
		{
			if (this.eventSink != null)
			{
				this.eventSink.OnEndPrefixMapping(prefix);
			}
		}
		public virtual void RaiseIgnorableWhitespace(StringValue text)
		{
			if (this.eventSink != null)
			{
				this.eventSink.OnIgnorableWhitespace(text);
			}
		}
		/// <summary>
		/// The value is passed in a one-element array, and whatever the sink leaves in that slot
		/// replaces the buffer, so the sink can supply its own expansion.
		/// </summary>
		public virtual void RaiseEntityReference(StringValue name, ByteBuilder value)
		{
			if (this.eventSink != null)
			{
				StringValue[] values;
				StringValue[] initial = new StringValue[1];
				initial[0] = value.ToByteString();
				values = initial;
				this.eventSink.OnEvalEntity(name, values);
				value.Resize(0);
				value.Append(StringValue.ToNativeString(values[0]));
			}
		}
		public virtual void RaiseStartElement(StringValue namespaceUri, StringValue localName, StringValue name, bool isEmpty)
		{
			if (this.eventSink != null)
			{
				this.eventSink.OnStartElement(namespaceUri, localName, name, isEmpty);
			}
		}
		public virtual void RaiseEndElement(StringValue namespaceUri, StringValue localName, StringValue name, bool isEmpty)
		{
			if (this.eventSink != null)
			{
				this.eventSink.OnEndElement(namespaceUri, localName, name, isEmpty);
			}
		}
		public virtual void RaiseProcessingInstruction(StringValue text)
		{
			if (this.eventSink != null)
			{
				this.eventSink.OnPI(text);
			}
		}
		public virtual void RaiseComment(StringValue text)
		{
			if (this.eventSink != null)
			{
				this.eventSink.OnComment(text);
			}
		}
		public virtual void RaiseSpecialSection(StringValue target, StringValue data)
		{
			if (this.eventSink != null)
			{
				this.eventSink.OnSpecialSection(target, data);
			}
		}
		public virtual void RaiseDeclaration(StringValue text)
		{
			if (this.eventSink != null)
			{
				this.eventSink.OnMeta(text);
			}
		}
		/// <summary>
		/// A null error is dropped; otherwise the sink receives the code and the description.
		/// </summary>
		public virtual void RaiseError(CoreException error)
		{
			if (this.eventSink != null && error != null)
			{
				this.eventSink.OnError(error.GetCode(), error.GetDescription());
			}
		}
	}
}
