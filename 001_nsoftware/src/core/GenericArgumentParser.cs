/*
 * Reads the text one character at a time through a four-state machine. Each comma yields one
 * trimmed entry, or the text between the brackets of an entry holding <...>. The constructor
 * fetches the first entry ahead of time, and each Next hands out the held entry and fetches the
 * following one, so HasMore only checks whether the held entry is null. The scan position, entry
 * start and state carry over between FindNext calls.
 */
namespace nsoftware.core {
    using nsoftware.core.Interop;
    /// <summary>
    /// Splits a comma-separated list. Commas inside double quotes do not split, and where an entry
    /// holds &lt;...&gt;, only the bracketed text is returned. The input "A, B" &lt;a@x&gt;, c
    /// yields a@x, then "c"; surrounding spaces are dropped.
    /// </summary>
    internal class GenericArgumentParser : TokenEnumerator {
        private const int StateQuoted = 1;
        private const int StateAngle = 2;
        private const int StateBare = 3;
        private const int StateDone = 4;
        private int length;
        private object nextValue;
        private StringValue text;
        private int state = StateBare;
        private int start = 0;
        private int position = 0;
        internal GenericArgumentParser(StringValue text) {
                this.text = text;
                this.length = text.Length();
                this.nextValue = this.FindNext();
            }

        /// <summary>
        /// At the end of the input, only an open bare entry is returned; an unclosed quote or
        /// bracket ends the list without returning its text.
        /// </summary>
        private object FindNext() {
                // scan until a value is found or the input is exhausted
                while (true) {
                    if (this.position == this.length) {
                        if (this.state == StateBare && this.start < this.position) {
                            int from = this.start;
                            // Moving start up to position makes the next call return null, so a
                            // trailing comma as in "a," yields just "a".
                            this.start = this.position;
                            return this.text.SubstringRange(from, this.position).Trim();
                        }

                        return null;
                    }

                    char current = this.text.CharAt(this.position++);
                    switch (this.state) {
                    case StateQuoted:
                        // inside a quoted part, ended by '"'
                        if (current == '\"') {
                            // Setting start past the closing quote drops the quoted text from the
                            // entry: "x" y, z yields y then z, and "A, B", c yields an empty
                            // string then c.
                            this.state = StateBare;
                            this.start = this.position;
                        }

                        break;
                    case StateAngle:
                        // inside an angle-bracketed part, ended by '>'
                        if (current == '>') {
                            this.state = StateDone;
                            return this.text.SubstringRange(this.start, this.position - 1);
                        }

                        // A comma before '>' abandons the bracket and restarts the entry after the
                        // comma, so <a,b> yields b>.
                        if (current == ',') {
                            this.state = StateBare;
                            this.start = this.position;
                        }

                        break;
                    case StateDone:
                        // value already returned, wait for the next separator
                        if (current == ',') {
                            this.state = StateBare;
                            this.start = this.position;
                        }

                        break;
                    case StateBare:
                        switch (current) {
                        case '\"':
                            this.state = StateQuoted;
                            break;
                        case '<':
                            this.state = StateAngle;
                            // Any entry text before '<' is dropped, because start moves past the
                            // bracket.
                            this.start = this.position;
                            break;
                        case ',':
                            this.state = StateBare;
                            // A leading comma or two commas in a row yield an empty string here,
                            // not null.
                            int from = this.start;
                            this.start = this.position;
                            return this.text.SubstringRange(from, this.position - 1).Trim();
                        }

                        break;
                    }
                }
            }

        /// <summary>
        /// Once the end is reached, every further call returns null.
        /// </summary>
        public override object Next() {
                object current = this.nextValue;
                this.nextValue = this.FindNext();
                return current;
            }

        public override bool HasMore() {
                return !(this.nextValue == null);
            }
    }
}
