// Stand-in for the host platform's Elixir data types (ProspectDirector.Core.Elixir). Each travels
// in one encoding: the base64 of its UTF-8 XML, as XmlSerializer writes it.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace ProspectDirector.Core.Elixir
{
    internal static class Codec
    {
        public static string Encode<T>(T value)
        {
            var text = new StringBuilder();
            using (var writer = XmlWriter.Create(text, new XmlWriterSettings { OmitXmlDeclaration = true }))
                new XmlSerializer(typeof(T)).Serialize(writer, value, new XmlSerializerNamespaces(new[] { XmlQualifiedName.Empty }));
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(text.ToString()));
        }

        public static T Decode<T>(string encoded)
        {
            using (var reader = new StringReader(Encoding.UTF8.GetString(Convert.FromBase64String(encoded))))
                return (T)new XmlSerializer(typeof(T)).Deserialize(reader);
        }
    }

    /// <summary>What an installation sends with every call.</summary>
    public class ElixirData
    {
        public string ClientID { get; set; }
        public string InstanceID { get; set; }
        public string ApplicationName { get; set; }
        public string DatabaseHost { get; set; }
        public string DatabaseName { get; set; }
        public string ServerHost { get; set; }
        public ElixirStatistics Statistics { get; set; }

        public static ElixirData Decode(string encoded) => Codec.Decode<ElixirData>(encoded);
    }

    public class ElixirStatistics
    {
        public string PlatformVersion { get; set; }
        public string ApplicationName { get; set; }
        public string ApplicationURL { get; set; }
        public string ApplicationPath { get; set; }
        public string RepositoryPath { get; set; }
        public string WorkDirectory { get; set; }
        public string ServerHostCPU { get; set; }
        public double ServerHostMemory { get; set; }
        public string ServerHostVersion { get; set; }
        public string SQLServerVersion { get; set; }
        public int? FullUserCount { get; set; }
        public int? ReadOnlyUserCount { get; set; }
        public ElixirLoginCollection Logins { get; set; } = new ElixirLoginCollection();
        public ElixirPluginCollection Plugins { get; set; } = new ElixirPluginCollection();
    }

    public class ElixirLoginData
    {
        public string Name { get; set; }
        public string Department { get; set; }
        public DateTime Login { get; set; }
    }

    public class ElixirLoginCollection : List<ElixirLoginData> { }

    public class ElixirPluginData
    {
        public string Name { get; set; }
        public string Version { get; set; }
    }

    public class ElixirPluginCollection : List<ElixirPluginData> { }

    /// <summary>The answer to a call: its content and any warnings.</summary>
    public class ElixirResult
    {
        public string Content { get; set; }
        public List<string> Warnings { get; set; } = new List<string>();

        public void AddWarning(string warning) => Warnings.Add(warning);

        public string Encode() => Codec.Encode(this);
    }

    public class ElixirLicense
    {
        public string ProductID { get; set; }
        public string ProductName { get; set; }
        public string LicenseXML { get; set; }
    }

    [XmlRoot("ElixirLicenses")]
    public class ElixirLicenseCollection : List<ElixirLicense>
    {
        public string Encode() => Codec.Encode(this);
    }
}
