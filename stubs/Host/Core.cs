// Stand-in for the host platform's core helpers (Jade.Core.*, Jade.Logging).
using System;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Runtime.Caching;
using System.Security.Cryptography;
using System.Security.Cryptography.Xml;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Linq;
using Jade.Core.Security;

namespace Jade.Logging
{
    public interface ILog
    {
        bool IsTraceEnabled { get; }
        bool IsDebugEnabled { get; }
        void TraceFormat(string format, params object[] args);
        void DebugFormat(string format, params object[] args);
        void Warn(object message, Exception exception);
        void ErrorFormat(string format, params object[] args);
        void Error(object message, Exception exception);
    }

    /// <summary>Loggers writing to standard error from the level of the "log-level" setting on.</summary>
    public static class LogManager
    {
        private static readonly string[] Levels = { "TRACE", "DEBUG", "INFO", "WARN", "ERROR" };
        private static readonly int Threshold = Math.Max(0, Array.IndexOf(Levels, (ConfigurationManager.AppSettings["log-level"] ?? "INFO").ToUpperInvariant()));

        public static ILog GetLogger<T>() => new Logger(typeof(T).Name);

        private sealed class Logger : ILog
        {
            private readonly string _Name;

            public Logger(string name) => _Name = name;

            public bool IsTraceEnabled => Threshold <= 0;
            public bool IsDebugEnabled => Threshold <= 1;
            public void TraceFormat(string format, params object[] args) => Write(0, string.Format(format, args));
            public void DebugFormat(string format, params object[] args) => Write(1, string.Format(format, args));
            public void Warn(object message, Exception exception) => Write(3, message + Environment.NewLine + exception);
            public void ErrorFormat(string format, params object[] args) => Write(4, string.Format(format, args));
            public void Error(object message, Exception exception) => Write(4, message + Environment.NewLine + exception);

            private void Write(int level, string message)
            {
                if (level >= Threshold) Console.Error.WriteLine("{0:s} {1} {2}: {3}", DateTime.Now, Levels[level], _Name, message);
            }
        }
    }
}

namespace Jade.Core.Internals
{
    /// <summary>Objects cached under keys, each kept until unused for the sliding expiration.</summary>
    public abstract class CacheManager
    {
        private readonly TimeSpan _Expiration;

        protected CacheManager(TimeSpan slidingExpiration) => _Expiration = slidingExpiration;

        protected T GetObject<T>(string key, Func<T> create)
        {
            var created = new Lazy<T>(create);
            var cached = (Lazy<T>)MemoryCache.Default.AddOrGetExisting(key, created, new CacheItemPolicy { SlidingExpiration = _Expiration });
            return (cached ?? created).Value;
        }

        protected string GetKey<T>(object id) => typeof(T).FullName + ":" + id;
    }

    public static class ResourceLoader
    {
        /// <summary>The text of the embedded resource of type's assembly with this file name.</summary>
        public static string GetContent(Type type, string fileName)
        {
            var assembly = type.Assembly;
            var name = assembly.GetManifestResourceNames().FirstOrDefault(n =>
                n.Equals(fileName, StringComparison.OrdinalIgnoreCase) || n.EndsWith("." + fileName, StringComparison.OrdinalIgnoreCase));
            if (name == null) throw new FileNotFoundException("No embedded resource " + fileName + " in " + assembly.GetName().Name + ".", fileName);
            using (var reader = new StreamReader(assembly.GetManifestResourceStream(name)))
                return reader.ReadToEnd();
        }
    }

    /// <summary>Replaces ${name} by the defined value, itself expanded in turn.</summary>
    public sealed class PropertyExpander
    {
        private static readonly Regex Reference = new Regex(@"\$\{([^}]+)\}");
        private readonly System.Collections.Generic.Dictionary<string, string> _Values = new System.Collections.Generic.Dictionary<string, string>();

        public void Define(string name, string value) => _Values[name] = value;

        public string Expand(string text) => Expand(text, null);

        private string Expand(string text, string path) => Reference.Replace(text ?? "", m =>
        {
            var name = m.Groups[1].Value;
            var here = path == null ? name : path + "/" + name;
            if (!_Values.TryGetValue(name, out var value))
                throw new Exception(name, here, "Property ${" + name + "} is not defined.");
            if (path != null && path.Split('/').Contains(name))
                throw new Exception(name, here, "Property ${" + name + "} refers to itself.");
            return Expand(value, here);
        });

        public sealed class Exception : System.Exception
        {
            public Exception(string name, string path, string message) : base(message)
            {
                Name = name;
                Path = path;
            }

            public string Name { get; }

            /// <summary>The properties expanded on the way to Name, outermost first.</summary>
            public string Path { get; }
        }
    }
}

namespace Jade.Core.Extensions
{
    public static class XmlExtensions
    {
        public static XmlDocument ToXmlDocument(this XDocument document)
        {
            var value = new XmlDocument();
            using (var reader = document.CreateReader()) value.Load(reader);
            return value;
        }

        public static string Format(this XmlDocument document, bool indent)
        {
            using (var text = new StringWriter())
            {
                using (var writer = XmlWriter.Create(text, new XmlWriterSettings { Indent = indent, OmitXmlDeclaration = true }))
                    document.Save(writer);
                return text.ToString();
            }
        }
    }
}

namespace Jade.Core.Security
{
    /// <summary>Enveloped XML signatures with the host's key, made when the host starts.</summary>
    public static class XmlSignature
    {
        private static readonly RSA Key = new RSACryptoServiceProvider(2048);

        public static void Sign(XmlDocument document)
        {
            var signed = new SignedXml(document) { SigningKey = Key };
            var reference = new Reference("");
            reference.AddTransform(new XmlDsigEnvelopedSignatureTransform());
            signed.AddReference(reference);
            signed.ComputeSignature();
            document.DocumentElement.AppendChild(document.ImportNode(signed.GetXml(), true));
        }

        public static bool Verify(XmlDocument document)
        {
            var signatures = document.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl);
            if (signatures.Count != 1) return false;
            var signed = new SignedXml(document);
            signed.LoadXml((XmlElement)signatures[0]);
            return signed.CheckSignature(Key);
        }
    }
}

namespace Jade.Core.Licensing
{
    public sealed class LicenseProduct
    {
        public string ID { get; internal set; }
        public string Name { get; internal set; }
    }

    /// <summary>A signed licence: &lt;license&gt; with &lt;product id="" name=""/&gt;.</summary>
    public sealed class License
    {
        public LicenseProduct Product { get; private set; }

        public static License Create(string xml)
        {
            var document = new XmlDocument { PreserveWhitespace = true };
            document.LoadXml(xml);
            if (!XmlSignature.Verify(document)) throw new InvalidDataException("The licence's signature is not valid.");
            var product = document.DocumentElement.LocalName == "license" ? document.DocumentElement["product"] : null;
            if (string.IsNullOrEmpty(product?.GetAttribute("id"))) throw new InvalidDataException("The document is not a licence.");
            return new License { Product = new LicenseProduct { ID = product.GetAttribute("id"), Name = product.GetAttribute("name") } };
        }
    }
}
