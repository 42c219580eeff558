using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Navigation;
using System.Windows.Controls;


namespace Fenrirex.WDA.CredentialProvider.Forms
{
    /// <summary>
    /// The attached FormattedText property builds a TextBlock's inlines from simple tagged text. On
    /// any other element type, setting it has no effect.
    /// </summary>
    public static class FormattedTextBlock
    {
        #region Dependency Properties
        public static readonly DependencyProperty FormattedTextProperty =
            DependencyProperty.RegisterAttached("FormattedText",
                typeof(String), typeof(FormattedTextBlock),
                new UIPropertyMetadata("", FormattedTextChanged));
        public static String GetFormattedText(DependencyObject obj)
        {
            return (String)obj.GetValue(FormattedTextProperty);
        }
        public static void SetFormattedText(DependencyObject obj, String value)
        {
            obj.SetValue(FormattedTextProperty, value);
        }
        #endregion
        #region Private Methods
        /// <summary>
        /// A single segment becomes one tagged inline or a plain Run. Several segments become a
        /// Span with one child per segment, each parsed recursively.
        /// </summary>
        private static Inline Traverse(String value)
        {
            var segments = SplitIntoSections(value);
            
            // if the parent is recognized
            if (segments.Length.Equals(1))
            {
                var parent = segments[0];

                if (GetTokenInfo(parent, out var token, out var startIndex, out var endIndex))
                {
                    //remove the container and get a new value to evaluate
                    var childValue = (token.Length.Equals(endIndex - startIndex)) ? null : parent.Substring(token.Length, parent.Length - 1 - token.Length * 2);

                    // Tag names are matched case-insensitively here. The end-tag search in
                    // GetTokenInfo is an exact, case-sensitive string match.
                    switch(token.ToLower())
                    {
                        // Compound values - container and the content
                        case ("<b>"):
                        case ("<bold>"):
                            return new Bold(Traverse(childValue));
                        case ("<i>"):
                        case ("<italic>"):
                            return new Italic(Traverse(childValue));
                        case ("<u>"):
                        case ("<underline>"):
                            return new Underline(Traverse(childValue));

                        // Single values - just the token
                        case ("<br>"):
                        case ("<br/>"):
                        case ("<linebreak/>"):
                            return new LineBreak();

                        // Values with attributes
                        case ("<a>"):
                        case ("<link>"):
                            // Link content is expected in the form "{uri}text" with the opening
                            // brace as its first character. The part between the braces becomes
                            // NavigateUri, and the remainder becomes the visible text.
                            int startRef = childValue.IndexOf("{");
                            int endRef = childValue.IndexOf("}");
                            string reference = childValue.Substring(startRef+1, endRef - 1);
                            string linkValue = childValue.Substring(endRef + 1);
                            var h = new Hyperlink() { NavigateUri = new Uri(reference) };
                            h.RequestNavigate += Hyperlink_RequestNavigate;
                            h.Inlines.Add(linkValue);
                            return h;

                        // Unknown token - but should still show something
                        default:
                            // An unrecognised tag is shown literally, tags included, rather than
                            // dropped.
                            return new Run(parent);
                    }
                }
                else //there is no token, leave the value alone
                {
                    return new Run(parent);
                }
            }
            else //this is a parent value. A new parent needs to be created to just through the content 
            {
                var inline = new Span();
                foreach (var item in segments)
                {
                    inline.Inlines.Add(Traverse(item));
                }
                return inline;
            }
        }
        private static void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            // UseShellExecute makes the URI open in its default handler rather than being started
            // as an executable.
            Process.Start(new ProcessStartInfo(e.Uri.ToString()) { UseShellExecute = true });
        }
        /// <summary>
        /// Finds the first tag in the value and the index just past its matching close tag. It
        /// returns false if there is no '&lt;' or '&gt;', or if the tag has no balanced close.
        /// </summary>
        private static Boolean GetTokenInfo(String value, out String token, out int startIndex, out int endIndex)
        {
            token = null;
            endIndex = -1;

            //get the location of the token indexes.
            startIndex = value.IndexOf("<");
            int rangle = startIndex < 0 ? -1 : value.IndexOf(">", startIndex);

            //the token is invalid as it is missing a bracket <token>
            if (startIndex < 0)
                return false;
            if (rangle < 0)
                return false;

            // The token runs from the first '<' to the first '>' after it, inclusive. For example, in
            // "ab<b>x</b>", startIndex is 2, the '>' is at 4, and the token is "<b>".
            token = value.Substring(startIndex, rangle - (startIndex - 1));

            //the token shows there is no end tag required
            if (token.EndsWith("/>") || token.Equals("<br>", StringComparison.OrdinalIgnoreCase))
            {
                // A self-closing tag ends right after itself, with no content.
                endIndex = startIndex + token.Length;
                return true;
            }

            //the token requires end tags.
            var endToken = token.Insert(1, "/");
            
            //there can be embedded items, so the number of embedded sections need to be counted
            var tokenCount = 0;
            var indexToken = -1;
            var indexEndToken = -1;

            var currentIndex = 0;

            // Counts same-named nested tags so the outer close is matched. For example, in
            // "<b>a<b>c</b></b>" the count goes 1, 2, 1, 0, and endIndex lands after the final
            // "</b>".
            do
            {
                indexToken = value.IndexOf(token,currentIndex);
                indexEndToken = value.IndexOf(endToken, currentIndex);
                
                // When no end tag remains, indexEndToken is -1, so this branch fails and the loop
                // falls through to return false.
                if (indexToken >= 0 && indexToken < indexEndToken) //a start token is found before an end token
                {
                    ++tokenCount;
                    currentIndex = indexToken + token.Length;
                }
                else if(indexEndToken >=0 && tokenCount > 0) //a end token is found
                {
                    --tokenCount;
                    currentIndex = indexEndToken + endToken.Length;
                }
                else //Something is wrong with the format of the string. There is no start/end pair
                {
                    return false;
                }
            } while (tokenCount > 0); //when the token found is on the first, so this has located a parent/end of value

            endIndex = currentIndex;

            return true;
        }
        /// <summary>
        /// Splits text into plain runs and whole top-level tag blocks. For example,
        /// "x&lt;b&gt;y&lt;/b&gt;z" gives ["x", "&lt;b&gt;y&lt;/b&gt;", "z"]. After the first
        /// unbalanced or absent tag, the rest is one plain segment.
        /// </summary>
        private static String[] SplitIntoSections(String value)
        {
            var list = new List<String>();
            while (!String.IsNullOrEmpty(value))
            {
                if (GetTokenInfo(value, out var token, out var startIndex, out var endIndex))
                {
                    //if there is a space between the start of the value and the start of the token
                    if (startIndex > 0)
                        list.Add(value.Substring(0, startIndex));

                    list.Add(value.Substring(startIndex, endIndex - startIndex));
                    value = value.Substring(endIndex);
                }
                else //there is reached the end of the value
                {
                    list.Add(value);
                    value = null;
                }
            }
            return list.ToArray();
        }
        private static void FormattedTextChanged(
            DependencyObject sender,
            DependencyPropertyChangedEventArgs e)
        {
            // A null or empty value produces no segments, so Traverse returns an empty Span.
            var value = e.NewValue as String;
            var textBlock = sender as TextBlock;

            if(textBlock != null)
            {
                // Clearing first makes each change replace the content rather than append to it.
                textBlock.Inlines.Clear();
                textBlock.Inlines.Add(Traverse(value));
            }
        }
        #endregion
    }
}
