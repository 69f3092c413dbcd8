using System;
using System.IO;
using System.Xml.Serialization;
using Pelvera.Enterprise.Services.Logging;

using System.Windows.Forms;

namespace Azure_Management_Suite_Common
{
    /// <summary>
    /// This class deals with the configuration settings of the product.
    /// 
    /// Current configuration settings: CommonAppDataPath (Folder location where pelvera files are stored).
    /// </summary>
    [Serializable, XmlRoot]
    public class Configuration
    {
        [XmlElement("CommonAppDataPath")]
        public string CommonAppDataPath;
    }

    /// <summary>
    /// Represents the common configuration settings for all Pelvera products.
    /// This configuration should not be tampered with or else the Pelvera products might not work properly.
    /// </summary>
    public class ProductConfiguration
    {
        public const string MODULE_NAME = "Azure Common - Product";

        /// <summary>
        /// This class represents the product configuration. Since this has to be a Singleton. 
        /// </summary>
        public sealed class ConfigurationManager
        {
            /// <summary>
            /// Shared by the whole process; DeSerialize swaps in a new instance, so callers should
            /// read it again after each load instead of keeping a reference.
            /// </summary>
            public static Configuration ProductConfig = new Configuration();

            /// <summary>
            /// Serializes the configuration into an XML file.
            /// </summary>
            public static void Serialize()
            {
                string fileName = string.Empty;
                try
                {
                    if (ProductConfig != null)
                    {
                        fileName = Path.Combine(Product.CommonApplicationDataFolder, "ARKWEConfiguration.xml");
                        // Truncate empties an existing file before writing, so a shorter document
                        // leaves no old trailing text; CreateNew is used only when the file is
                        // absent.
                        var filMode = File.Exists(fileName) ? FileMode.Truncate : FileMode.CreateNew;
                        FileStream stream = new FileStream(fileName, filMode);
                        XmlSerializer serializer = new XmlSerializer(typeof(Configuration));
                        serializer.Serialize(stream, ProductConfig);
                        stream.Close();
                    }
                }
                catch (Exception ex)
                {
                    LogService.WriteToLog(ProductConfiguration.MODULE_NAME, "Serialize", ex.Message);
                }
            }

            /// <summary>
            /// Deserializes the XML file and loads the configuration back into the object.
            /// </summary>
            public static void DeSerialize()
            {
                string fileName = string.Empty;
                try
                {
                    ProductConfig = new Configuration();

                    fileName = Path.Combine(Product.CommonApplicationDataFolder, "ARKWEConfiguration.xml");

                    if (File.Exists(fileName))
                    {
                        FileStream stream = new FileStream(fileName, FileMode.Open, FileAccess.Read);
                        XmlSerializer deserializer = null;

                        try
                        {
                            deserializer = new XmlSerializer(typeof(Configuration));
                            ProductConfig = (Configuration)deserializer.Deserialize(stream);
                            stream.Close();
                        }
                        catch (Exception ex)
                        {
                            LogService.WriteToLog(ProductConfiguration.MODULE_NAME, "DoSerialize", ex.Message);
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
