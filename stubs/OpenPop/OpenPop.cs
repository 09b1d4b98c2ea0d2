// Stands in for OpenPop.NET: Pop3Client (connect, authenticate, count, read and delete messages by their
// 1-based number) and the parts of Message/MessagePart/MessageHeader that the e-mail approval task reads.
// The POP3 protocol is MailKit's, the MIME parsing MimeKit's.
using System;
using System.Linq;
using System.Net.Security;
using System.Text;
using MimeKit;

namespace OpenPop.Pop3
{
    public class Pop3Client : IDisposable
    {
        private readonly MailKit.Net.Pop3.Pop3Client client = new MailKit.Net.Pop3.Pop3Client();

        public bool Connected => client.IsConnected;

        public void Connect(string hostname, int port, bool useSsl, int receiveTimeout, int sendTimeout,
                            RemoteCertificateValidationCallback certificateValidator)
        {
            // OpenPop.NET sets the receive and send timeouts separately, but this stub gives
            // MailKit a single timeout for both: the larger of the two.
            client.Timeout = Math.Max(receiveTimeout, sendTimeout);
            if (certificateValidator != null) client.ServerCertificateValidationCallback = certificateValidator;
            client.Connect(hostname, port, useSsl);
        }

        public void Authenticate(string username, string password) => client.Authenticate(username, password);

        public int GetMessageCount() => client.GetMessageCount();

        /// <summary>messageNumber counts from 1, as in POP3.</summary>
        public OpenPop.Mime.Message GetMessage(int messageNumber) => new OpenPop.Mime.Message(client.GetMessage(messageNumber - 1));

        /// <summary>Marks the message deleted; the server removes it when the session ends.</summary>
        public void DeleteMessage(int messageNumber) => client.DeleteMessage(messageNumber - 1);

        public void Disconnect() => client.Disconnect(true);

        public void Dispose() => client.Dispose();
    }
}

namespace OpenPop.Mime
{
    public class Message
    {
        private readonly MimeMessage message;

        public Message(MimeMessage message)
        {
            this.message = message;
            Headers = new Header.MessageHeader(message);
        }

        public Header.MessageHeader Headers { get; }

        public MessagePart FindFirstPlainTextVersion() => Find("plain");

        public MessagePart FindFirstHtmlVersion() => Find("html");

        private MessagePart Find(string subtype)
        {
            var part = message.BodyParts.OfType<TextPart>()
                .FirstOrDefault(p => !p.IsAttachment && p.ContentType.IsMimeType("text", subtype));
            return part == null ? null : new MessagePart(part);
        }
    }

    public class MessagePart
    {
        public MessagePart(TextPart part)
        {
            var charset = part.ContentType.CharsetEncoding ?? Encoding.UTF8;
            BodyEncoding = charset;
            Body = charset.GetBytes(part.Text ?? string.Empty);
            IsText = part.ContentType.MediaType == "text";
        }

        public bool IsText { get; }
        public Encoding BodyEncoding { get; }
        public byte[] Body { get; }
    }
}

namespace OpenPop.Mime.Header
{
    public class MessageHeader
    {
        public MessageHeader(MimeMessage message)
        {
            var from = message.From.Mailboxes.FirstOrDefault();
            // With no From mailbox, this stub still builds an RfcMailAddress, whose Address is
            // null. OpenPop.NET leaves From null when the message has no From header.
            From = new RfcMailAddress(from?.Address);
            Subject = message.Subject;
            DateSent = message.Date.UtcDateTime;
        }

        public RfcMailAddress From { get; }
        public string Subject { get; }
        /// <summary>The Date header, in UTC.</summary>
        public DateTime DateSent { get; }
    }

    public class RfcMailAddress
    {
        public RfcMailAddress(string address)
        {
            Address = address;
        }

        public string Address { get; }
    }
}
