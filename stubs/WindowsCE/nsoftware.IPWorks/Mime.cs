// Stand-in for nsoftware IPWorks' Mime component: decodes a message (a file, or headers and body)
// into its parts, and encodes parts into a multipart message; the members the mail client uses,
// handing on to MimeKit. Part texts are the decoded bytes in the default code page.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using MimeKit;
using MimeKit.Encodings;

namespace nsoftware.IPWorks
{
    public enum MimePartEncodings { pe7Bit, peQuotedPrintable, peBase64, pe8Bit }

    /// <summary>A property indexed by part number (IPWorks' PartXxx(i)).</summary>
    public class PartProperty<T>
    {
        private readonly Func<int, T> get;
        private readonly Action<int, T> set;
        internal PartProperty(Func<int, T> get, Action<int, T> set) { this.get = get; this.set = set; }
        public T this[int index] { get { return get(index); } set { set(index, value); } }
    }

    public class Mime : IDisposable
    {
        private class Part
        {
            public string ContentType = "text/plain";
            public string ContentTypeAttr = "";
            public string Disposition = "";
            public string DispositionAttr = "";
            public string Filename = "";
            public MimePartEncodings Encoding = MimePartEncodings.pe7Bit;
            public byte[] Decoded = new byte[0];
            public string DecodedFile;
        }

        private List<Part> parts = new List<Part>();
        private bool includeHeaders;

        /// <summary>
        /// The runtimeLicense argument is ignored in this stub, whereas the IPWorks component uses
        /// it as its runtime licence key.
        /// </summary>
        public Mime(string runtimeLicense) { }

        /// <summary>The message body, or the file that DecodeFromFile reads and EncodeToFile writes.</summary>
        public string Message { get; set; }
        public string MessageHeaders { get; set; }
        public byte[] MessageB { get; private set; }
        public string ContentType { get; private set; } = "";
        public string Boundary { get; set; }

        public int PartCount
        {
            get { return parts.Count; }
            set
            {
                while (parts.Count < value) parts.Add(new Part());
                if (parts.Count > value) parts.RemoveRange(value, parts.Count - value);
            }
        }

        private Part At(int i) { return parts[i]; }

        public PartProperty<string> PartContentType { get { return new PartProperty<string>(i => At(i).ContentType, (i, v) => At(i).ContentType = v); } }
        public PartProperty<string> PartContentTypeAttr { get { return new PartProperty<string>(i => At(i).ContentTypeAttr, (i, v) => At(i).ContentTypeAttr = v); } }
        public PartProperty<string> PartContentDisposition { get { return new PartProperty<string>(i => At(i).Disposition, (i, v) => At(i).Disposition = v); } }
        public PartProperty<string> PartContentDispositionAttr { get { return new PartProperty<string>(i => At(i).DispositionAttr, (i, v) => At(i).DispositionAttr = v); } }
        public PartProperty<string> PartFilename { get { return new PartProperty<string>(i => At(i).Filename, (i, v) => At(i).Filename = v); } }
        public PartProperty<MimePartEncodings> PartEncoding { get { return new PartProperty<MimePartEncodings>(i => At(i).Encoding, (i, v) => At(i).Encoding = v); } }
        public PartProperty<string> PartDecodedFile { get { return new PartProperty<string>(i => At(i).DecodedFile, (i, v) => At(i).DecodedFile = v); } }
        public PartProperty<byte[]> PartDecodedStringB { get { return new PartProperty<byte[]>(i => At(i).Decoded, (i, v) => At(i).Decoded = v); } }
        public PartProperty<string> PartDecodedString
        {
            get { return new PartProperty<string>(i => Encoding.Default.GetString(At(i).Decoded), (i, v) => At(i).Decoded = Encoding.Default.GetBytes(v)); }
        }

        /// <summary>
        /// This stub reads only the IncludeHeaders=True/False setting and returns an empty string
        /// for every call, whereas IPWorks' Config also returns the current value of a setting that
        /// is queried without "=".
        /// </summary>
        public string Config(string setting)
        {
            string[] kv = setting.Split('=');
            if (kv.Length == 2 && kv[0].Trim().Equals("IncludeHeaders", StringComparison.OrdinalIgnoreCase))
                includeHeaders = kv[1].Trim().Equals("True", StringComparison.OrdinalIgnoreCase);
            return "";
        }

        public void ResetData()
        {
            parts = new List<Part>();
            Message = null;
            MessageHeaders = null;
            MessageB = null;
            ContentType = "";
            Boundary = null;
        }

        public void DecodeFromFile()
        {
            using (Stream s = File.OpenRead(Message))
            {
                // a file written through a UTF-8 default code page starts with its byte order mark
                if (!(s.ReadByte() == 0xEF && s.ReadByte() == 0xBB && s.ReadByte() == 0xBF)) s.Position = 0;
                Decode(MimeEntity.Load(s));
            }
        }

