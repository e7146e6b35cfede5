/*
 * Encodes an LDAP search filter, given as UTF-8 bytes wrapped in parentheses, into BER.
 * GetParsedNode parses on its first call and keeps the result. processFilter reads the byte after
 * the opening parenthesis. For &, | and ! it uses subFilter to cut each parenthesized child out of
 * the shared byte array, encodes each child with its own parser, and wraps them all in a container
 * tag. Any other byte is handed to simpleFilter, which encodes one attribute test. Every failure
 * met while parsing comes out of GetParsedNode as CoreException 335.
 */
using System;

namespace nsoftware.core
{
	using nsoftware.core.Interop;

	internal partial class FilterParser
	{
		private const char open_paren = '(';
		private const char close_paren = ')';
		private const char backslash = '\\';

		private const int lFilterAnd = 160;
		private const int lFilterOr = 161;
		private const int lFilterNot = 162;
		private const int lFilterEquality = 163;
		private const int lFilterSubstring = 164;
		private const int lFilterGEorEQ = 165;
		private const int lFilterLEorEQ = 166;
		private const int lFilterPresent = 135;
		private const int lFilterApproxMatch = 168;
		private const int lSubInitial = 128;
		private const int lSubAny = 129;
		private const int lSubFinal = 130;

		private const char char_and = '&';
		private const char char_or = '|';
		private const char char_not = '!';
		private const char char_star = '*';
		private const char char_tilde = '~';
		private const char char_equal = '=';
		private const char char_greater = '>';
		private const char char_less = '<';

		/// <summary>
		/// Shared, not copied, with each child parser that subFilter creates; a child only keeps
		/// its own start index into it.
		/// </summary>
		private byte[] filterBytes;
		/// <summary>
		/// Read position in filterBytes; subFilter moves it past a whole child, simpleFilter past
		/// the closing parenthesis.
		/// </summary>
		private int index;
		private BerBuffer encoded;

		internal FilterParser(byte[] filterBytes, int index)
		{
			this.filterBytes = filterBytes;
			this.index = index;
		}

		/// <summary>
		/// Expects index on a child's opening parenthesis and counts nesting until it balances,
		/// leaving index just after the child's closing parenthesis. For "(&amp;(a=1)(b=2))" the
		/// calls start at offsets 2 and 7; the third finds ")" at 12 and returns null, which ends
		/// the parent's child loop. An unbalanced child throws 335.
		/// </summary>
		private FilterParser subFilter()
		{
			FilterParser sub = null;
			int parens = 0;
			if (filterBytes[index] == open_paren)
			{
				int start = index;
				while (index < filterBytes.Length)
				{
					byte c = filterBytes[index++];
					switch ((char)c)
					{
						// The escaped byte is skipped, so "\)" or "\(" inside a value does not
						// change the count.
						case backslash: index++; break;
						case open_paren: parens++; break;
						case close_paren: parens--; break;
					}
					if (parens == 0)
					{
						sub = new FilterParser(filterBytes, start);
						break;
					}
				}
				if (parens != 0)
					throw new CoreException(335);
			}
			return sub;
		}

