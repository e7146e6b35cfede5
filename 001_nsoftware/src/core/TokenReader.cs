/*
 * Splits a text packet into space-separated tokens. It recognises literals written as {n} followed
 * by a newline and n characters, quoted strings, and parenthesized groups in which quotes and
 * literals do not count toward nesting. ReadToken moves position past each token and one following
 * space; HasMore reports whether any text is left.
 */
using System;
using nsoftware.core.Interop;

namespace nsoftware.core
{
	internal class TokenReader : ComponentBase
	{
		internal TokenReader(StringValue packet)
		{ length = packet.Length(); text = packet; }

		/// <summary>
		/// Drops the first and last character of the packet, such as enclosing parentheses, and
		/// reads what lies between them.
		/// </summary>
		internal TokenReader(StringValue packet, bool sequence): this(StringValue.FromText(packet.SubstringRange(1, packet.Length()-1)))
		{
		}

		/// <summary>
		/// For the bare word "ab cd", the space at 2 sets position to 3 and "ab" is returned; a
		/// last word with no space after it sets position to length + 1. For a quoted token such as
		/// "ab" followed by " c", the result is ab, and position moves past the closing quote and
		/// one space. Any exception returns an empty token and moves position to the end, so
		/// HasMore turns false.
		/// </summary>
		internal StringValue ReadToken()
		{
			StringValue result;
			int start;
			char type;
			try
			{
				start = position;
				type = text.CharAt(position++);

				if (type == SequenceOpen)
				{ // sequence type
					int close = text.IndexOfCharFrom(SequenceClose, position);
					int len = ImapClient.ParseInt(StringValue.FromText(text.SubstringRange(start + 1, close)));
					// The literal's text starts after "}" and the newline and runs for the given
					// count, so no scan for a terminator is needed.
					position = close + 1 + NewLine.Length() + len;
					int end = position;
					if (position < length && text.CharAt(position) == Separator)
					{ position++; }
					result = StringValue.FromText(text.SubstringRange(close + 1 + NewLine.Length(), end));
				}
				else if (type == Quote)
				{ // String type
					position = text.IndexOfCharFrom(Quote, position) + 2;
					result = StringValue.FromText(text.SubstringRange(start + 1, position - 2));
				}
				else if (type == FilterOpen)
				{ // filter type
					int parens = 1, close;
					while (position < length)
					{
						switch (text.CharAt(position++))
						{
							case Quote:  // quoted text, skip to its end
								position = text.IndexOfCharFrom(Quote, position) + 1;
								if (position == 0)
								{ position = length; }
								break;

							case SequenceOpen:  // sequence
								close = text.IndexOfCharFrom(SequenceClose, position);
								int size = ImapClient.ParseInt(StringValue.FromText(text.SubstringRange(position, close)));
								position = close + 1 + NewLine.Length() + size;
								break;

							case FilterOpen: parens++; // nested filter
								break;

							case FilterClose: parens--; // closing nested filter
								break;
						}
						if (parens == 0)
						{ break; }
					}
					int end = position;
					if (position < length && text.CharAt(position) == Separator)
					{ position++; }
					result = StringValue.FromText(text.SubstringRange(start, end));
				}
				else
				{
					position = text.IndexOfCharFrom(Separator, position) + 1;
					if (position == 0)
					{ position = length + 1; }
					result = StringValue.FromText(text.SubstringRange(start, position - 1));
				}
			}
			catch (Exception)
			{
				position = length;
				result = StringValue.FromText(""); // no more data element
			}
			return result;
		}



		/// <summary>
		/// Works on the whole text, not the read position: it returns what lies between the last
		/// two quote characters, or empty if that fails.
		/// </summary>
		internal StringValue ReadQuotedString()
		{
			int close = text.LastIndexOfChar(Quote);
			int open = text.LastIndexOfCharFrom(Quote, close - 1);
			try
			{
				return StringValue.FromText(text.SubstringRange(open + 1, close));
			}
			catch (Exception)
			{
				return StringValue.FromText("");
			}
		}

		internal bool HasMore()
		{
			return position < length;
		}

		private const char FilterOpen = '(';
		private const char FilterClose = ')';
		private const char Separator = ' ';

		private const char SequenceOpen = '{';
		private const char SequenceClose = '}';
		private const char Quote = '"';

		private StringValue text;

		private int length;
		private int position = 0;
	}
}