        public void DecodeFromString()
        {
            string text = (MessageHeaders ?? "").TrimEnd('\r', '\n') + "\r\n\r\n" + (Message ?? "");
            using (var s = new MemoryStream(Encoding.Default.GetBytes(text)))
                Decode(MimeEntity.Load(s));
        }

        private static string Attributes(IEnumerable<Parameter> parameters)
        {
            return string.Join("; ", parameters.Select(p => p.Name + "=\"" + p.Value + "\"").ToArray());
        }

        private void Decode(MimeEntity entity)
        {
            ContentType = entity.ContentType.MimeType.ToLowerInvariant();
            parts = new List<Part>();
            var multipart = entity as Multipart;
            foreach (MimeEntity child in multipart != null ? multipart.ToList() : new List<MimeEntity> { entity })
            {
                var part = new Part
                {
                    ContentType = child.ContentType.MimeType.ToLowerInvariant(),
                    ContentTypeAttr = Attributes(child.ContentType.Parameters),
                    Disposition = child.ContentDisposition != null ? child.ContentDisposition.Disposition.ToLowerInvariant() : "",
                    DispositionAttr = child.ContentDisposition != null ? Attributes(child.ContentDisposition.Parameters) : ""
                };
                using (var ms = new MemoryStream())
                {
                    var mimePart = child as MimePart;
                    if (mimePart != null)
                    {
                        part.Filename = mimePart.FileName ?? "";
                        if (mimePart.Content != null) mimePart.Content.DecodeTo(ms);
                    }
                    else if (child is MessagePart)
                        ((MessagePart)child).Message.WriteTo(ms);
                    else
                        child.WriteTo(FormatOptions.Default, ms, true);
                    part.Decoded = ms.ToArray();
                }
                parts.Add(part);
            }
        }

        private static string Encode(IMimeEncoder encoder, byte[] data)
        {
            var output = new byte[encoder.EstimateOutputLength(data.Length)];
            int n = encoder.Flush(data, 0, data.Length, output);
            return Encoding.ASCII.GetString(output, 0, n);
        }

        /// <summary>The parts as one multipart/mixed message, with its MIME headers when IncludeHeaders is set.</summary>
        private string EncodeMessage()
        {
            string boundary = string.IsNullOrEmpty(Boundary) ? Guid.NewGuid().ToString() : Boundary;
            string headers = "MIME-Version: 1.0\r\nContent-Type: multipart/mixed; boundary=\"" + boundary + "\"\r\n";
            var body = new StringBuilder();
            foreach (Part part in parts)
            {
                byte[] data = part.DecodedFile != null ? File.ReadAllBytes(part.DecodedFile) : part.Decoded;
                body.Append("--" + boundary + "\r\n");
                body.Append("Content-Type: " + part.ContentType + (string.IsNullOrEmpty(part.ContentTypeAttr) ? "" : "; " + part.ContentTypeAttr) + "\r\n");
                string content;
                switch (part.Encoding)
                {
                    case MimePartEncodings.peQuotedPrintable:
                        body.Append("Content-Transfer-Encoding: quoted-printable\r\n");
                        content = Encode(new QuotedPrintableEncoder(), data).TrimEnd('\r', '\n');
                        if (content.EndsWith("=")) content = content.Substring(0, content.Length - 1);
                        break;
                    case MimePartEncodings.peBase64:
                        body.Append("Content-Transfer-Encoding: base64\r\n");
                        content = Encode(new Base64Encoder(), data);
                        break;
                    default:
                        if (part.Encoding == MimePartEncodings.pe8Bit) body.Append("Content-Transfer-Encoding: 8bit\r\n");
                        content = Encoding.Default.GetString(data);
                        break;
                }
                if (!string.IsNullOrEmpty(part.Disposition))
                    body.Append("Content-Disposition: " + part.Disposition + (string.IsNullOrEmpty(part.DispositionAttr) ? "" : "; " + part.DispositionAttr) + "\r\n");
                body.Append("\r\n" + content.Replace("\r\n", "\n").Replace("\n", "\r\n").TrimEnd('\r', '\n') + "\r\n");
            }
            body.Append("--" + boundary + "--\r\n");
            MessageHeaders = headers;
            return includeHeaders ? headers + "\r\n" + body : body.ToString();
        }

        public void EncodeToString()
        {
            Message = EncodeMessage();
            MessageB = Encoding.Default.GetBytes(Message);
        }

        public void EncodeToFile()
        {
            File.WriteAllBytes(Message, Encoding.Default.GetBytes(EncodeMessage()));
        }

        public void Dispose() { }
    }
}