		/// <summary>
		/// Called with index on the first byte of the attribute name. For "(cn&gt;=5)" the name
		/// stops before "&gt;", so attr is "cn" and the type is greater-or-equal. The value "5" is
		/// then written as a second octet string before the constructed tag.
		/// </summary>
		private BerBuffer simpleFilter()
		{
			int start = index, type;
			BerBuffer result = new BerBuffer();

			BerBuffer filter = null;
			byte[] attr;
			byte c;
			ContentStream attribute;
			try
			{
				while (filterBytes[index] != char_equal) // look for the char preceeding the type of filter
					index++;
				int nameEnd = index;
				// The byte before '=' picks the operator; for ~, > and < that byte belongs to the
				// operator, not to the name.
				char op = (char)filterBytes[index - 1];
				if (op == char_tilde || op == char_greater || op == char_less)
					nameEnd--;
				attr = new byte[nameEnd - start];
				Array.Copy(filterBytes, start, attr, 0, nameEnd - start);
				result.WriteOctetString(attr);

				switch ((char)filterBytes[index - 1])
				{
					case char_tilde: type = lFilterApproxMatch; break;
					case char_greater: type = lFilterGEorEQ; break;
					case char_less: type = lFilterLEorEQ; break;
					case char_equal:     // determine if PRESENT or EQUALITY filter
					// "=*" followed directly by ")" marks a presence filter.
					default: type = ((filterBytes[index + 1] == char_star && filterBytes[index + 2] == close_paren) ? lFilterPresent : lFilterEquality); break;
				}
				index++;// skip the '='

				// now append the rest of the filter
				attribute = new ContentStream();

				while (true)
				{
					c = filterBytes[index++];
					switch ((char)c)
					{
						// In "(cn=ab*c*d)" the first star turns equality into substring with
						// initial part "ab". The second star adds "c" as an any part, and the
						// closing parenthesis adds "d" as the final part.
						case char_star:
							if (type == lFilterEquality)
							{
								type = lFilterSubstring;
								filter = new BerBuffer();
								// An empty initial part is left out, so "cn=*a)" has only a final part.
								if (attribute.GetContents().Length > 0) filter.WriteTaggedBytes(attribute.GetContents(), lSubInitial);
							}
							else if (type == lFilterSubstring)
							{
								filter.WriteTaggedBytes(attribute.GetContents(), lSubAny);
							}
							else if (type != lFilterPresent)
							{
								throw new CoreException(335);
							}
							attribute = new ContentStream();
							break;

						case close_paren:
							if (type == lFilterPresent) // "attr=*" is encoded as a presence filter
							{
								// The name already written into result is dropped, because a
								// presence filter is only the name under its own primitive tag.
								result = new BerBuffer();
								result.WriteTaggedBytes(attr, type);
								return result;
							}
							else if (type == lFilterSubstring)
							{
								byte[] last;
								last = attribute.GetContents();
								if (last.Length > 0) filter.WriteTaggedBytes(last, lSubFinal);
								filter.WriteSequence();
								result.WriteRaw(filter.GetEncoded());
							}
							else
							{
								result.WriteOctetString(attribute.GetContents());
							}
							result.WriteConstructedTagged(type);
							return result;

						// The next byte is copied literally; a backslash at the very end reads
						// past the array and surfaces as 335.
						case backslash: // special char
							c = filterBytes[index++];
							attribute.WriteByte(c);
							break;

						default:
							attribute.WriteByte(c);
							break;
					}
				}

			}
			catch (Exception)
			{
				throw new CoreException(335);
			}
		}

		private void processFilter()
		{
			try
			{
				if (filterBytes[index++] != open_paren)
				{
					throw new CoreException(335); // Filters must be enclosed in parentheses.
				}

				encoded = new BerBuffer();

				int filterType;
				switch ((char)filterBytes[index])
				{
					case char_and: filterType = lFilterAnd; break;
					case char_or: filterType = lFilterOr; break;
					case char_not: filterType = lFilterNot; break;
					default: // a single simple filter, just encode it
						{ encoded.WriteRaw(simpleFilter().GetEncoded()); return; }
				}
				index++;

				FilterParser sub;
				while ((sub = subFilter()) != null)
				{ encoded.WriteRaw(sub.GetParsedNode().GetEncoded()); }
				encoded.WriteContainerTagged(filterType);
			}
			catch (Exception)
			{
				throw new CoreException(335);
			}
		}

		/// <summary>
		/// Parses on the first call only; later calls return the same buffer.
		/// </summary>
		internal BerBuffer GetParsedNode()
		{
			if (encoded == null)
			{ processFilter(); }
			return encoded;
		}
	}
}
