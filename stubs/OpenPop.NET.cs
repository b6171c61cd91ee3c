// Stand-in for OpenPop.NET (POP3 client and MIME message model), not served here: the members 006 DraviVo
// (DllLibPopMail.vb) calls. The POP3 work is handed on to MailKit / MimeKit (served): messages are numbered from 1
// as in OpenPop; deletions are committed when Disconnect is called.
using System.IO;
using System.Linq;
using MimeKit;
using OpenPop.Mime;
using OpenPop.Mime.Header;
using OpenPop.Pop3.Exceptions;

namespace OpenPop.Pop3.Exceptions
{
    public class PopServerException : Exception
    {
        public PopServerException(string message, Exception inner = null) : base(message, inner) { }
    }
}

namespace OpenPop.Pop3
{
    public class Pop3Client : IDisposable
    {
        private readonly MailKit.Net.Pop3.Pop3Client _client = new MailKit.Net.Pop3.Pop3Client();

        public bool Connected => _client.IsConnected;

        public void Connect(string hostname, int port, bool useSsl) => Run(() => _client.Connect(hostname, port, useSsl));
        /// <summary>
        /// A rejected login reaches the caller as MailKit's own authentication exception, which Run
        /// does not wrap. OpenPop throws its InvalidLoginException there.
        /// </summary>
        public void Authenticate(string username, string password) => Run(() => _client.Authenticate(username, password));
        public int GetMessageCount() => Run(() => _client.Count);
        public Message GetMessage(int messageNumber) => Run(() => new Message(_client.GetMessage(messageNumber - 1)));
        public MessageHeader GetMessageHeaders(int messageNumber) => Run(() =>
        {
            var ms = new MemoryStream();
            _client.GetMessageHeaders(messageNumber - 1).WriteTo(ms);
            ms.Write(new byte[] { 13, 10 }, 0, 2);
            ms.Position = 0;
            return new MessageHeader(MimeMessage.Load(ms));
        });
        public void DeleteMessage(int messageNumber) => Run(() => _client.DeleteMessage(messageNumber - 1));
        public void Disconnect() { if (_client.IsConnected) Run(() => _client.Disconnect(true)); }
        public void Dispose() => _client.Dispose();

        private static void Run(Action a) => Run(() => { a(); return 0; });
        private static T Run<T>(Func<T> f)
        {
            try { return f(); }
            catch (MailKit.Net.Pop3.Pop3CommandException ex) { throw new PopServerException(ex.Message, ex); }
            catch (MailKit.Net.Pop3.Pop3ProtocolException ex) { throw new PopServerException(ex.Message, ex); }
        }
    }
}

namespace OpenPop.Mime.Header
{
    public class RfcMailAddress
    {
        public string Address { get; }
        public string DisplayName { get; }
        public string Raw { get; }
        public RfcMailAddress(InternetAddress a)
        {
            Raw = a?.ToString() ?? "";
            Address = (a as MailboxAddress)?.Address ?? "";
            DisplayName = a?.Name ?? "";
        }
        public override string ToString() => Raw;
    }

    public class MessageHeader
    {
        public RfcMailAddress From { get; }
        public List<RfcMailAddress> To { get; }
        public List<RfcMailAddress> Cc { get; }
        public string Subject { get; }
        public string Date { get; }
        public string MessageId { get; }
        public MessageHeader(MimeMessage m)
        {
            From = new RfcMailAddress(m.From.FirstOrDefault());
            To = m.To.Select(a => new RfcMailAddress(a)).ToList();
            Cc = m.Cc.Select(a => new RfcMailAddress(a)).ToList();
            Subject = m.Subject ?? "";
            Date = m.Headers[HeaderId.Date] ?? "";
            MessageId = m.MessageId ?? "";
        }
    }
}

namespace OpenPop.Mime
{
    public class MessagePart
    {
        private readonly MimeEntity _entity;
        internal MessagePart(MimeEntity entity) { _entity = entity; }

        public string FileName => (_entity as MimePart)?.FileName ?? _entity?.ContentDisposition?.FileName ?? "";
        public bool IsText => _entity is TextPart;
        public byte[] Body
        {
            get
            {
                using (var ms = new MemoryStream())
                {
                    if (_entity is MimePart part) part.Content?.DecodeTo(ms);
                    else if (_entity is MimeKit.MessagePart mp) mp.Message.WriteTo(ms);
                    return ms.ToArray();
                }
            }
        }
        public string GetBodyAsText() => (_entity as TextPart)?.Text ?? "";
    }

    public class Message
    {
        private readonly MimeMessage _message;
        public MessageHeader Headers { get; }
        /// <summary>The text body of the message (the plain text, else the HTML version).</summary>
        public MessagePart MessagePart { get; }

        public Message(MimeMessage message)
        {
            _message = message;
            Headers = new MessageHeader(message);
            // OpenPop's Message.MessagePart is the whole body tree of the message, multipart
            // included. This stub holds a single text part instead: the first plain one, else the
            // first text part of any kind, else the body itself. Callers therefore never walk a
            // multipart tree through it.
            MessagePart = new MessagePart((MimeEntity)message.BodyParts.OfType<TextPart>().FirstOrDefault(t => t.IsPlain)
                                          ?? message.BodyParts.OfType<TextPart>().FirstOrDefault() ?? message.Body);
        }

        public List<MessagePart> FindAllAttachments() => _message.Attachments.Select(a => new MessagePart(a)).ToList();
        public List<MessagePart> FindAllTextVersions() => _message.BodyParts.OfType<TextPart>().Select(t => new MessagePart(t)).ToList();
        public void Save(FileInfo file) => _message.WriteTo(file.FullName);
    }
}
