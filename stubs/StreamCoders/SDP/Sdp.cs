// Stand-in for the StreamCoders media SDK, which cannot be had here: reading and writing SDP
// text (RFC 4566) with the fields and attributes that 009_ZenreNoAudioMediaSuite (Helper.vb)
// reads and writes. It is not the SDK's code.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace StreamCoders.SDP
{
    /// <summary>The SDP line types (the letter before '=').</summary>
    public enum FieldTypes
    {
        Version, Origin, Session, Information, Uri, Email, Phone, Connection, Bandwidth,
        Timing, Repeat, TimeZone, Key, Attribute, Media,
    }

    /// <summary>One SDP line (for a media description, the m= line and the lines under it).</summary>
    public abstract class BaseField
    {
        private const string Letters = "vosiuepcbtrzkam";

        protected BaseField(FieldTypes fieldType)
        {
            FieldType = fieldType;
        }

        public FieldTypes FieldType { get; private set; }

        /// <summary>The text after "x=".</summary>
        protected abstract string ValueText { get; }

        public override string ToString()
        {
            return Letters[(int)FieldType] + "=" + ValueText;
        }

        /// <summary>The field for one "x=value" line; null when the letter is not an SDP line type.</summary>
        internal static BaseField Parse(char letter, string value)
        {
            int index = Letters.IndexOf(letter);
            if (index < 0)
                return null;
            switch ((FieldTypes)index)
            {
                case FieldTypes.Origin: return SDPOrigin.Parse(value);
                case FieldTypes.Session: return new SDPSession { Name = value };
                case FieldTypes.Connection: return SDPConnection.Parse(value);
                case FieldTypes.Attribute: return SDPAttribute.Parse(value);
                case FieldTypes.Media: return SDPMedia.Parse(value);
                default: return new SDPField((FieldTypes)index, value);
            }
        }
    }

    /// <summary>A line kept as its text (v=, t=, b=, i= and the other types without their own class).</summary>
    public class SDPField : BaseField
    {
        private readonly string _value;

        public SDPField(FieldTypes fieldType, string value) : base(fieldType)
        {
            _value = value;
        }

        protected override string ValueText { get { return _value; } }
    }

    /// <summary>o=&lt;username&gt; &lt;sess-id&gt; &lt;sess-version&gt; &lt;nettype&gt; &lt;addrtype&gt; &lt;address&gt;</summary>
    public class SDPOrigin : BaseField
    {
        public SDPOrigin() : base(FieldTypes.Origin)
        {
            UserName = "-";
            NetworkType = "IN";
        }

        public string UserName { get; set; }
        public string SessionID { get; set; }
        public string Version { get; set; }
        public string NetworkType { get; set; }
        public string AddressType { get; set; }
        public string Address { get; set; }

        protected override string ValueText
        {
            get { return string.Join(" ", UserName, SessionID, Version, NetworkType, AddressType, Address); }
        }

        internal static SDPOrigin Parse(string value)
        {
            string[] parts = value.Split(' ');
            if (parts.Length != 6)
                return null;
            return new SDPOrigin
            {
                UserName = parts[0], SessionID = parts[1], Version = parts[2],
                NetworkType = parts[3], AddressType = parts[4], Address = parts[5],
            };
        }
    }

    /// <summary>s=&lt;session name&gt;</summary>
    public class SDPSession : BaseField
    {
        public SDPSession() : base(FieldTypes.Session)
        {
            Name = "-";
        }

        public string Name { get; set; }

        protected override string ValueText { get { return Name; } }
    }

    /// <summary>c=&lt;nettype&gt; &lt;addrtype&gt; &lt;address&gt;[/ttl[/count]]; Address is the address alone.</summary>
    public class SDPConnection : BaseField, IDisposable
    {
        private string _suffix = "";

        public SDPConnection() : base(FieldTypes.Connection)
        {
            NetworkType = "IN";
        }

        public string NetworkType { get; set; }
        public string AddressType { get; set; }
        public string Address { get; set; }

        protected override string ValueText
        {
            get { return NetworkType + " " + AddressType + " " + Address + _suffix; }
        }

        internal static SDPConnection Parse(string value)
        {
            string[] parts = value.Split(' ');
            if (parts.Length != 3)
                return null;
            int slash = parts[2].IndexOf('/');
            return new SDPConnection
            {
                NetworkType = parts[0],
                AddressType = parts[1],
                Address = slash < 0 ? parts[2] : parts[2].Substring(0, slash),
                _suffix = slash < 0 ? "" : parts[2].Substring(slash),
            };
        }

        /// <summary>Nothing to release; the field stays in its message.</summary>
        public void Dispose()
        {
        }
    }

    public class AttributeKeyValue
    {
        public string Key { get; set; }
        public string Value { get; set; }
    }

    /// <summary>
    /// a=&lt;property&gt; or a=&lt;key&gt;:&lt;value&gt;[ &lt;parameters&gt;]. KeyValue holds the key and the value
    /// up to the first space ("rtpmap" and "96"); KeyValueList holds the rest split at ';', each
    /// part as key=value or as a key alone ("opus/48000/2", or "minptime" = "10").
    /// </summary>
    public class SDPAttribute : BaseField
    {
        public SDPAttribute() : base(FieldTypes.Attribute)
        {
            KeyValue = new AttributeKeyValue();
            KeyValueList = new List<AttributeKeyValue>();
        }

        /// <summary>A property attribute ("a=sendrecv") has a key and no value; it is written without one.</summary>
        public bool IsProperty { get; set; }
        public AttributeKeyValue KeyValue { get; set; }
        public List<AttributeKeyValue> KeyValueList { get; private set; }

        protected override string ValueText
        {
            get
            {
                if (IsProperty)
                    return KeyValue.Key;
                var text = new StringBuilder(KeyValue.Key).Append(':').Append(KeyValue.Value);
                if (KeyValueList.Count > 0)
                    text.Append(' ').Append(string.Join(";", KeyValueList.Select(kv => kv.Value == null ? kv.Key : kv.Key + "=" + kv.Value)));
                return text.ToString();
            }
        }

        internal static SDPAttribute Parse(string value)
        {
            var attribute = new SDPAttribute();
            int colon = value.IndexOf(':');
            if (colon < 0)
            {
                attribute.IsProperty = true;
                attribute.KeyValue.Key = value;
                return attribute;
            }
            attribute.KeyValue.Key = value.Substring(0, colon);
            string rest = value.Substring(colon + 1);
            int space = rest.IndexOf(' ');
            attribute.KeyValue.Value = space < 0 ? rest : rest.Substring(0, space);
            if (space >= 0)
            {
                foreach (string part in rest.Substring(space + 1).Split(';'))
                {
                    if (part.Trim().Length == 0)
                        continue;
                    int equals = part.IndexOf('=');
                    attribute.KeyValueList.Add(equals < 0
                        ? new AttributeKeyValue { Key = part.Trim() }
                        : new AttributeKeyValue { Key = part.Substring(0, equals).Trim(), Value = part.Substring(equals + 1).Trim() });
                }
            }
            return attribute;
        }
    }

    /// <summary>m=&lt;media&gt; &lt;port&gt; &lt;proto&gt; &lt;fmt&gt; ...; the lines after it until the next m= are its SubFields.</summary>
    public class SDPMedia : BaseField
    {
        public SDPMedia() : base(FieldTypes.Media)
        {
            Port = "0";
            Protocol = "RTP/AVP";
            MediaFormats = new List<string>();
            SubFields = new List<BaseField>();
        }

        public string MediaType { get; set; }
        /// <summary>The port, as written (it may carry "/count").</summary>
        public string Port { get; set; }
        public string Protocol { get; set; }
        public List<string> MediaFormats { get; private set; }
        public List<BaseField> SubFields { get; private set; }

        protected override string ValueText
        {
            get { return string.Join(" ", new[] { MediaType, Port, Protocol }.Concat(MediaFormats)); }
        }

        public override string ToString()
        {
            return string.Join("\r\n", new[] { base.ToString() }.Concat(SubFields.Select(f => f.ToString())));
        }

        internal static SDPMedia Parse(string value)
        {
            string[] parts = value.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            if (parts.Length < 3)
                return null;
            var media = new SDPMedia { MediaType = parts[0], Port = parts[1], Protocol = parts[2] };
            media.MediaFormats.AddRange(parts.Skip(3));
            return media;
        }
    }

    /// <summary>A session description: its lines in order, each m= line holding its own.</summary>
    public class SDPMessage : IDisposable
    {
        public SDPMessage()
        {
            Fields = new List<BaseField>();
        }

        public List<BaseField> Fields { get; private set; }

        /// <summary>
        /// Reads SDP text (CRLF or LF line ends; blank lines are skipped) into Fields. False, with
        /// Fields empty, when the text does not start with v= or has a line that is not a
        /// well-formed SDP line.
        /// </summary>
        public bool Parse(string text)
        {
            Fields.Clear();
            SDPMedia media = null;
            foreach (string raw in text.Split('\n'))
            {
                string line = raw.TrimEnd('\r');
                if (line.Length == 0)
                    continue;
                BaseField field = line.Length >= 2 && line[1] == '=' ? BaseField.Parse(line[0], line.Substring(2)) : null;
                if (field == null || (Fields.Count == 0 && field.FieldType != FieldTypes.Version))
                {
                    Fields.Clear();
                    return false;
                }
                if (field.FieldType == FieldTypes.Media)
                {
                    media = (SDPMedia)field;
                    Fields.Add(media);
                }
                else if (media != null)
                {
                    media.SubFields.Add(field);
                }
                else
                {
                    Fields.Add(field);
                }
            }
            return Fields.Count > 0;
        }

        /// <summary>The first media description of this type ("audio"), or null.</summary>
        public SDPMedia FindMedia(string mediaType)
        {
            return Fields.OfType<SDPMedia>().FirstOrDefault(m => string.Equals(m.MediaType, mediaType, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// A description to fill in: v=0, an origin and a connection on this machine's address
        /// (StreamCoders.Network.Helper.GetLocalIP), t=0 0, then an empty m=video and/or m=audio
        /// (port 0, RTP/AVP, no formats). It has no s= line.
        /// </summary>
        public static SDPMessage Create(bool video, bool audio)
        {
            string address = Network.Helper.GetLocalIP().ToString();
            string sessionId = ((ulong)(DateTime.UtcNow - new DateTime(1900, 1, 1)).TotalSeconds).ToString();
            var message = new SDPMessage();
            message.Fields.Add(new SDPField(FieldTypes.Version, "0"));
            message.Fields.Add(new SDPOrigin { SessionID = sessionId, Version = sessionId, AddressType = "IP4", Address = address });
            message.Fields.Add(new SDPConnection { AddressType = "IP4", Address = address });
            message.Fields.Add(new SDPField(FieldTypes.Timing, "0 0"));
            if (video)
                message.Fields.Add(new SDPMedia { MediaType = "video" });
            if (audio)
                message.Fields.Add(new SDPMedia { MediaType = "audio" });
            return message;
        }

        /// <summary>The SDP text, each line ended by CRLF.</summary>
        public override string ToString()
        {
            var text = new StringBuilder();
            foreach (BaseField field in Fields)
                text.Append(field).Append("\r\n");
            return text.ToString();
        }

        public void Dispose()
        {
        }
    }
}
