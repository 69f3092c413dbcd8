/*
 * Plain records that carry one directory or one file from a share walk to the insert code, which
 * writes each property as a column.
 */
using System;
using Microsoft.WindowsAzure.Storage.File;
namespace Azure_Management_Suite_Collection
{
    public class FileShareDirectory
    {
        public string strDirectoryName { get; set; }
        public string strDirectoryURL { get; set; }
        public DateTime LastModifiedDate { get; set; }
    }

    public class FileDetails
    {
        public string strFileName { get; set; }
        public string strFileURL { get; set; }
        /// <summary>
        /// Written unquoted as a number.
        /// </summary>
        public float iSize { get; set; }
        public string strContentType { get; set; }
        public DateTime LastModifiedDate { get; set; }
    }
}
