/*
 * Saves the one configurable setting, the common data folder path, as XML in
 * ARKWEConfiguration.xml under Product.hiddenAppDataPath. ProductConfig is the shared static copy:
 * the folder-change callback edits it and calls Serialize, and RetrieveDataFromConfiguration calls
 * DeSerialize before reading it. Both methods need Product.RefreshConfigurationData to have set
 * the hidden path first, and both swallow every exception.
 */
using System;
using System.IO;
using System.Xml.Serialization;
using System.Xml;

namespace CommonProject
{
    [Serializable]
    [XmlRoot]
    public class Configuration
    {
        [XmlElement("CommonAppDataPath")]
        public string CommonAppDataPath;
    }

    public class ProductConfiguration
    {
        public sealed class ConfigurationManager
        {
            public static Configuration ProductConfig = new Configuration();

            public static void Serialize()
            {
                string _path = string.Empty;
                try
                {
                    if (ProductConfig != null)
                    {
                        _path = Path.Combine(Product.hiddenAppDataPath, "ARKWEConfiguration.xml");
                        FileStream _fileStream = new FileStream(_path, (File.Exists(_path) ? FileMode.Truncate : FileMode.CreateNew));
                        XmlSerializer _serializer = new XmlSerializer(typeof(Configuration));
                        _serializer.Serialize(_fileStream, ProductConfig);
                        _fileStream.Close();
                    }
                }
                catch (Exception)
                {
                }
            }

            public static void DeSerialize()
            {
                string _path = string.Empty;
                try
                {
                    // Reset first, so a missing or unreadable file leaves callers with an empty
                    // Configuration whose CommonAppDataPath is null.
                    ProductConfig = new Configuration();
                    _path = Path.Combine(Product.hiddenAppDataPath, "ARKWEConfiguration.xml");
                    if (File.Exists(_path))
                    {
                        FileStream _fileStream = new FileStream(_path, FileMode.Open, FileAccess.Read);
                        XmlSerializer _serializer = null;
                        try
                        {
                            _serializer = new XmlSerializer(typeof(Configuration));
                            ProductConfig = (Configuration)_serializer.Deserialize(_fileStream);
                            _fileStream.Close();
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
                catch (Exception)
                {
                }
            }
        }
    }
}
