/*
 * Cuts text into the pieces between occurrences of a delimiter string, one piece per NextToken
 * call, remembering only where the last piece ended. PeekToken returns everything after that point
 * without advancing.
 */
namespace nsoftware.core {
    using nsoftware.core.Interop;
    internal class SplitEnumerator : ComponentBase {
        private StringValue text;
        private StringValue delimiter;
        private int tokenStart;
        private int tokenEnd = -1;
        internal SplitEnumerator(StringValue text, StringValue delimiter) {
                // A null text or delimiter is replaced by ComponentBase.EmptyBuffer.
                this.text = (text != null) ? text : ComponentBase.EmptyBuffer;
                this.delimiter = (delimiter != null) ? delimiter : ComponentBase.EmptyBuffer;
            }

        /// <summary>
        /// Index just past the delimiter that ended the current token, or 0 before the first token.
        /// </summary>
        private int RestStart() {
                return this.tokenEnd + ((this.tokenEnd < 0 || this.delimiter.Length() < 1) ? 1 : this.delimiter.Length());
            }

        /// <summary>
        /// An empty string marks the end, but an empty piece returns one too: "a,,b" split on ","
        /// gives a, an empty string and b, then empty strings from then on. A trailing delimiter
        /// adds no extra piece.
        /// </summary>
        internal StringValue NextToken() {
                this.tokenStart = this.RestStart();
                StringValue token;
                if (this.tokenStart < this.text.Length()) {
                    this.tokenEnd = this.text.IndexOfTextFrom(StringValue.ToNativeString(this.delimiter), this.tokenStart);
                    if (this.tokenEnd == -1) {
                        this.tokenEnd = this.text.Length();
                    }

                    token = StringValue.FromText(this.text.SubstringRange(this.tokenStart, this.tokenEnd));
                }
                else {
                    token = StringValue.FromText(""); /* empty string to denote end of input */
                }

                return token;
            }

        internal StringValue PeekToken() {
                StringValue rest;
                if (this.RestStart() < this.text.Length()) {
                    rest = StringValue.FromText(this.text.SubstringFrom(this.RestStart()));
                }
                else {
                    rest = StringValue.FromText("");
                }

                return rest;
            }
    }
}
