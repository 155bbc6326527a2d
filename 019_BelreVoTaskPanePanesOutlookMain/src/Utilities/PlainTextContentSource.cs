/*
 * Wraps a fixed string as content that is stable from the start: AwaitStable calls back at once,
 * Valid requires non-whitespace text, and no view is offered.
 */
using System.Text;
using System.Security.Cryptography;

#pragma warning disable 1591

namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{
    // PlainTextContentSource shares the stable content of a plain text item.
    public class PlainTextContentSource : ContentSource
    {
        private string _checkSum;
        private readonly string _text;

        public override string CheckSum
        {
            get
            {
                // The checksum is computed on first read and then cached: the MD5 of the text's
                // UTF-8 bytes written as lowercase hex, two digits per byte, so the 16-byte hash
                // gives a 32-character string and a byte of 10 becomes "0a".
                if (_checkSum == null)
                {
                    using (var md5 = new MD5CryptoServiceProvider())
                    {
                        md5.Initialize();
                        var hash = md5.ComputeHash(Encoding.UTF8.GetBytes(_text));

                        var sb = new StringBuilder();
                        foreach (var t in hash)
                        {
                            sb.Append(t.ToString("x2"));
                        }

                        _checkSum = sb.ToString();
                    }
                }

                return _checkSum;
            }
        }

        public override bool Stable => true;

        public override string Text => _text;

        public override bool Valid => !string.IsNullOrWhiteSpace(_text);

        public PlainTextContentSource(string text)
        {
            _text = text;
        }

        public override void AwaitStable(ContentSourceConfirmationFunc stabilityConfirmedFunc)
        {
            // The callback runs synchronously on the caller's thread before AwaitStable returns.
            stabilityConfirmedFunc(this);
        }

        public override ContentView GetView()
        {
            return null;
        }

        public override void Dispose()
        {
        }
    }
}
